' A link dialog that edits a URL and its display text through two text boxes and checks them when
' the form closes with an OK result. The OK button only sets DialogResult, which closes the modal
' form and runs the checks in OnClosing; the cancel button sets Cancel and closes, so the checks
' are skipped. An empty box either keeps the dialog open or turns the result into Cancel, and a
' URL without the http prefix keeps it open, with an offer to prepend the prefix.
Imports WaspPad.general

Public Class WLinkProperties

    Private Const k_sLinkStart As String = "http://"

    Public Property p_sURL() As String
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

        If Me.DialogResult = Windows.Forms.DialogResult.OK Then
            ' Choosing Cancel in the message box lets the close go ahead but downgrades the
            ' result, so the caller sees Cancel rather than an empty link.
            If c_tbText.Text = "" Or c_tbURL.Text = "" Then
                'No text or URL supplied
                If MsgBox("You must supply a URL and Text.", MsgBoxStyle.OkCancel, "Error") = MsgBoxResult.Ok Then
                    e.Cancel = True
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End If
            Else
                'Check that URL begins right
                Dim bStarts As Boolean
                With c_tbURL.Text
                    bStarts = False
                    If .Length > k_sLinkStart.Length Then
                        'Okay chars or more
                        bStarts = .Substring(0, k_sLinkStart.Length).ToLower = k_sLinkStart.ToLower
                    End If
                    If bStarts = False Then
                        e.Cancel = True
                        If MsgBox("Link must start - 'http://'. Click OK to fix this.", MsgBoxStyle.OkCancel, "Error") = MsgBoxResult.Ok Then
                            c_tbURL.Text = k_sLinkStart + .ToString
                        End If
                    End If
                End With
            End If
        End If
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
        MyBase.OnActivated(e)
        ' Each activation puts the focus on the text box, not the URL box.
        modFocus.FocusOn(c_tbText)
    End Sub
    Private Sub WLinkProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class
