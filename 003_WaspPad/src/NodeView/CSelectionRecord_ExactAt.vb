' Selection record that restores a bare caret at a note key and content index, with no range.
Namespace NodeView
Friend Class CSelectionRecord_ExactAt
    Implements ISelectionRecord

    Friend m_skeyNoteKeyFocussed As String = ""
    Friend m_ceFocussed As Integer = 0

    Public Sub New(ByVal skeyNoteKeyFocussed As String, _
              ByVal ceFocussed As Integer)
        m_skeyNoteKeyFocussed = skeyNoteKeyFocussed
        m_ceFocussed = ceFocussed

    End Sub 'New
    Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply

        tree.ClearSelectionAndCaret()
        ' Unlike CSelectionRecord_Content, this does not check for an empty key. The note is then
        ' scrolled into view by the same key.
        tree.SetCharacterEntryLocationFromKeyAndCe(m_skeyNoteKeyFocussed, m_ceFocussed)
        tree.EnsureNodeVisible(m_skeyNoteKeyFocussed)
    End Sub 'Apply

    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.AtExact
        End Get
    End Property

End Class 'CSelectionRecord_ExactAt
End Namespace
