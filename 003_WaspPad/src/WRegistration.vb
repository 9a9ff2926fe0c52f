''' <summary>
''' No control box, so the two buttons are the only way to close it.
''' </summary>
Friend Class WRegistration
  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub WRegistration_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Me.BringToFront()
  End Sub

  Private Sub c_btnSkipRegistration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSkipRegistration.Click
    Me.Close()
  End Sub

  Private Sub c_btnRegisterNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnRegisterNow.Click
    Dim dlgRegister As New Registration.WRegisterNow(2, "WaspPad", "1.0.0")
    dlgRegister.ShowDialog(Me.FindForm())
    ' Closes whatever the register dialog returned.
    Me.Close()
  End Sub
End Class
