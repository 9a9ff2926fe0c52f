''' <summary>
''' Asks whether to check on-line for news and new versions; OK means yes.
''' </summary>
Public Class WUpdateCheck
    Inherits Form

    ''' <summary>
    ''' Builds a fixed-size Yes/No dialog; the caller reads the answer from ShowDialog, OK for Yes
    ''' and Cancel for No.
    ''' </summary>
    Friend WithEvents c_lblQuestion As New Label
    Friend WithEvents OK_Button As New Button
    Friend WithEvents Cancel_Button As New Button

    Public Sub New()
        Me.Text = "Check for news"
        Me.BackColor = Color.White
        Me.ClientSize = New Size(370, 110)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        ' Everything keeps a 10 pixel margin in the 370 wide client area, for example the label
        ' spans 10 to 360 and No spans 290 to 360.
        c_lblQuestion.SetBounds(10, 10, 350, 55)
        c_lblQuestion.Text = "Check on-line for news and new versions now?"
        OK_Button.SetBounds(210, 75, 70, 23)
        OK_Button.Text = "Yes"
        OK_Button.DialogResult = DialogResult.OK
        Cancel_Button.SetBounds(290, 75, 70, 23)
        Cancel_Button.Text = "No"
        Cancel_Button.DialogResult = DialogResult.Cancel
        ' Enter answers Yes and Esc answers No.
        Me.AcceptButton = OK_Button
        Me.CancelButton = Cancel_Button
        Me.Controls.AddRange(New Control() {c_lblQuestion, OK_Button, Cancel_Button})
    End Sub
End Class
