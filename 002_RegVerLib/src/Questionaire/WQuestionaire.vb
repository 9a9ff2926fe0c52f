' Collects why the user is not keeping the product and sends the answers to a web service. The
' constructor fills the reason list and captions from the product details passed in. The OK
' handler builds a CQuestionareRequest from the form fields and from settings read through
' g_RegVerLibReg, serializes it with a CStringWriter, and submits it while a message window is
' shown.
Namespace Questionaire
Friend Class WQuestionaire
    ''' <summary>
    ''' These defaults are overwritten by the constructor.
    ''' </summary>
    Dim m_sProductName As String = "WaspPad"
    Dim m_idProduct As Integer = 2
    Dim m_sVersion As String = ""

    Public Sub New(ByVal RejectionReasons As CRejectionReasons, ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        m_sProductName = sProductName
        m_idProduct = idProduct
        m_sVersion = sVersion

        For Each eRejectionReason As CRejectionReason In RejectionReasons.m_zRejectionReasons
            c_cbReasons.Items.Add(eRejectionReason)
        Next

        ' Preselects the first reason, so RejectionReasons must hold at least one entry.
        c_cbReasons.SelectedItem = c_cbReasons.Items(0)

        c_lblUninstalReason.Text = "Main reason you didn't want to keep " & m_sProductName
        c_gbOtherUninstallReason.Text = "Other reasons for not keeping " & m_sProductName
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim wmSending As New WNoButtonMessage("Sending your answers over the internet. This will just take a moment.", 400, 120)
        wmSending.Show(Me)
        ' Forces the message to paint now, because the web call below blocks the UI thread.
        wmSending.Refresh()


        Dim reqQuestionare As CQuestionareRequest
        Dim eRejectionReason As ERejectionReason = ERejectionReason.None
        Dim rrSelected As CRejectionReason = CType(c_cbReasons.SelectedItem, CRejectionReason)

        ' If nothing is selected, ERejectionReason.None is sent.
        If Not rrSelected Is Nothing Then
            eRejectionReason = rrSelected.p_RejectionReason
        End If

        reqQuestionare = New CQuestionareRequest()
        With reqQuestionare
            .m_idProduct = m_idProduct
            .m_iRegistrationId = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.RegistratinId, 0)
            .m_sVerson = m_sVersion
            .m_RejectionReason = eRejectionReason
            .m_sOtherReasons = c_tbOtherReasons.Text
            .m_sSuggestions = c_tbSuggestions.Text
            ' Falls back to 1/1/1900 when no installation date is stored.
            .m_dateInstalledOn = g_RegVerLibReg.ReadSetting_date(ERegVerLib.dateInstalationDate, #1/1/1900#)

            ' Usage statistics are added only when the user ticks the box.
            If c_cbSendUsageStats.Checked Then
                'convert the feauture flags back to a 32 bit int
                .m_iFeatureFlags = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.FeatureFlags, 0)

                .m_iNumDocsCreated = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.NumDocsCreated, 0)
                .m_iNumRun = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.NumRun, 0)

                Dim iTotalSessionTime As Integer = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.TotalSessionTime, 0)

                ' Guards against dividing by zero. For example, 3600 total seconds over 7 runs
                ' gives 514.28, and CInt turns that into 514.
                If .m_iNumRun > 0 Then
                    .m_secondsAverageSessionLength = CInt(iTotalSessionTime / .m_iNumRun)
                Else
                    .m_secondsAverageSessionLength = 0
                End If
            End If
        End With

        Dim siRequest As New CStringWriter()
        reqQuestionare.WriteTo_sw(siRequest)

        Dim wsService As New com.brabevik.www.Service()
        Try
            ' Any failure is swallowed, so the dialog still closes with OK and the uninstall
            ' continues.
            wsService.UninstallQuestinaire(siRequest.p_sStream)
        Catch ex As Exception
            'for now don't hangup the uninstall 
        End Try

        wmSending.Close()
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub WQuestionaire_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
