Namespace NodeView
Friend Class CEventArgs_QueryText

    Public m_sText As String
    ''' <summary>
    ''' Starts False and stays so unless set after construction.
    ''' </summary>
    Public m_bBlock As Boolean = False

End Class
End Namespace
