Imports RegVerLib
Imports WaspPad
Imports WaspPad.NoteTree

''' <summary>
''' Main's start-up (registration, news and version check), its Debug menu and its usage counters,
''' against the stand-in service (stubs/) running on 127.0.0.1:3778.
''' </summary>
Public Class RegistrationTests
    ''' <summary>
    ''' Port 1 on the loopback address, where no service is expected to listen; tests swap it in
    ''' through ServiceUrl so that every service call fails, then put the previous URL back.
    ''' </summary>
    Private Const k_sClosedPort As String = "http://127.0.0.1:1/Significant_DW_plus_VS/Service.asmx"

    ''' <summary>
    ''' RunClassConstructor runs ServiceTests' shared constructor at most once per domain, so these
    ''' tests get the service settings whether or not ServiceTests ran first.
    ''' </summary>
    Shared Sub New()
        ' ServiceTests hands Tests.dll.config's service URLs (the stand-in) to RegVerLib's settings.
        Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(GetType(ServiceTests).TypeHandle)
    End Sub

    ''' <summary>
    ''' Reaches RegVerLib's settings object by reflection, through the type name and its shared
    ''' Default property. It always returns the first service key's current value, and when sUrl is
    ''' given it sets both service keys to it, so the caller can pass the returned value back in
    ''' Finally to restore them. Passing Nothing only reads.
    ''' </summary>
    Private Shared Function ServiceUrl(Optional ByVal sUrl As String = Nothing) As String
        Dim settings As ApplicationSettingsBase = Type.GetType("RegVerLib.My.MySettings, RegVerLib").GetProperty("Default").GetValue(Nothing)
        Dim sOld As String = settings("RegVerLib_com_brabevik_www_Service")
        If sUrl IsNot Nothing Then
            settings("RegVerLib_com_brabevik_www_Service") = sUrl
            settings("RegVerLib_localhost_Service") = sUrl
        End If
        Return sOld
    End Function

    ''' <summary>
    ''' Writes the settings the start-up reads: registered or not, and when news were last checked
    ''' ("" for never); no news pending, none seen, no newer version known.
    ''' </summary>
    Private Shared Sub Settle(ByVal bRegistered As Boolean, ByVal sDateLastUpdated As String)
        ' Every test shares the global g_RegVerLibReg, so Settle names the store and overwrites
        ' the keys the start-up reads; no state left by an earlier test then decides which windows
        ' show.
        g_RegVerLibReg.SetAppName("Promopad")
        g_RegVerLibReg.WriteSetting(ERegVerLib.RegistrationDealtwith, bRegistered)
        g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, sDateLastUpdated)
        ' These five keys are cleared by writing "" rather than deleted.
        For Each e As ERegVerLib In {ERegVerLib.AutoNewsCheck, ERegVerLib.UnDealtwithUpdate, ERegVerLib.IdOfLastNewsRecieved, ERegVerLib.NewstVersionKnown, ERegVerLib.RegistratinId}
            g_RegVerLibReg.WriteSetting(e, "")
        Next
    End Sub

    ''' <summary>
    ''' Now as Date.ToBinary text. Tests write it to DateLastUpdated before starts they expect to
    ''' show no update-check window; tests that write "" instead expect one.
    ''' </summary>
    Private Shared Function NowText() As String
        Return Now.ToBinary().ToString()
    End Function

    ''' <summary>
    ''' Runs action while answering each modal window once, as it shows on top, by the action
    ''' given for its class (closing those with none), and lists the classes in the order they showed.
    ''' </summary>
    Private Shared Function Shown(ByVal answers As Dictionary(Of String, Action(Of Form)), ByVal action As Action) As List(Of String)
        ' Window class names in the order shown; forms already answered are tracked by reference
        ' in zAnswered.
        Dim zShown As New List(Of String)
        Dim zAnswered As New List(Of Form)
        ' A Windows Forms timer ticks on the UI thread's message loop, so it fires only while the
        ' action pumps messages, for example inside a modal window's own loop; every 100 ms it
        ' looks for a new modal window.
        Dim timer As New Windows.Forms.Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The last modal, visible entry of OpenForms is taken as the
                                   ' window on top.
                                   Dim f As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(g) g.Modal AndAlso g.Visible)
                                   ' An answered form may still be open while its answer is
                                   ' queued; skipping it keeps that answer from being posted
                                   ' twice.
                                   If f Is Nothing OrElse zAnswered.Contains(f) Then Return
                                   zAnswered.Add(f)
                                   ' Answers are keyed by class name, so two windows of one class,
                                   ' such as the two news windows, each get the same answer.
                                   zShown.Add(f.GetType().Name)
                                   ' Answered from the message queue: Mono fires no tick while one runs, and an answer may open the next window.
                                   f.BeginInvoke(If(answers.ContainsKey(f.GetType().Name), answers(f.GetType().Name), Sub(g As Form) g.Close()), f)
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            ' Disposing in Finally stops the polling even when the action throws, so no tick
            ' reaches the next test.
            timer.Dispose()
        End Try
        Return zShown
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal sText As String)
        ' Button text is compared with "&" mnemonic markers removed and trimmed, so "&Yes "
        ' matches "Yes"; First throws when no button matches, which fails the test.
        Ui.FindControls(Of Button)(f).First(Function(b) b.Text.Replace("&", "").Trim() = sText).PerformClick()
    End Sub

    Private Shared Function Named(Of T As Control)(ByVal f As Form, ByVal sName As String) As T
        ' Finds the first control of type T with this Name anywhere under the form; First throws
        ' if there is none.
        Return Ui.FindControls(Of T)(f).First(Function(c) c.Name = sName)
    End Function

    ''' <summary>
    ''' Creates and shows Main as the program does, with an empty command line and the start-up
    ''' questions left to the stored settings.
    ''' </summary>
    Private Shared Function StartMain() As Main
        ' Sets the non-public InternalCommandLine of the VB application object to an empty
        ' collection by reflection, so Main reads no arguments whatever the test runner was
        ' started with.
        GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance) _
            .SetValue(WaspPad.My.MyProject.Application, New ObjectModel.ReadOnlyCollection(Of String)({}))
        Dim main As New Main()
        main.Show()
        main.Activate()
        ' Pumping for 1.5 seconds lets Main's start-up work run and its start-up windows show,
        ' which Shown answers.
        Ui.Pump(1500)
        Return main
    End Function

    Private Shared Function StartMainAnswering(ByVal answers As Dictionary(Of String, Action(Of Form))) As List(Of String)
        ' Each call is one complete start: Main is created and shown inside Shown, then disposed.
        Return Shown(answers, Sub() StartMain().Dispose())
    End Function

    Private Shared Sub ClickDebug(ByVal main As Main, ByVal sItem As String)
        ' Finds Main's first menu strip and its top-level "Debug" item, then the drop-down item
        ' whose text matches exactly; First throws if either is missing.
        Dim mnuDebug As ToolStripMenuItem = main.Controls.OfType(Of MenuStrip)().First().Items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = "Debug")
        mnuDebug.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = sItem).PerformClick()
        Ui.Pump(100)
    End Sub

    ''' <summary>
    ''' Waits for the background check to leave a pending update.
    ''' </summary>
    Private Shared Function PendingUpdate() As String
        ' Polls every 100 ms for at most 10 seconds and returns "" if no pending update was stored
        ' in that time.
        Dim tEnd As Date = Now.AddSeconds(10)
        While g_RegVerLibReg.ReadSetting_str(ERegVerLib.UnDealtwithUpdate) = "" And Now < tEnd
            Ui.Pump(100)
        End While
        Return g_RegVerLibReg.ReadSetting_str(ERegVerLib.UnDealtwithUpdate)
    End Function

    ''' <summary>
    ''' What the stand-in kept in sFile beside its exe, where it keeps it when started as the README says.
    ''' </summary>
    Private Shared Function KeptByStandIn(ByVal sFile As String) As String
        ' Four levels up from the test's base directory, into the stubs build output; when the
        ' file is absent the result is "", so the Contains checks fail instead of throwing.
        Dim sPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin/Debug/net48", sFile)
        If File.Exists(sPath) Then Return File.ReadAllText(sPath)
        Return ""
    End Function

    Private Shared Function RegisterWith(ByVal sEmail As String) As Action(Of Form)
        Return Sub(f)
                   Dim cbReferredFrom As ComboBox = Named(Of ComboBox)(f, "c_cbReferredFrom")
                   ' More than one item shows the list was filled before index 2 is chosen.
                   Assert.True(cbReferredFrom.Items.Count > 1)
                   cbReferredFrom.SelectedIndex = 2
                   Named(Of ComboBox)(f, "c_cbDownloadReasons").SelectedIndex = 3
                   Named(Of TextBox)(f, "c_tbPurpose").Text = "notes"
                   Named(Of TextBox)(f, "c_tbEmail").Text = sEmail
                   Click(f, "Register Now")
               End Sub
    End Function

    <Fact>
    Public Sub FirstStartAsksToRegisterAndRegistersWithTheService()
        ' A fresh address per run makes the later Contains check on Registrations.xml match only
        ' this registration.
        Dim sEmail As String = Guid.NewGuid().ToString("N") & "@example.com"
        Ui.Run(Sub()
                   ' Unregistered, with news checked just now, so only the registration questions
                   ' appear at start.
                   Settle(False, NowText())
                   Dim zShown = StartMainAnswering(New Dictionary(Of String, Action(Of Form)) From {
                       {"WRegistration", Sub(f) Click(f, "Register Now")},
                       {"WRegisterNow", RegisterWith(sEmail)},
                       {"WMsg", Sub(f)
                                    Assert.Equal("Registration completed", Ui.FindControls(Of Label)(f).First().Text)
                                    Click(f, "OK")
                                End Sub}})
                   Assert.Equal({"WRegistration", "WRegisterNow", "WMsg"}, zShown)
                   Assert.Empty(Application.OpenForms.OfType(Of WNoButtonMessage)())
                   ' The default of -1 makes an unset ID fail the check.
                   Assert.True(g_RegVerLibReg.ReadSetting_int32(ERegVerLib.RegistratinId, -1) > 0)
                   Assert.Contains(sEmail, KeptByStandIn("Registrations.xml"))
                   ' A second start with no answers must show no window at all, because the
                   ' registration is remembered.
                   Assert.Empty(StartMainAnswering(New Dictionary(Of String, Action(Of Form))))
               End Sub)
    End Sub

    <Fact>
    Public Sub DontRegisterOrNoServiceStoresNothingAndTheNextStartAsksAgain()
        Ui.Run(Sub()
                   Settle(False, NowText())
                   Dim dontRegister As New Dictionary(Of String, Action(Of Form)) From {{"WRegistration", Sub(f) Click(f, "Don't Register")}}
                   Assert.Equal({"WRegistration"}, StartMainAnswering(dontRegister))
                   ' With the service unreachable, Register Now still opens WRegisterNow but no
                   ' WMsg confirmation follows; the previous URL is restored in Finally even if
                   ' the assertion fails.
                   Dim sStandIn As String = ServiceUrl(k_sClosedPort)
                   Try
                       Assert.Equal({"WRegistration", "WRegisterNow"}, StartMainAnswering(New Dictionary(Of String, Action(Of Form)) From {
                           {"WRegistration", Sub(f) Click(f, "Register Now")},
                           {"WRegisterNow", RegisterWith("")}}))
                   Finally
                       ServiceUrl(sStandIn)
                   End Try
                   Assert.Empty(Application.OpenForms.OfType(Of WNoButtonMessage)())
                   ' Neither declining nor the failed attempt stores a registration ID, so the
                   ' third start asks again.
                   Assert.Equal("", g_RegVerLibReg.ReadSetting_str(ERegVerLib.RegistratinId))
                   Assert.Equal({"WRegistration"}, StartMainAnswering(dontRegister))
               End Sub)
    End Sub

    <Fact>
    Public Sub NewsAndNewVersionShowOnceAfterTheCheck()
        Ui.Run(Sub()
                   ' Registered, with a news date of "" for never checked, so the start asks
                   ' whether to check.
                   Settle(True, "")
                   Dim yes As New Dictionary(Of String, Action(Of Form)) From {{"WUpdateCheck", Sub(f) Click(f, "Yes")}}
                   Assert.Equal({"WUpdateCheck"}, StartMainAnswering(yes))
                   ' The Yes answer starts a background check, and PendingUpdate waits for its
                   ' reply to be stored.
                   Assert.NotEqual("", PendingUpdate())

                   Dim zNews As New List(Of String)
                   Dim showNews As Action(Of Form) = Sub(f)
                                                         ' Records each news window's first label text and
                                                         ' its link, joined by "|", in the order they showed.
                                                         zNews.Add(Ui.FindControls(Of Label)(f).First().Text & "|" & CType(f, WNews).m_sLink)
                                                         Click(f, "OK")
                                                     End Sub
                   ' The start after the check shows two news windows: first the news, then
                   ' version 1.1.0 with a download mention. After that, 1.1.0 is stored as the
                   ' newest known version.
                   Assert.Equal({"WNews", "WNews"}, StartMainAnswering(New Dictionary(Of String, Action(Of Form)) From {{"WNews", showNews}}))
                   Assert.DoesNotContain("1.1.0", zNews(0))
                   Assert.StartsWith("Version '1.1.0'", zNews(1))
                   Assert.Contains("download", zNews(1))
                   Assert.Equal("1.1.0", g_RegVerLibReg.ReadSetting_str(ERegVerLib.NewstVersionKnown))

                   ' Clearing the date makes the next start ask again, and the 2-second pump lets
                   ' that check finish; the third start is then expected to show nothing at all.
                   g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, "")
                   Assert.Equal({"WUpdateCheck"}, StartMainAnswering(yes))
                   Ui.Pump(2000)
                   Assert.Empty(StartMainAnswering(yes))
               End Sub)
    End Sub

    <Fact>
    Public Sub NoServiceNoNewsAndNoCheckWhenDeclined()
        Ui.Run(Sub()
                   Settle(True, "")
                   Dim sStandIn As String = ServiceUrl(k_sClosedPort)
                   Try
                       ' Against the closed port, a check answered Yes leaves no pending update,
                       ' even after two seconds.
                       Assert.Equal({"WUpdateCheck"}, StartMainAnswering(New Dictionary(Of String, Action(Of Form)) From {{"WUpdateCheck", Sub(f) Click(f, "Yes")}}))
                       Ui.Pump(2000)
                   Finally
                       ServiceUrl(sStandIn)
                   End Try
                   Assert.Equal("", g_RegVerLibReg.ReadSetting_str(ERegVerLib.UnDealtwithUpdate))
                   ' With the date cleared again the start asks; after a No answer, the start that
                   ' follows is expected to show no window, not even the check question.
                   g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, "")
                   Assert.Equal({"WUpdateCheck"}, StartMainAnswering(New Dictionary(Of String, Action(Of Form)) From {{"WUpdateCheck", Sub(f) Click(f, "No")}}))
                   Ui.Pump(2000)
                   Assert.Empty(StartMainAnswering(New Dictionary(Of String, Action(Of Form))))
               End Sub)
    End Sub

    <Fact>
    Public Sub DebugResetRegistrationMakesTheStartAskAgain()
        Ui.Run(Sub()
                   Settle(True, NowText())
                   Dim main As Main = Nothing
                   ' Main is kept open here rather than disposed so its Debug menu can be used;
                   ' the empty list shows that a registered start asks nothing.
                   Assert.Empty(Shown(New Dictionary(Of String, Action(Of Form)), Sub() main = StartMain()))
                   ClickDebug(main, "Reset registration")
                   Assert.Equal({"WRegistration"}, Shown(New Dictionary(Of String, Action(Of Form)) From {{"WRegistration", Sub(f) Click(f, "Don't Register")}},
                                                         Sub() ClickDebug(main, "Test start")))
               End Sub)
    End Sub

    <Fact>
    Public Sub DebugNewsCheckResetsMakeTheStartCheckAgain()
        Ui.Run(Sub()
                   Settle(True, NowText())
                   ' Marks news 2 and version 1.1.0 as already seen before Main starts.
                   g_RegVerLibReg.WriteSetting(ERegVerLib.IdOfLastNewsRecieved, 2)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.NewstVersionKnown, "1.1.0")
                   Dim main As Main = StartMain()
                   ' Clearing only the check date makes Test start ask again, while the seen news
                   ' ID stays 2 afterward.
                   ClickDebug(main, "Clear news check date")
                   Assert.Equal({"WUpdateCheck"}, Shown(New Dictionary(Of String, Action(Of Form)) From {{"WUpdateCheck", Sub(f) Click(f, "No")}},
                                                        Sub() ClickDebug(main, "Test start")))
                   Assert.Equal(2, g_RegVerLibReg.ReadSetting_int32(ERegVerLib.IdOfLastNewsRecieved))

                   ' After Reset new check, a Yes answer brings back a reply carrying news version
                   ' 2 and version 1.1.0, the values marked as seen above.
                   ClickDebug(main, "Reset new check")
                   Assert.Equal({"WUpdateCheck"}, Shown(New Dictionary(Of String, Action(Of Form)) From {{"WUpdateCheck", Sub(f) Click(f, "Yes")}},
                                                        Sub() ClickDebug(main, "Test start")))
                   Dim repUpdate As New News.CUpdateReply
                   ' The pending update is kept in the reply's wire form, so CUpdateReply can read
                   ' it directly.
                   repUpdate.ReadFrom_sr(New CStringReader(PendingUpdate()))
                   Assert.Equal(2, repUpdate.m_news.m_iNewsVersion)
                   Assert.Equal("1.1.0", repUpdate.m_version.p_sVersion)
               End Sub)
    End Sub

    <Fact>
    Public Sub DebugTestUninstallSendsTheAnswersWithTheUsageFigures()
        ' A unique marker ties the record kept in Questionaires.xml to this run.
        Dim sMarker As String = Guid.NewGuid().ToString("N")
        Ui.Run(Sub()
                   Settle(True, NowText())
                   g_RegVerLibReg.WriteSetting(ERegVerLib.RegistratinId, 7)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.NumRun, 4)
                   ' With 100 seconds over 4 runs, the expected record shows AverageSessionSeconds
                   ' of 25.
                   g_RegVerLibReg.WriteSetting(ERegVerLib.TotalSessionTime, 100)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.NumDocsCreated, 3)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.FeatureFlags, 64)
                   Dim main As Main = StartMain()
                   Assert.Equal({"WQuestionaire"}, Shown(New Dictionary(Of String, Action(Of Form)) From {{"WQuestionaire", Sub(f)
                                                                                                                     ' Index 3 of the reasons list is expected to be sent
                                                                                                                     ' as DontHaveAnApplicationForIt.
                                                                                                                     Named(Of ComboBox)(f, "c_cbReasons").SelectedIndex = 3
                                                                                                                     Named(Of TextBox)(f, "c_tbOtherReasons").Text = sMarker
                                                                                                                     Named(Of TextBox)(f, "c_tbSuggestions").Text = "more"
                                                                                                                     Click(f, "Send Answers")
                                                                                                                 End Sub}},
                                                         Sub() ClickDebug(main, "Test uninstall")))
                   Assert.Empty(Application.OpenForms.OfType(Of WNoButtonMessage)())
               End Sub)
        ' Checked after Ui.Run returns, against the file the service kept; the attributes must
        ' appear in exactly this order.
        Assert.Contains("Reason=""DontHaveAnApplicationForIt"" OtherReasons=""" & sMarker & """ Suggestions=""more"" NumRun=""4"" NumDocsCreated=""3"" RegistrationId=""7"" FeatureFlags=""64"" AverageSessionSeconds=""25""",
                        KeptByStandIn("Questionaires.xml"))
    End Sub

    <Fact>
    Public Sub QuitAddsThisSessionToTheUsageCounters()
        Ui.Run(Sub()
                   Settle(True, NowText())
                   g_RegVerLibReg.WriteSetting(ERegVerLib.NumRun, 4)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.TotalSessionTime, 100)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.NumDocsCreated, 3)
                   g_RegVerLibReg.WriteSetting(ERegVerLib.FeatureFlags, 64)
                   Dim main As Main = StartMain()
                   ' One new document before quitting, so the runs and documents counters each
                   ' move by one: 4 becomes 5 and 3 becomes 4.
                   main.DoCommand_Val("File", CInt(ECmdsFile.[New]), Nothing)
                   main.DoCommand_Val("File", CInt(ECmdsFile.Quit), Nothing)
                   ' Pumping lets Quit finish closing Main before the counters are read.
                   Ui.Pump()
                   Assert.True(main.IsDisposed)
                   Assert.Equal(5, g_RegVerLibReg.ReadSetting_int32(ERegVerLib.NumRun))
                   ' The session adds its seconds to 100, and the range 101 to 200 allows for the
                   ' test's own duration.
                   Assert.InRange(g_RegVerLibReg.ReadSetting_int32(ERegVerLib.TotalSessionTime), 101, 200)
                   Assert.Equal(4, g_RegVerLibReg.ReadSetting_int32(ERegVerLib.NumDocsCreated))
                   ' Feature flags are combined with Or, so 64 stays set alongside this session's
                   ' flags.
                   Assert.Equal(64 Or CInt(Questionaire.modQuestionaire.g_FeatureFlags), g_RegVerLibReg.ReadSetting_int32(ERegVerLib.FeatureFlags))
               End Sub)
    End Sub

    <Fact>
    Public Sub DebugOpenInOldFormatReadsAFlatNotebookFile()
        Dim sFile As String = Path.GetTempFileName()
        Ui.Run(Sub()
                   Dim notebook As New CNoteBook()
                   Dim note As New CNote(notebook)
                   ' note(0) is the note's first entry, which gets one text content.
                   note(0).Add(New CContent_Text("old format"))
                   notebook.Notes.Add(note)
                   ' The Using block closes the file before Main opens it.
                   Using fs As New FileStream(sFile, FileMode.Create)
                       notebook.WriteToBw_io(New general.CWriter(New BinaryWriter(fs), Nothing, general.EImgDest.Store, Nothing, Nothing))
                   End Using
                   Settle(True, NowText())
                   Dim main As Main = StartMain()
                   ' Mono's file dialog: the editable combo box takes the file name.
                   Assert.Equal({"DialogForm"}, Shown(New Dictionary(Of String, Action(Of Form)) From {{"DialogForm", Sub(f)
                                                                                                                   ' The first DropDown-style combo box is the editable
                                                                                                                   ' one.
                                                                                                                   Ui.FindControls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                                                                                                                   Click(f, "Open")
                                                                                                               End Sub}},
                                                      Sub() ClickDebug(main, "Open in old format")))
                   ' The opened notebook's text is expected to be exactly the one text written
                   ' above.
                   Assert.Equal("old format", Ui.TreeOf(main).m_NoteSource.GetTextVersion())
               End Sub)
    End Sub
End Class
