''' <summary>
''' The splash form's image and layout come from its designer file.
''' </summary>
Public Class Splash
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
