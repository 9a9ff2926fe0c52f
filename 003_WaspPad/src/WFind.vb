''' <summary>
''' A dialog that collects a search string and whole-word and case-sensitive options. p_sText,
''' p_bWholeWord and p_bCaseSensitive read and write the controls directly, so values set before
''' showing appear in the dialog, and values read after it closes are what the user left. OK and
''' Cancel set DialogResult before closing, and activation moves focus to the text box. A CWindow
''' holding the sponsor logo is placed by Reformat 5 pixels from the left and from the client
''' bottom, allowing for the logo height. Reformat runs at construction and on every resize, and
''' OnPaintBackground draws the logo over the base background.
''' </summary>
Public Class WFind
    Private m_wSponsor As New WaspPad.Window.CWindow
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        m_wSponsor.m_imgBackground = My.Resources.FullSponsorLogo
        m_wSponsor.p_size = My.Resources.FullSponsorLogo.Size
        Reformat()

    End Sub

    Public Sub Reformat()
        m_wSponsor.p_scdLocation = New Point(5, Me.ClientRectangle.Height - (My.Resources.FullSponsorLogo.Height + 5))
        m_wSponsor.Reformat(New WaspPad.Window.CWinFormatArgs)
    End Sub
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        Reformat()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub WFind_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        c_tbText.Focus()
    End Sub

    Private Sub Find_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaintBackground(e)
        m_wSponsor.RenderAll(e.Graphics)
    End Sub

    Public Property p_sText() As String
        Get
            Return c_tbText.Text
        End Get
        Set(ByVal value As String)
            c_tbText.Text = value
        End Set
    End Property

    Public Property p_bWholeWord() As Boolean
        Get
            Return c_cbWholeWord.Checked
        End Get
        Set(ByVal value As Boolean)
            c_cbWholeWord.Checked = value
        End Set
    End Property

    Public Property p_bCaseSensitive() As Boolean
        Get
            Return c_cbCaseSensitive.Checked
        End Get
        Set(ByVal value As Boolean)
            c_cbCaseSensitive.Checked = value
        End Set
    End Property

End Class
