Imports System.IO

''' <summary>
''' Holds the name, length and first block of one sub-stream, plus at most one open CSubStream.
''' CMultiStream stores these in the index sub-stream.
''' </summary>
Friend Class CSubStreamDesc
    ''' <summary>
    ''' May be an AU() many SU() or ST() block name
    ''' </summary>
    Friend m_sName As String = ""
    Friend m_isLen As Long
    Friend m_iFirstBlock As Long
    Friend m_msParent As CMultiStream


    ''' <summary>
    ''' p_bIsOpen depends on this field; EventSubStreamClosed clears it, which allows Open to be
    ''' called again.
    ''' </summary>
    Private m_ssOpen As CSubStream

    Sub EnsureClosed()
        If Not m_ssOpen Is Nothing Then m_ssOpen.Close()
    End Sub
    Sub EventSubStreamClosed()
        m_ssOpen = Nothing
    End Sub


    Public ReadOnly Property p_bIsOpen() As Boolean
        Get
            Return Not m_ssOpen Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Allows only one open instance per descriptor. A failed Initialize leaves the descriptor
    ''' closed, so it can be retried.
    ''' </summary>
    Function Open(ByRef sError As String) As CSubStream
        If Not p_bIsOpen Then
            m_ssOpen = New CSubStream()
            If Not m_ssOpen.Initialize(Me) Then
                m_ssOpen = Nothing
                sError = "Error initailizing substream '" + m_sName + "'"
            End If
        Else
            sError = "Can not open a substeam that is already open - " + m_sName
            Return Nothing

        End If
        Return m_ssOpen

    End Function


    Public Sub New(ByVal msParent As CMultiStream)
        Me.m_msParent = msParent
    End Sub

    ''' <summary>
    ''' Writes a version tag, then the fields in the order ReadFromBr expects. BinaryWriter writes
    ''' the string with a length prefix.
    ''' </summary>
    Overloads Sub WriteToBw(ByVal bw As BinaryWriter)
        bw.Write(CShort(23701)) ' Serializing version
        bw.Write(m_sName)   ' Size 4 + string
        bw.Write(m_isLen)   ' 8
        bw.Write(m_iFirstBlock) '8

    End Sub

    ''' <summary>
    ''' An unknown version tag breaks into the debugger and throws IOException, which stops the
    ''' index from loading.
    ''' </summary>
    Overloads Sub ReadFromBr(ByVal br As BinaryReader)
        Dim ser As Short

        ser = br.ReadInt16
        Select Case ser
            Case 23701
                m_sName = br.ReadString
                m_isLen = br.ReadInt64
                m_iFirstBlock = br.ReadInt64
            Case Else
                Call gstop()
                Throw New IOException("Invallid serializatin version")

        End Select
    End Sub

End Class
