' Encodes values as one length-prefixed string and decodes them back. CStringWriter stores each
' value as "length:" plus its text, and p_sStream joins them. CStringReader splits the stream into
' those strings at construction and hands them out in order, with typed getters parsing each one,
' so reads must follow the writer's order and types.
Imports System.Collections.ObjectModel



Public Class CStringWriter
	Private m_aStrings As Collection(Of String) = New Collection(Of String)()

	Public Sub Add(ByVal dt As Date)
		Dim i64 As Long = dt.ToBinary()
		Add(i64)
	End Sub

	Public Sub Add(ByVal s As String)
		' Example: "abc" becomes "3:abc", True becomes "1:T" and 42 becomes "2:42".
		m_aStrings.Add(s.Length.ToString() & ":")
		m_aStrings.Add(s)
	End Sub

	Public Sub Add(ByVal i As Long)
		Add(i.ToString)
	End Sub

	Public Sub Add(ByVal i As Integer)
		Add(i.ToString)
	End Sub

	Public Sub Add(ByVal b As Boolean)
		If b Then
			Add("T")
		Else
			Add("F")
		End If
	End Sub

	Public Sub AddString(ByVal s As String)
		Add(s)
	End Sub


	Public ReadOnly Property p_sStream() As String
		Get
			Dim s As String = ""
			For Each sAdd As String In m_aStrings
				s = s & sAdd
			Next sAdd
			Return s
		End Get
	End Property

End Class

Public Class CStringReader
	Friend m_aStrings As Collection(Of String) = New Collection(Of String)()
	Friend m_indexAt As Integer = 0

	Sub New(ByVal sStream As String)
		Dim				index As Integer = 0
		Dim				cLen As Integer = sStream.Length
		While (index >= 0) And (index < cLen)
			Dim			indexColon As Integer = 0
			indexColon = sStream.IndexOf(":"c, index)
			' Stops on a missing colon or an empty length before it.
			If indexColon <= index Then
				Exit While
			End If
			Dim			sLen As String = sStream.Substring(index, indexColon - index)
			Dim			len As Integer
			Try
				len = CInt(sLen)
			Catch ex As Exception
				Exit While
			End Try
			If len = 0 Then
				m_aStrings.Add("")
			ElseIf indexColon + 1 + len <= cLen Then
				m_aStrings.Add(sStream.Substring(indexColon + 1, len))
			End If
			' For "3:abc2:42": the colon at 1 with length 3 gives "abc" and index 5. The colon at
			' 6 gives "42" and index 9, which ends the loop.
			index = indexColon + len + 1
		End While
	End Sub

	Public Function GetNextDate() As Date
		Return System.DateTime.FromBinary(GetNextInt64())
	End Function

	Public Function GetNextInt64() As Long
		Dim				i64 As Long = 0
		Dim				s64 As String = GetNextString()
		If s64 <> "" Then
			i64 = CLng(s64)
		End If
		Return i64
	End Function

	Public Function GetNextInt() As Integer
		Dim				i As Integer = 0
		Dim				s As String = GetNextString()
		If s <> "" Then
			i = CInt(s)
		End If
		Return i
	End Function

	Public Function GetNextString() As String
		' Past the end it returns "", which GetNextInt reads as 0 and GetNextBoolean as False.
		If m_indexAt < m_aStrings.Count() Then
			m_indexAt = m_indexAt + 1
			Return m_aStrings.Item(m_indexAt - 1)
		Else
			Return ""
		End If
	End Function

	Public Function GetNextBoolean() As Boolean
		Dim				s As String = GetNextString()
		Return (s = "T")
	End Function


End Class
