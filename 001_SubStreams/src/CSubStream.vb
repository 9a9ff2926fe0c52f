Imports System.IO

''' <summary>
''' A named stream inside a multistream file. Its data fills the first 4088 bytes of each 4096 byte
''' block; the last 8 bytes of a block link to the next block of the chain (0 ends it).
''' </summary>
Public Class CSubStream
    Inherits Stream

    Private Const k_iBlockDataLen As Long = 4088

    Private m_ssd As CSubStreamDesc
    Private m_iPosition As Long
    Private m_iCacheIndex As Long
    Private m_iCacheBlock As Long

    Public Sub New()
    End Sub

    Friend Function Initialize(ByVal ssd As CSubStreamDesc) As Boolean
        m_ssd = ssd
        m_iPosition = 0
        m_iCacheIndex = 0
        m_iCacheBlock = ssd.m_iFirstBlock
        Return Not (ssd.m_msParent Is Nothing OrElse ssd.m_msParent.p_stream Is Nothing) And ssd.m_iFirstBlock > 0
    End Function

    Friend Shared Function GetNumberOfBlockRequiredForStreamLen(ByVal isLen As Long) As Long
        If isLen <= 0 Then Return 1
        Return (isLen + k_iBlockDataLen - 1) \ k_iBlockDataLen
    End Function

    ''' <summary>
    ''' Follows the chain to the block holding iPos, appending blocks when bGrow is set. The block
    ''' last reached is kept, so reading or writing on walks on from there.
    ''' </summary>
    Private Function GetBlockAt(ByVal iPos As Long, ByVal bGrow As Boolean) As Long
        Dim iIndexAt As Long = iPos \ k_iBlockDataLen
        If iIndexAt < m_iCacheIndex Then
            m_iCacheIndex = 0
            m_iCacheBlock = m_ssd.m_iFirstBlock
        End If
        While m_iCacheIndex < iIndexAt
            Dim iNext As Long = m_ssd.m_msParent.GetStreamBlockAfter(m_iCacheBlock)
            If iNext <= 0 Then
                If Not bGrow Then Return 0
                Dim zNew As System.Collections.ObjectModel.Collection(Of Long) = m_ssd.m_msParent.AppendBlocksAfter(m_iCacheBlock, 1)
                If zNew.Count = 0 Then Return 0
                iNext = zNew(0)
            End If
            m_iCacheBlock = iNext
            m_iCacheIndex += 1
        End While
        Return m_iCacheBlock
    End Function

    ''' <summary>
    ''' Points the parent stream at m_iPosition and returns how many of iLeft bytes fit in that
    ''' block; 0 past the end of the chain.
    ''' </summary>
    Private Function SeekParent(ByVal iLeft As Integer, ByVal bGrow As Boolean) As Integer
        Dim iBlock As Long = GetBlockAt(m_iPosition, bGrow)
        If iBlock <= 0 Then Return 0
        Dim iInBlock As Long = m_iPosition Mod k_iBlockDataLen
        m_ssd.m_msParent.p_stream.Position = iBlock * 4096L + iInBlock
        Return CInt(Math.Min(iLeft, k_iBlockDataLen - iInBlock))
    End Function

    Public Overrides Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
        Dim iRead As Integer = 0
        count = CInt(Math.Min(count, Math.Max(0, Length - m_iPosition)))
        While iRead < count
            Dim iChunk As Integer = SeekParent(count - iRead, False)
            If iChunk > 0 Then iChunk = m_ssd.m_msParent.p_stream.Read(buffer, offset + iRead, iChunk)
            If iChunk <= 0 Then Exit While
            iRead += iChunk
            m_iPosition += iChunk
        End While
        Return iRead
    End Function

    Public Overrides Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim iWritten As Integer = 0
        While iWritten < count
            Dim iChunk As Integer = SeekParent(count - iWritten, True)
            If iChunk <= 0 Then Throw New IOException("Can not extend substream '" & m_ssd.m_sName & "'")
            m_ssd.m_msParent.p_stream.Write(buffer, offset + iWritten, iChunk)
            iWritten += iChunk
            m_iPosition += iChunk
            If m_iPosition > m_ssd.m_isLen Then m_ssd.m_isLen = m_iPosition
        End While
    End Sub

    Public Overrides ReadOnly Property CanRead() As Boolean
        Get
            Return Not m_ssd Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property CanSeek() As Boolean
        Get
            Return Not m_ssd Is Nothing
        End Get
    End Property

    Public Overrides ReadOnly Property CanWrite() As Boolean
        Get
            Return Not m_ssd Is Nothing AndAlso m_ssd.m_msParent.p_stream.CanWrite
        End Get
    End Property

    Public Overrides ReadOnly Property Length() As Long
        Get
            Return m_ssd.m_isLen
        End Get
    End Property

    Public Overrides Property Position() As Long
        Get
            Return m_iPosition
        End Get
        Set(ByVal value As Long)
            m_iPosition = value
        End Set
    End Property

    Public Overrides Function Seek(ByVal offset As Long, ByVal origin As SeekOrigin) As Long
        Select Case origin
            Case SeekOrigin.Begin
                m_iPosition = offset
            Case SeekOrigin.Current
                m_iPosition += offset
            Case SeekOrigin.End
                m_iPosition = Length + offset
        End Select
        Return m_iPosition
    End Function

    Public Overrides Sub SetLength(ByVal value As Long)
        If value > 0 AndAlso GetBlockAt(value - 1, True) <= 0 Then Throw New IOException("Can not extend substream '" & m_ssd.m_sName & "'")
        m_ssd.m_isLen = value
    End Sub

    Public Overrides Sub Flush()
        m_ssd.m_msParent.p_stream.Flush()
    End Sub

    ''' <summary>
    ''' The length stays in the descriptor; the parent file stays open.
    ''' </summary>
    Public Overrides Sub Close()
        If Not m_ssd Is Nothing Then
            m_ssd.EventSubStreamClosed()
            m_ssd = Nothing
        End If
        MyBase.Close()
    End Sub
End Class
