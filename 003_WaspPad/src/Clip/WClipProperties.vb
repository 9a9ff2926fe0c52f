' Dialog for entering a clip value and its text. Each is read and written through a property
' backed by its own text box. Closing with OK is checked so that both fields are filled in before
' the dialog can close.
Imports System.ComponentModel

Namespace Clip
Friend Class WClipProperties

    Private Sub WClipProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    ''' <summary>
    ''' The clip value is held in the c_tbURL text box, so it is read and written straight through
    ''' the control.
    ''' </summary>
    Public Property p_sClip() As String
        Get
            Return c_tbURL.Text
        End Get
        Set(ByVal Value As String)
            c_tbURL.Text = Value
        End Set
    End Property

    Public Property p_sText() As String
        Get
            Return c_tbText.Text
        End Get
        Set(ByVal Value As String)
            c_tbText.Text = Value
        End Set
    End Property


    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        ' Only an OK close is validated. Cancel or the window's close box passes straight through.
        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            ' Or evaluates both sides, but both are plain Text reads, so the result is the same as
            ' a short-circuit test.
            If c_tbText.Text = "" Or c_tbURL.Text = "" Then
                Dim mbr As MsgBoxResult = MsgBox("You must supply a clip value and Text.", MsgBoxStyle.OkCancel, "Error")
                ' Choosing Ok in the message box cancels the close so the user can fill in the
                ' missing field. Choosing Cancel turns the close into a cancelled dialog instead.
                If mbr = MsgBoxResult.Ok Then
                    e.Cancel = True
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a modal form starts the close, which then runs the OnClosing check.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)
        ' Focus goes to the text box each time the dialog is activated.
        general.modFocus.FocusOn(c_tbText)
    End Sub
End Class

End Namespace
