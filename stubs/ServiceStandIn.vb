''' <summary>
''' Stand-in for the product's web service (Significant_DW_plus_VS/Service.asmx), which can't be had.
''' Serves the SOAP 1.1 methods RegVerLib's proxies call on 127.0.0.1:3778, reads each request with
''' RegVerLib's own wire classes and answers from ServiceData.xml beside the exe. Registrations and
''' questionnaires are kept in Registrations.xml and Questionaires.xml in the folder given as the
''' first argument (else beside the exe). Licence and purchase methods are always refused.
''' </summary>
Module modServiceStandIn
	Const					k_sNs As String = "http://TorriTia.com/"
	Const					k_sSoapNs As String = "http://schemas.xmlsoap.org/soap/envelope/"
	Private					m_sExeFolder As String = AppDomain.CurrentDomain.BaseDirectory
	Private					m_sKeepFolder As String = m_sExeFolder

	Sub Main(ByVal asArgs() As String)
		If asArgs.Length > 0 Then
			m_sKeepFolder = asArgs(0)
			Directory.CreateDirectory(m_sKeepFolder)
		End If
		Dim				listener As New HttpListener
		listener.Prefixes.Add("http://127.0.0.1:3778/Significant_DW_plus_VS/")
		listener.Start()
		Console.WriteLine("Serving http://127.0.0.1:3778/Significant_DW_plus_VS/Service.asmx")
		While True
			Answer(listener.GetContext())
		End While
	End Sub

	''' <summary>
	''' Reads the wrapped call from the SOAP body and writes its result, or a soap:Fault with HTTP 500.
	''' </summary>
	Private Sub Answer(ByVal ctx As HttpListenerContext)
		Dim				sMethod As String = ""
		Dim				sResult As String = ""
		Dim				sFault As String = ""
		Try
			Dim			xdCall As New XmlDocument
			xdCall.Load(ctx.Request.InputStream)
			Dim			xeCall As XmlElement = xdCall.DocumentElement.Item("Body", k_sSoapNs).FirstChild
			sMethod = xeCall.LocalName
			Select Case sMethod
				Case "CheckVersion"
					sResult = CheckVersion(xeCall.Item("textstreamNewsRequest", k_sNs).InnerText)
				Case "Register"
					sResult = Register(xeCall.Item("textstreamRegistartionRequest", k_sNs).InnerText)
				Case "UninstallQuestinaire"
					UninstallQuestinaire(xeCall.Item("textstreamUnquestRequest", k_sNs).InnerText)
				Case Else
					sFault = "The stand-in service does not serve " & sMethod & "."
			End Select
		Catch ex As Exception
			sFault = ex.Message
		End Try

		Dim				ms As New MemoryStream
		Dim				xw As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New Text.UTF8Encoding(False)})
		xw.WriteStartElement("soap", "Envelope", k_sSoapNs)
		xw.WriteStartElement("soap", "Body", k_sSoapNs)
		If sFault <> "" Then
			ctx.Response.StatusCode = 500
			xw.WriteStartElement("soap", "Fault", k_sSoapNs)
			xw.WriteElementString("faultcode", "", "soap:Server")
			xw.WriteElementString("faultstring", "", sFault)
			xw.WriteElementString("detail", "", "")
		Else
			xw.WriteStartElement(sMethod & "Response", k_sNs)
			xw.WriteElementString(sMethod & "Result", k_sNs, sResult)
		End If
		xw.Close()
		ctx.Response.ContentType = "text/xml; charset=utf-8"
		ctx.Response.ContentLength64 = ms.Length
		ctx.Response.OutputStream.Write(ms.ToArray(), 0, ms.Length)
		ctx.Response.Close()
	End Sub

	''' <summary>
	''' Offers the newest version when it is newer than the one the request carries, and the newest
	''' news item above the request's last news id.
	''' </summary>
	Private Function CheckVersion(ByVal sRequest As String) As String
		Dim				reqUpdate As New CUpdateRequest
		reqUpdate.ReadFrom_sr(New CStringReader(sRequest))
		Dim				xdData As New XmlDocument
		xdData.Load(Path.Combine(m_sExeFolder, "ServiceData.xml"))
		Dim				repUpdate As New CUpdateReply
		Dim				xeVersion As XmlElement = xdData.DocumentElement.Item("Version")
		Dim				verNewest As New CVersionNumber(xeVersion.GetAttribute("Number"))
		If verNewest.Compare(reqUpdate.m_version) > 0 Then
			repUpdate.m_version = verNewest
			repUpdate.m_sVersionDownloadPage = xeVersion.GetAttribute("DownloadPage")
		End If
		For Each xeNews As XmlElement In xdData.DocumentElement.GetElementsByTagName("News")
			Dim			iId As Integer = CInt(xeNews.GetAttribute("Id"))
			If iId > reqUpdate.m_iCurrentNewsVersion AndAlso (repUpdate.m_news Is Nothing OrElse iId > repUpdate.m_news.m_iNewsVersion) Then
				repUpdate.m_news = New CNewsItem With {.m_iNewsVersion = iId, .m_sNews = xeNews.GetAttribute("Text"), _
					.m_sLink = xeNews.GetAttribute("Link"), .m_sLinkTitle = xeNews.GetAttribute("LinkTitle"), _
					.m_width = CInt(xeNews.GetAttribute("Width")), .m_height = CInt(xeNews.GetAttribute("Height"))}
			End If
		Next
		Dim				swReply As New CStringWriter
		repUpdate.WriteTo_sw(swReply)
		Return swReply.p_sStream
	End Function

	Private Function Register(ByVal sRequest As String) As String
		Dim				reqReg As New CRegistrationRequest
		reqReg.ReadFromSr_io(New CStringReader(sRequest))
		Dim				repReg As New CRegistrationReply
		repReg.m_iRegestationId = Keep("Registrations.xml", "Registration", "Product", reqReg.m_idProduct, _
			"Version", reqReg.m_sProductVersion, "Email", reqReg.m_sEmail, "AllowEmail", reqReg.m_bAllowEmail, _
			"ReferedFrom", reqReg.m_ReferedFrom.ToString(), "ExpectedUsage", reqReg.m_sExpectedUsage)
		Dim				swReply As New CStringWriter
		repReg.WriteTo_sw(swReply)
		Return swReply.p_sStream
	End Function

	Private Sub UninstallQuestinaire(ByVal sRequest As String)
		Dim				reqQuest As New CQuestionareRequest
		reqQuest.ReadFrom_sr(New CStringReader(sRequest))
		Keep("Questionaires.xml", "Questionaire", "Product", reqQuest.m_idProduct, "Version", reqQuest.m_sVerson, _
			"Reason", reqQuest.m_RejectionReason.ToString(), "OtherReasons", reqQuest.m_sOtherReasons, _
			"Suggestions", reqQuest.m_sSuggestions, "NumRun", reqQuest.m_iNumRun, "NumDocsCreated", reqQuest.m_iNumDocsCreated, _
			"RegistrationId", reqQuest.m_iRegistrationId, "FeatureFlags", reqQuest.m_iFeatureFlags, _
			"AverageSessionSeconds", reqQuest.m_secondsAverageSessionLength, "InstalledOn", reqQuest.m_dateInstalledOn.ToString("s"))
	End Sub

	''' <summary>
	''' Appends an element with the given name/value attribute pairs to a file in the keep folder and
	''' returns its number there, counting from 1.
	''' </summary>
	Private Function Keep(ByVal sFile As String, ByVal sElement As String, ByVal ParamArray aNameValue() As Object) As Integer
		Dim				sPath As String = Path.Combine(m_sKeepFolder, sFile)
		Dim				xd As New XmlDocument
		If File.Exists(sPath) Then
			xd.Load(sPath)
		Else
			xd.AppendChild(xd.CreateElement(sElement & "s"))
		End If
		Dim				xe As XmlElement = xd.DocumentElement.AppendChild(xd.CreateElement(sElement))
		Dim				iNumber As Integer = xd.DocumentElement.ChildNodes.Count
		xe.SetAttribute("Number", iNumber)
		For i As Integer = 0 To aNameValue.Length - 1 Step 2
			xe.SetAttribute(aNameValue(i), aNameValue(i + 1))
		Next
		xd.Save(sPath)
		Return iNumber
	End Function
End Module
