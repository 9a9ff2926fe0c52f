''' <summary>
''' Holds one file path and round-trips it through binary streams. The BinaryReader constructor,
''' also reached through BrFactory, reads exactly the one string that WriteToBw_io writes.
''' p_sSignature returns the path shortened by Main.ShortenFilePath.
''' </summary>
Friend Class CPreviousConnection

#Region " Data "
    Friend m_sPath As String = ""
#End Region

#Region " br fac "
    Shared Function BrFactory(ByVal br As IO.BinaryReader) As CPreviousConnection
        Return New CPreviousConnection(br)
    End Function
#End Region

#Region " Constructor "
    Sub New(ByVal br As IO.BinaryReader)
        m_sPath = br.ReadString
    End Sub
    Sub New(ByVal sPath As String)
        m_sPath = sPath
    End Sub
    Sub New()

    End Sub
#End Region

#Region " Access "

    Public ReadOnly Property p_sSignature() As String
        Get
            Return Main.ShortenFilePath(Me.m_sPath)
        End Get
    End Property

#End Region

#Region " Methods "
    Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        bw.Write(m_sPath)
    End Sub
#End Region

End Class
