' Groups what writing code needs into one object: the BinaryWriter, the destination CMultiStream,
' the EImgDest choice, the CMultiStream_Delaid source and a CTempStore.
Imports SubStreams

Namespace general
Friend Class CWriter
    Friend m_bw As System.IO.BinaryWriter
    Friend m_msDest As CMultiStream
    Friend m_ImgDest As EImgDest = EImgDest.Store
    Friend m_msSource As CMultiStream_Delaid
    Friend m_temp As management.CTempStore
    Public Sub New(ByVal bw As System.IO.BinaryWriter, ByVal ms As CMultiStream, ByVal ImgDest As EImgDest, ByVal msSrce As CMultiStream_Delaid, ByVal temp As management.CTempStore)
        m_bw = bw
        m_msDest = ms
        ' The only constructor always sets this field, replacing the Store initializer.
        m_ImgDest = ImgDest
        m_msSource = msSrce
        m_temp = temp
    End Sub
End Class
End Namespace
