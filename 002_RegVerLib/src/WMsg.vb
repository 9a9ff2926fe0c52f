''' <summary>
''' Displays a message dialog with a caller-supplied title, text and size. The OK button sets
''' DialogResult.OK and closes the form, so a caller using ShowDialog gets that value back.
''' </summary>
Public Class WMsg
    Sub New(ByVal sMsg As String, ByVal sTitle As String, Optional ByVal iWidth As Integer = 300, Optional ByVal iHeight As Integer = 120)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = sTitle
        c_lblMsg.Text = sMsg
        ' These are set after InitializeComponent so they replace the designer's size. When
        ' omitted, the size is 300 wide by 120 high.
        Me.Height = iHeight
        Me.Width = iWidth
    End Sub
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub WMsg_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
