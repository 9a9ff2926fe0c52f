Imports System.IO

Module Subable

    Friend Const k_iNumOfIntsInABlock As Long = 1024

    ''' <summary>
    ''' Called where a stored tag or version does not match what the reader expects.
    ''' </summary>
    Friend Sub gstop()
        System.Diagnostics.Debugger.Break()
    End Sub


End Module

Friend Enum EBlockStatus
    None
    Physical
    Local
End Enum

Public Enum EVolume
    Load
    Quiet
End Enum

Public Enum EFileShare
    Read_NoShare
    Read_Shared
    ReadWrite_NoShare


End Enum

''' <summary>
''' Stores the file arguments and defers opening the file until Open is called.
''' </summary>
Public Class CMultiStream_Delaid
    Inherits CMultiStream

    Dim m_sfile As String = ""
    Dim m_FileMode As FileMode
    Dim m_access As EFileShare

    Public Sub New(ByVal sFile As String, ByVal FileMode As FileMode, ByVal access As EFileShare)
        m_sfile = sFile
        m_FileMode = FileMode
        m_access = access
    End Sub

    ''' <summary>
    ''' Returns True when already open or when opening succeeds. If OpenFileStream fails, Initialize
    ''' is skipped. With EVolume.Load, a failure is also shown in a message box.
    ''' </summary>
    Public Overrides Function Open(Optional ByVal volume As EVolume = EVolume.Quiet) As Boolean
        Dim sError As String = ""
        If Not Me.p_bIsOpen Then

            Dim fsFileStream As System.IO.FileStream

            fsFileStream = CMultiStream.OpenFileStream(m_sfile, m_FileMode, m_access, sError)
            If sError = "" Then sError = Me.Initialize(fsFileStream)
            If sError <> "" And volume = EVolume.Load Then MsgBox(sError, MsgBoxStyle.Information, "Failed to load '" & m_sfile & "'")
        End If
        Return sError = ""

    End Function
End Class
