''' <summary>
''' Shows a news item, or a new version, with a button that opens its link.
''' </summary>
Public Class WNews
    Inherits Form

    ''' <summary>
    ''' Shows a text label above two buttons docked to the bottom of the form; the link button opens
    ''' m_sLink, and the OK button closes the dialog.
    ''' </summary>
    Public m_sLink As String = ""
    Friend WithEvents c_lblNews As New Label
    Friend WithEvents c_btnLink As New Button
    Friend WithEvents OK_Button As New Button

    Public Sub New()
        Me.Text = "News"
        Me.BackColor = Color.White
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        c_lblNews.Dock = DockStyle.Fill
        c_lblNews.TextAlign = ContentAlignment.MiddleCenter
        c_btnLink.Dock = DockStyle.Bottom
        OK_Button.Text = "OK"
        OK_Button.Dock = DockStyle.Bottom
        ' Setting DialogResult makes a click close a modal dialog with OK, and AcceptButton lets
        ' Enter do the same.
        OK_Button.DialogResult = DialogResult.OK
        Me.AcceptButton = OK_Button
        Me.Controls.Add(c_lblNews)
        Me.Controls.Add(c_btnLink)
        Me.Controls.Add(OK_Button)
    End Sub

    Private Sub c_btnLink_Click(ByVal sender As Object, ByVal e As EventArgs) Handles c_btnLink.Click
        Try
            ' Any exception from Process.Start is caught, so a link that cannot be opened only
            ' shows a message.
            System.Diagnostics.Process.Start(m_sLink)
        Catch ex As Exception
            MsgBox("Could not open '" & m_sLink & "': " & ex.Message, MsgBoxStyle.Information)
        End Try
    End Sub
End Class
