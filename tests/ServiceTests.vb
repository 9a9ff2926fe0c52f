Imports RegVerLib
Imports RegVerLib.News

''' <summary>
''' Need the stand-in service (stubs/) running on 127.0.0.1:3778; tests/App.config points RegVerLib at it.
''' </summary>
Public Class ServiceTests
    Shared Sub New()
        ' Mono's settings provider reads only the entry exe's config file, and under the xunit runner
        ' there is none, so Tests.dll.config's applicationSettings are handed to RegVerLib's settings here.
        Dim settings As ApplicationSettingsBase = Type.GetType("RegVerLib.My.MySettings, RegVerLib").GetProperty("Default").GetValue(Nothing)
        Dim csSection As ClientSettingsSection = ConfigurationManager.GetSection("applicationSettings/RegVerLib.My.MySettings")
        For Each seSetting As SettingElement In csSection.Settings
            settings(seSetting.Name) = seSetting.Value.ValueXml.InnerText
        Next
    End Sub

    Private Function GetUpdate(ByVal sRunningVersion As String, ByVal sKnownVersion As String, ByVal iLastNewsId As Integer) As String
        g_RegVerLibReg.SetAppName("WaspPadTest" & Guid.NewGuid().ToString("N"))
        g_RegVerLibReg.WriteSetting(ERegVerLib.NewstVersionKnown, sKnownVersion)
        g_RegVerLibReg.WriteSetting(ERegVerLib.IdOfLastNewsRecieved, iLastNewsId)
        Dim fi As New CFeedbackInstrumentation(2, 1, sRunningVersion)
        fi.Thread_GetUpdate()
        Dim sUpdate As String = g_RegVerLibReg.ReadSetting_str(ERegVerLib.UnDealtwithUpdate, "-")
        DeleteSetting(g_RegVerLibReg.m_sAppName)
        Return sUpdate
    End Function

    <Fact>
    Public Sub VersionCheckStoresTheNewerVersionAndNewestNews()
        Dim repUpdate As New CUpdateReply
        repUpdate.ReadFrom_sr(New CStringReader(GetUpdate("1.0.0", "", 0)))
        Assert.Equal("1.1.0", repUpdate.m_version.p_sVersion)
        Assert.Contains("download", repUpdate.m_sVersionDownloadPage)
        Assert.Equal(2, repUpdate.m_news.m_iNewsVersion)
        Assert.NotEqual("", repUpdate.m_news.m_sNews)
    End Sub

    <Fact>
    Public Sub VersionCheckStoresNothingWhenTheNewestVersionAndNewsAreKnownOrRunning()
        Assert.Equal("", GetUpdate("1.0.0", "1.1.0", 2))
        Assert.Equal("", GetUpdate("1.1.0", "", 2))
    End Sub
End Class
