''' <summary>
''' Reads and writes typed settings through VB's SaveSetting and GetSetting, under the application
''' name and a fixed "Feedback" section, keyed by the text of a value of type t. Booleans are stored
''' as "T" or "F", numbers as decimal text and dates as their ToBinary value, so every typed reader
''' parses the string form back. SetAppName must be called before any access, or each read or write
''' throws. modRegistry keeps one shared instance for ERegVerLib and exposes the paid-for flag
''' through it.
''' </summary>
Public Class TRegAccess(Of t)
	Friend Const					k_sRegSec_Feedback As String = "Feedback"
	Public m_sAppName As String = ""


	Public Sub SetAppName(ByVal sAppName As String)
		m_sAppName = sAppName
	End Sub


	Public Sub WriteSetting(ByVal RegValues As t, ByVal value As String)
		If m_sAppName = "" Then
			Throw New System.Exception("Appname has not been set ")
		End If
		SaveSetting(m_sAppName, k_sRegSec_Feedback, RegValues.ToString, value)

	End Sub

	Public Function ReadSetting_str(ByVal RegValues As t, Optional ByVal sDefault As String = "") As String
		If m_sAppName = "" Then
			Throw New System.Exception("Appname has not been set ")
		End If
		Return GetSetting(m_sAppName, k_sRegSec_Feedback, RegValues.ToString(), sDefault)
	End Function

	Public Sub WriteSetting(ByVal RegValues As t, ByVal value As Boolean)
		Dim				sValue As String = "F"
		If value Then
			sValue = "T"
		End If
		WriteSetting(RegValues, sValue)
	End Sub

	Public Function ReadSetting_bool(ByVal RegValues As t, Optional ByVal bDefault As Boolean = False) As Boolean
		Dim				sDefault As String = "F"
		If bDefault Then
			sDefault = "T"
		End If

		Return ReadSetting_str(RegValues, sDefault) = "T"
	End Function

	Public Sub WriteSetting(ByVal RegValues As t, ByVal value As Integer)
		WriteSetting(RegValues, value.ToString())
	End Sub

	Public Sub WriteSetting(ByVal RegValues As t, ByVal value As Long)
		WriteSetting(RegValues, value.ToString())
	End Sub

	Public Function ReadSetting_int32(ByVal RegValues As t, Optional ByVal iDefault As Integer = 0) As Integer
		Dim				s As String = ReadSetting_str(RegValues)
		Dim				i As Integer
		' A missing value returns iDefault, but an unparsable one returns 0: "abc" with iDefault 5
		' gives 0.
		If s = "" Then
			Return iDefault
		End If

		Try
			i = CInt(s)
		Catch ex As Exception
			i = 0
		End Try
		Return i
	End Function

	''' <summary>
	''' A missing value counts as 0, so incrementing it by 1 stores "1".
	''' </summary>
	Public Sub IncrementSetting(ByVal RegValues As t, ByVal iDelta As Integer)
		Dim				i As Integer = ReadSetting_int32(RegValues)
		i = i + iDelta
		WriteSetting(RegValues, i)

	End Sub

	Public Sub WriteSetting(ByVal RegValues As t, ByVal value As Date)
		' Stored as the Long from ToBinary, which ReadSetting_date turns back through FromBinary.
		WriteSetting(RegValues, value.ToBinary)
	End Sub

	Public Function ReadSetting_int64(ByVal RegValues As t, Optional ByVal iDefault As Long = 0) As Long
		Dim				s As String = ReadSetting_str(RegValues)
		Dim				l As Long
		If s = "" Then
			Return iDefault
		End If

		Try
			l = CLng(s)
		Catch ex As Exception
			l = 0L
		End Try
		Return l
	End Function

	''' <summary>
	''' A missing value reads as dateDefault; an unparsable one as 0, which FromBinary turns into
	''' DateTime.MinValue.
	''' </summary>
	Public Function ReadSetting_date(ByVal RegValues As t, Optional ByVal dateDefault As Date = #1/1/1900#) As Date
		Dim				i64 As Long = ReadSetting_int64(RegValues, dateDefault.ToBinary)
		Return System.DateTime.FromBinary(i64)
	End Function
End Class

Public Module modRegistry
	Public					g_RegVerLibReg As New TRegAccess(Of ERegVerLib)

	Public Property p_bIsPaidfor As Boolean
		Get
			' A missing PaidFor value reads as False.
			Return g_RegVerLibReg.ReadSetting_bool(ERegVerLib.PaidFor, False)
		End Get
		Set(ByVal value As Boolean)
			g_RegVerLibReg.WriteSetting(ERegVerLib.PaidFor, value)
		End Set
	End Property
End Module
