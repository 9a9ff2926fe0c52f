' Serializes the registration request sent with the user's details and the reply carrying the
' assigned registration id.
Imports System.IO

Public Class CRegistrationRequest
	Public				m_sProductVersion As String = ""
	Public				m_sEmail As String = ""
	Public				m_bAllowEmail As Boolean = False
	Public				m_idProduct As Integer = 0
	Public				m_ReferedFrom As EReferedFrom
	Public				m_sExpectedUsage As String = ""

	Public Sub WriteToSw(ByVal sw As CStringWriter)
		sw.Add(1)				' version
		sw.Add(m_idProduct)
		sw.Add(m_sProductVersion)
		sw.Add(m_sEmail)
		sw.Add(m_bAllowEmail)
		sw.Add(CInt(m_ReferedFrom))
		sw.Add(m_sExpectedUsage)
	End Sub


	Public Sub ReadFromSr_io(ByVal sr As CStringReader)
		Dim				nVersion As Integer = sr.GetNextInt()
		If nVersion = 1 Then
			m_idProduct = sr.GetNextInt()
			m_sProductVersion = sr.GetNextString()
			m_sEmail = sr.GetNextString()
			m_bAllowEmail = sr.GetNextBoolean()
			m_ReferedFrom = CType(sr.GetNextInt(), EReferedFrom)
			m_sExpectedUsage = sr.GetNextString()
		Else
			' Unlike the other readers here, any format number other than 1 raises an IOException
			' instead of keeping defaults.
			Throw New System.IO.IOException("Error parsing string stream")
		End If
	End Sub
End Class

Public Class CRegistrationReply
	''' <summary>
	''' Stays -1 until a reply is read. An empty or exhausted stream reads as 0, since GetNextInt
	''' returns 0 when no string is left.
	''' </summary>
	Public				m_iRegestationId As Integer = -1

	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		sw.AddString(m_iRegestationId.ToString())
	End Sub


	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		m_iRegestationId = sr.GetNextInt()
	End Sub
End Class
