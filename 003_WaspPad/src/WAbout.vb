' About dialog showing a caller-supplied version string; it closes on its button and opens a web
' page when the link is clicked.
Imports System
Imports System.Windows.Forms

Public Class WAbout
    ''' <summary>
    ''' Backed directly by the label's text, so reading it returns whatever the label shows.
    ''' </summary>
    Public Property p_sVersion() As String
        Get
            Return c_lbVersion.Text
        End Get
        Set(ByVal value As String)
            c_lbVersion.Text = value
        End Set
    End Property

    Private Sub c_btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClose.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' Any exception from launching the page is caught and ignored, so the dialog stays open
        ' and shows no error.
        Try
            System.Diagnostics.Process.Start("http://www.torritia.com")
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub c_lbVersion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lbVersion.Click

    End Sub
End Class
