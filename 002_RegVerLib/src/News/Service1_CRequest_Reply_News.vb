' Defines the request and reply for a news and version update exchange. Each class writes its
' fields to a CStringWriter and reads them from a CStringReader in the same fixed order. The
' request starts with a format number, and the reply marks its optional version and news item with
' boolean flags, so both sides must keep field order and types in step.
Namespace News
Public Class CUpdateRequest
	Public					m_iNewsId As Integer = 0
	Public					m_iCurrentNewsVersion As Integer = 0
	Public					m_idProduct As Integer = 0
	Public					m_version As New CVersionNumber()

	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		' Format number 1. ReadFrom_sr reads the fields only when it sees 1, and otherwise it
		' keeps the defaults.
		sw.Add(1)
		sw.Add(m_iNewsId)
		sw.Add(m_iCurrentNewsVersion)
		sw.Add(m_idProduct)
		m_version.WriteTo_sw(sw)
	End Sub


	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		Dim				iVersionNumber As Integer = sr.GetNextInt()
		If iVersionNumber = 1 Then
			m_iNewsId = sr.GetNextInt()
			m_iCurrentNewsVersion = sr.GetNextInt()
			m_idProduct = sr.GetNextInt()
			Dim	sVersion As String = sr.GetNextString()
			If sVersion <> "" Then
				m_version.InitFromVersionString(sVersion)
			End If
		End If
	End Sub
End Class

Public Class CUpdateReply
	Public							m_version As CVersionNumber			' nothing is no news
	Public							m_news As CNewsItem					' null for no news
	Public							m_sVersionDownloadPage As String = ""

	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		' The flag tells ReadFrom_sr whether a version string follows. A Nothing version writes
		' only False.
		If m_version IsNot Nothing Then
			sw.Add(True)
			m_version.WriteTo_sw(sw)
		Else
			sw.Add(False)
		End If

		If m_news IsNot Nothing Then
			sw.Add(True)
			m_news.WriteTo_sw(sw)
		Else
			sw.Add(False)
		End If
		sw.Add(m_sVersionDownloadPage)
	End Sub


	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		If sr.GetNextBoolean() Then
			m_version = New CVersionNumber()
			m_version.ReadFrom_sr(sr)
		End If
		If sr.GetNextBoolean() Then
			m_news = New CNewsItem
			m_news.ReadFrom_sr(sr)
		End If
		m_sVersionDownloadPage = sr.GetNextString()
	End Sub
End Class

Public Class CNewsItem
	Public m_sNews As String = ""
	Public m_sLink As String = ""
	Public m_width As Integer
	Public m_height As Integer
	Public m_iNewsVersion As Integer
	Public m_sLinkTitle As String = ""

	''' <summary>
	''' The order must match ReadFrom_sr below, field for field.
	''' </summary>
	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		sw.Add(m_sNews)
		sw.Add(m_sLink)
		sw.Add(m_width)
		sw.Add(m_height)
		sw.Add(m_iNewsVersion)
		sw.Add(m_sLinkTitle)
	End Sub


	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		m_sNews = sr.GetNextString()
		m_sLink = sr.GetNextString()
		m_width = sr.GetNextInt()
		m_height = sr.GetNextInt()
		m_iNewsVersion = sr.GetNextInt()
		m_sLinkTitle = sr.GetNextString()
	End Sub

End Class
End Namespace
