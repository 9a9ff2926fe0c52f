' Event data carrying the key of the note that should receive focus.
Namespace NodeView
Friend Class CEventArgs_RequestFocus
    Inherits EventArgs

    Friend m_skeyFocus As String

    Public Sub New(ByVal skeyFocus As String)

        m_skeyFocus = skeyFocus
    End Sub
End Class 'CEventArgs_RequestFocus
End Namespace
