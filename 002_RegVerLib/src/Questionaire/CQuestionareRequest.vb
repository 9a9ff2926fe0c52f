' Carries a questionnaire answer with usage figures. It is serialized behind a leading format
' number 1, so ReadFrom_sr skips streams of any other format and keeps its defaults.
Namespace Questionaire
Public Class CQuestionareRequest
	Public					m_RejectionReason As ERejectionReason = ERejectionReason.None
	Public					m_sOtherReasons As String = ""
	Public					m_sSuggestions As String = ""
	Public					m_sVerson As String = ""
	Public					m_iNumRun As Integer
	Public					m_iNumDocsCreated As Integer
	Public					m_iRegistrationId As Integer
	Public					m_iFeatureFlags As Integer
	Public					m_secondsAverageSessionLength As Integer
	Public					m_idProduct As Integer
	Public					m_dateInstalledOn As Date

	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		sw.Add(1)				' version number
		' The reason travels as its integer value and is cast back to ERejectionReason on read.
		sw.Add(CInt(m_RejectionReason))
		sw.Add(m_sOtherReasons)
		sw.Add(m_sSuggestions)
		sw.Add(m_iNumRun)
		sw.Add(m_iNumDocsCreated)
		sw.Add(m_iRegistrationId)
		sw.Add(m_iFeatureFlags)
		sw.Add(m_secondsAverageSessionLength)
		sw.Add(m_idProduct)
		' Written as the date's ToBinary value in text, which GetNextDate turns back into a Date.
		sw.Add(m_dateInstalledOn)
		' The version text goes last, after the date, and ReadFrom_sr reads it in that same
		' position.
		sw.Add(m_sVerson)
	End Sub

	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		Dim				iVersionNumber As Integer = sr.GetNextInt()
		If iVersionNumber = 1 Then
			m_RejectionReason = CType(sr.GetNextInt(), ERejectionReason)
			m_sOtherReasons = sr.GetNextString()
			m_sSuggestions = sr.GetNextString()
			m_iNumRun = sr.GetNextInt()
			m_iNumDocsCreated = sr.GetNextInt()
			m_iRegistrationId = sr.GetNextInt()
			m_iFeatureFlags = sr.GetNextInt()
			m_secondsAverageSessionLength = sr.GetNextInt()
			m_idProduct = sr.GetNextInt()
			m_dateInstalledOn = sr.GetNextDate()
			m_sVerson = sr.GetNextString()
		End If
	End Sub
End Class

End Namespace
