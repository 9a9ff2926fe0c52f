''' <summary>
''' Holds a three-part version (major, feature, bug) that is parsed from dotted text or set
''' directly, and packs it into one integer so Compare can order two versions. Serialization writes
''' p_sVersion as a single string through CStringWriter, and ReadFrom_sr parses it back with
''' InitFromVersionString.
''' </summary>
Public Class CVersionNumber
	Public m_iMajor As Integer
	Public m_iFeature As Integer
	Public m_iBug As Integer

	Sub New()
	End Sub

	Public ReadOnly Property p_iBigNumber As Integer
		Get
			' Example: 1.1.0 packs to 1001000 and 1.0.5 to 1000005. Ordering holds while feature
			' and bug stay below 1000.
			Return m_iMajor * 1000000 + m_iFeature * 1000 + m_iBug
		End Get
	End Property

	Public Function Compare(ByVal v As CVersionNumber) As Integer

		If p_iBigNumber > v.p_iBigNumber Then
			Return 1
		End If

		If p_iBigNumber < v.p_iBigNumber Then
			Return -1
		End If

		Return 0
	End Function

	Sub New(ByVal sVersion As String)
		InitFromVersionString(sVersion)
	End Sub

	Sub InitFromVersionString(ByVal sVersion As String)
		Dim				indexDot As Integer = sVersion.IndexOf("."c)
		Dim				indexDot2 As Integer = sVersion.LastIndexOf("."c)
		If ((indexDot > 0) And (indexDot2 > 0)) And (indexDot <> indexDot2) Then
			Try
				m_iMajor = CInt(sVersion.Substring(0, indexDot))
				m_iFeature = CInt(sVersion.Substring(indexDot + 1, indexDot2 - indexDot))
				m_iBug = CInt(sVersion.Substring(indexDot2 + 1))
			Catch ex As Exception

			End Try
		ElseIf indexDot > 0 Then
			' Two-part text such as "2.5" sets major and feature and leaves bug unchanged. A
			' non-numeric part here raises from CInt to the caller.
			m_iMajor = CInt(sVersion.Substring(0, indexDot))
			m_iFeature = CInt(sVersion.Substring(indexDot + 1))
		Else
			Try
				m_iMajor = CInt(sVersion)
			Catch ex As Exception
			End Try
		End If
	End Sub

	Sub New(ByVal iMajor As Integer, ByVal iFeature As Integer, ByVal iBug As Integer)
		m_iMajor = iMajor
		m_iFeature = iFeature
		m_iBug = iBug
	End Sub

	Public ReadOnly Property p_sVersion() As String
		Get
			Return m_iMajor.ToString() & "." & m_iFeature.ToString & "." & m_iBug.ToString
		End Get
	End Property

	Public Sub WriteTo_sw(ByVal sw As CStringWriter)
		sw.AddString(p_sVersion)
	End Sub

	Public Sub ReadFrom_sr(ByVal sr As CStringReader)
		Dim				sVersion As String = sr.GetNextString()
		If sVersion <> "" Then
			InitFromVersionString(sVersion)
		End If
	End Sub
End Class
