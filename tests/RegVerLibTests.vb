Imports RegVerLib
Imports RegVerLib.News
Imports RegVerLib.Questionaire

''' <summary>
''' Each test drives one RegVerLib type directly, with no windows: the settings store, version
''' numbers, the length-prefixed string codec, and the request and reply messages built on that
''' codec.
''' </summary>
Public Class RegVerLibTests
    ''' <summary>
    ''' Wraps the writer's whole accumulated text in a fresh reader, so each round trip reads back
    ''' exactly the fields just written, starting from the first.
    ''' </summary>
    Private Shared Function Reader(ByVal sw As CStringWriter) As CStringReader
        Return New CStringReader(sw.p_sStream)
    End Function

    <Fact>
    Public Sub SettingsStoreWritesReadsAndIncrementsEachType()
        Dim reg As New TRegAccess(Of ERegVerLib)
        ' Writing before SetAppName is expected to throw, so a store must be named first; the GUID
        ' suffix gives every run its own settings and leaves the program's and other runs' values
        ' untouched.
        Assert.Throws(Of Exception)(Sub() reg.WriteSetting(ERegVerLib.NumRun, 1))
        reg.SetAppName("RegVerLibTests" & Guid.NewGuid().ToString("N"))
        Try
            reg.WriteSetting(ERegVerLib.NewstVersionKnown, "cookie")
            Assert.Equal("cookie", reg.ReadSetting_str(ERegVerLib.NewstVersionKnown))
            ' An unset key returns the supplied default instead of failing.
            Assert.Equal("none", reg.ReadSetting_str(ERegVerLib.RegistratinId, "none"))

            reg.WriteSetting(ERegVerLib.RegistrationDealtwith, True)
            Assert.True(reg.ReadSetting_bool(ERegVerLib.RegistrationDealtwith))
            reg.WriteSetting(ERegVerLib.RegistrationDealtwith, False)
            ' A stored False wins over the default True passed here, while PaidFor, never written,
            ' falls back to that default.
            Assert.False(reg.ReadSetting_bool(ERegVerLib.RegistrationDealtwith, True))
            Assert.True(reg.ReadSetting_bool(ERegVerLib.PaidFor, True))

            reg.WriteSetting(ERegVerLib.NumRun, 41)
            ' Increment adds to the stored value: 41 + 1 gives 42.
            reg.IncrementSetting(ERegVerLib.NumRun, 1)
            Assert.Equal(42, reg.ReadSetting_int32(ERegVerLib.NumRun))
            ' On a key never written, the count starts from zero: 0 + 3 gives 3.
            reg.IncrementSetting(ERegVerLib.NumDocsCreated, 3)
            Assert.Equal(3, reg.ReadSetting_int32(ERegVerLib.NumDocsCreated))
            Assert.Equal(7, reg.ReadSetting_int32(ERegVerLib.FeatureFlags, 7))

            ' 5000000000 is above Int32.MaxValue (2147483647), so the Int64 read returns it whole
            ' while the Int32 read of the same key is expected to give 0 rather than throw or
            ' wrap.
            reg.WriteSetting(ERegVerLib.TotalSessionTime, 5000000000L)
            Assert.Equal(5000000000L, reg.ReadSetting_int64(ERegVerLib.TotalSessionTime))
            Assert.Equal(0, reg.ReadSetting_int32(ERegVerLib.TotalSessionTime))

            ' A UTC time on a leap day checks that both the value and its Kind survive storage,
            ' not just the date.
            Dim dt As New Date(2024, 2, 29, 13, 45, 10, DateTimeKind.Utc)
            reg.WriteSetting(ERegVerLib.dateInstalationDate, dt)
            Assert.Equal(dt, reg.ReadSetting_date(ERegVerLib.dateInstalationDate))
            Assert.Equal(DateTimeKind.Utc, reg.ReadSetting_date(ERegVerLib.dateInstalationDate).Kind)
            ' An unset date with no default reads as 1 January 1900; given a default, the default
            ' comes back.
            Assert.Equal(#1/1/1900#, reg.ReadSetting_date(ERegVerLib.DateLastUpdated))
            Assert.Equal(dt, reg.ReadSetting_date(ERegVerLib.DateLastUpdated, dt))
        Finally
            ' VB's DeleteSetting removes the uniquely named section in Finally, so it runs whether
            ' or not an assertion failed.
            DeleteSetting(reg.m_sAppName)
        End Try
    End Sub

    <Fact>
    Public Sub VersionNumbersParseAndCompare()
        ' InitFromVersionString overwrites only the parts present: "4.5" replaces the first two of
        ' 1.12.3 and keeps the 3, "7" then keeps 5.3, and text with no numbers leaves 7.5.3
        ' unchanged.
        Dim v As New CVersionNumber("1.12.3")
        Assert.Equal("1.12.3", v.p_sVersion)
        v.InitFromVersionString("4.5")
        Assert.Equal("4.5.3", v.p_sVersion)
        v.InitFromVersionString("7")
        Assert.Equal("7.5.3", v.p_sVersion)
        v.InitFromVersionString("x.y.z")
        Assert.Equal("7.5.3", v.p_sVersion)

        ' Parts compare as numbers, left to right: 10 beats 9 in the second part, so 1.10.0 is
        ' newer even though it sorts lower as text; the result is 1, -1 or 0.
        Assert.Equal(1, New CVersionNumber("1.10.0").Compare(New CVersionNumber("1.9.9")))
        Assert.Equal(-1, New CVersionNumber("1.9.9").Compare(New CVersionNumber("2.0.0")))
        Assert.Equal(0, New CVersionNumber(2, 0, 1).Compare(New CVersionNumber("2.0.1")))
    End Sub

    <Fact>
    Public Sub StringWriterAndReaderRoundTrip()
        Dim dt As New Date(2020, 1, 2, 3, 4, 5, DateTimeKind.Local)
        Dim sw As New CStringWriter()
        sw.Add("ab")
        sw.Add("")
        sw.Add("a:1:")
        sw.Add(-5)
        sw.Add(1234567890123L)
        sw.Add(True)
        sw.Add(dt)
        ' Each field is its length, a colon, then its text, with no separator: "ab" is "2:ab", ""
        ' is "0:", "a:1:" is "4:a:1:" with its colons counted rather than escaped, and -5 is
        ' written as the text "2:-5".
        Assert.StartsWith("2:ab0:4:a:1:2:-5", sw.p_sStream)

        Dim sr As CStringReader = Reader(sw)
        Assert.Equal("ab", sr.GetNextString())
        Assert.Equal("", sr.GetNextString())
        Assert.Equal("a:1:", sr.GetNextString())
        Assert.Equal(-5, sr.GetNextInt())
        Assert.Equal(1234567890123L, sr.GetNextInt64())
        Assert.True(sr.GetNextBoolean())
        Assert.Equal(dt, sr.GetNextDate())
        ' Past the end: empty fields and zeros.
        Assert.Equal("", sr.GetNextString())
        Assert.Equal(0, sr.GetNextInt())

        ' Parsing stops at a length that is not a number.
        sr = New CStringReader("1:ax:b1:c")
        ' After "1:a" the next length would be "x", so the second read gives "" and "b1:c" is
        ' never reached.
        Assert.Equal("a", sr.GetNextString())
        Assert.Equal("", sr.GetNextString())
        ' A last field shorter than its length is dropped.
        sr = New CStringReader("1:a5:bcde")
        ' "5:" asks for five characters but only "bcde" (four) remain, so the second read gives
        ' "".
        Assert.Equal("a", sr.GetNextString())
        Assert.Equal("", sr.GetNextString())
    End Sub

    <Fact>
    Public Sub UpdateRequestAndReplyWireForms()
        Dim rq As New CUpdateRequest With {.m_iNewsId = 3, .m_iCurrentNewsVersion = 4, .m_idProduct = 5, .m_version = New CVersionNumber(1, 2, 3)}
        Dim sw As New CStringWriter()
        ' The request writes itself to the writer, and a fresh instance reads it back field by
        ' field, including the nested version.
        rq.WriteTo_sw(sw)
        Dim rq2 As New CUpdateRequest()
        rq2.ReadFrom_sr(Reader(sw))
        Assert.Equal({3, 4, 5}, {rq2.m_iNewsId, rq2.m_iCurrentNewsVersion, rq2.m_idProduct})
        Assert.Equal("1.2.3", rq2.m_version.p_sVersion)
        ' An unknown format version leaves the defaults.
        rq2 = New CUpdateRequest()
        ' Here the first field reads as "2", and the next asks for nine characters where only one
        ' remains; m_iNewsId is expected to keep its default of 0.
        rq2.ReadFrom_sr(New CStringReader("1:29:3"))
        Assert.Equal(0, rq2.m_iNewsId)

        Dim rp As New CUpdateReply With {.m_version = New CVersionNumber(2, 0, 1), .m_sVersionDownloadPage = "http://x/dl"}
        ' The news item nests inside the reply; its three strings and three integers are checked
        ' separately after the read.
        rp.m_news = New CNewsItem With {.m_sNews = "news", .m_sLink = "http://x", .m_width = 300, .m_height = 200, .m_iNewsVersion = 9, .m_sLinkTitle = "More"}
        sw = New CStringWriter()
        rp.WriteTo_sw(sw)
        Dim rp2 As New CUpdateReply()
        rp2.ReadFrom_sr(Reader(sw))
        Assert.Equal("2.0.1", rp2.m_version.p_sVersion)
        Assert.Equal({"news", "http://x", "More"}, {rp2.m_news.m_sNews, rp2.m_news.m_sLink, rp2.m_news.m_sLinkTitle})
        Assert.Equal({300, 200, 9}, {rp2.m_news.m_width, rp2.m_news.m_height, rp2.m_news.m_iNewsVersion})
        Assert.Equal("http://x/dl", rp2.m_sVersionDownloadPage)

        ' Without version and news, both stay Nothing and the page still lines up.
        rp = New CUpdateReply With {.m_sVersionDownloadPage = "p"}
        sw = New CStringWriter()
        rp.WriteTo_sw(sw)
        rp2 = New CUpdateReply()
        rp2.ReadFrom_sr(Reader(sw))
        Assert.Null(rp2.m_version)
        Assert.Null(rp2.m_news)
        Assert.Equal("p", rp2.m_sVersionDownloadPage)
    End Sub

    <Fact>
    Public Sub RegistrationRequestAndReplyWireForms()
        Dim rq As New CRegistrationRequest With {.m_idProduct = 7, .m_sProductVersion = "1.0.2", .m_sEmail = "a@b.c",
            .m_bAllowEmail = True, .m_ReferedFrom = EReferedFrom.Google, .m_sExpectedUsage = "notes"}
        Dim sw As New CStringWriter()
        ' Registration messages use WriteToSw and ReadFromSr_io rather than the
        ' WriteTo_sw/ReadFrom_sr pair of the other messages.
        rq.WriteToSw(sw)
        Dim rq2 As New CRegistrationRequest()
        rq2.ReadFromSr_io(Reader(sw))
        Assert.Equal(7, rq2.m_idProduct)
        Assert.Equal({"1.0.2", "a@b.c", "notes"}, {rq2.m_sProductVersion, rq2.m_sEmail, rq2.m_sExpectedUsage})
        Assert.True(rq2.m_bAllowEmail)
        Assert.Equal(EReferedFrom.Google, rq2.m_ReferedFrom)
        ' Unlike CUpdateRequest, which keeps its defaults on an unknown header, this reader is
        ' expected to throw IOException on the one-field input "1:2".
        Assert.Throws(Of IOException)(Sub() rq2.ReadFromSr_io(New CStringReader("1:2")))

        Dim rp As New CRegistrationReply With {.m_iRegestationId = 1234}
        sw = New CStringWriter()
        rp.WriteTo_sw(sw)
        Dim rp2 As New CRegistrationReply()
        rp2.ReadFrom_sr(Reader(sw))
        Assert.Equal(1234, rp2.m_iRegestationId)
    End Sub

    <Fact>
    Public Sub QuestionareRequestWireForm()
        ' Every field gets a distinct value, so a field read into the wrong member fails one of
        ' the checks.
        Dim rq As New CQuestionareRequest With {.m_RejectionReason = ERejectionReason.NotWhatIExpected,
            .m_sOtherReasons = "other", .m_sSuggestions = "more", .m_sVerson = "1.2.3", .m_iNumRun = 10,
            .m_iNumDocsCreated = 2, .m_iRegistrationId = 99, .m_iFeatureFlags = FWaspPadFeatureFlags.Sort Or FWaspPadFeatureFlags.Zoom,
            .m_secondsAverageSessionLength = 600, .m_idProduct = 5, .m_dateInstalledOn = New Date(2019, 5, 6)}
        Dim sw As New CStringWriter()
        rq.WriteTo_sw(sw)
        Dim rq2 As New CQuestionareRequest()
        rq2.ReadFrom_sr(Reader(sw))
        Assert.Equal(ERejectionReason.NotWhatIExpected, rq2.m_RejectionReason)
        Assert.Equal({"other", "more", "1.2.3"}, {rq2.m_sOtherReasons, rq2.m_sSuggestions, rq2.m_sVerson})
        Assert.Equal({10, 2, 99, 600, 5}, {rq2.m_iNumRun, rq2.m_iNumDocsCreated, rq2.m_iRegistrationId, rq2.m_secondsAverageSessionLength, rq2.m_idProduct})
        ' The flags are written as two enum members joined with Or, and the value read back is
        ' cast to the enum to compare.
        Assert.Equal(FWaspPadFeatureFlags.Sort Or FWaspPadFeatureFlags.Zoom, CType(rq2.m_iFeatureFlags, FWaspPadFeatureFlags))
        Assert.Equal(New Date(2019, 5, 6), rq2.m_dateInstalledOn)
    End Sub
End Class
