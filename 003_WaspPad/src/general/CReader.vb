' Groups a BinaryReader, its CMultiStream_Delaid source and a CTempStore so that reading code can
' pass all three together.
Imports SubStreams

Namespace general
Friend Class CReader
    Friend m_br As System.IO.BinaryReader
    Friend m_msSource As CMultiStream_Delaid
    Friend m_temp As management.CTempStore
    Public Sub New(ByVal br As System.IO.BinaryReader, ByVal msSource As CMultiStream_Delaid, ByVal temp As management.CTempStore)
        m_br = br
        m_msSource = msSource
        m_temp = temp
    End Sub
End Class
End Namespace
