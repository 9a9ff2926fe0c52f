''' <summary>
''' A message with no buttons, shown modeless while a call runs and closed by its caller.
''' </summary>
Public Class WNoButtonMessage
    Inherits Form

    Friend c_lblMsg As New Label

    Public Sub New(ByVal sMsg As String, ByVal iWidth As Integer, ByVal iHeight As Integer)
        Me.BackColor = Color.White
        Me.ControlBox = False
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Width = iWidth
        Me.Height = iHeight
        c_lblMsg.Dock = DockStyle.Fill
        c_lblMsg.TextAlign = ContentAlignment.MiddleCenter
        c_lblMsg.Text = sMsg
        Me.Controls.Add(c_lblMsg)
    End Sub

    ''' <summary>
    ''' Mono ignores Close on a modeless form while another form is modal and active, as the
    ''' callers' dialogs are, which left the message on screen; disposing it closes it.
    ''' </summary>
    Public Shadows Sub Close()
        Me.Dispose()
    End Sub
End Class
