' Selection record for a content range between two endpoints plus an optional caret; it restores
' them by clearing the tree and reapplying both.
Imports WaspPad.central
Imports WaspPad.NoteTree
Namespace NodeView

Friend Class CSelectionRecord_Content
    Implements ISelectionRecord

    Friend m_epTop As CEndPoint = Nothing
    Friend m_epBot As CEndPoint = Nothing
    Friend m_skeyCaretAt As String = "", m_ceCaretAt As Integer = 0

    Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply

        tree.ClearSelectionAndCaret()
        ' An empty caret key skips placing the caret and leaves only the range selection.
        If m_skeyCaretAt <> "" Then
            tree.SetCharacterEntryLocationFromKeyAndCe(m_skeyCaretAt, m_ceCaretAt)
        End If
        tree.SetContentSelection(m_epTop, m_epBot)
        ' Scrolls to the top endpoint, not to the caret.
        tree.EnsureNodeVisible(m_epTop)

    End Sub 'Apply
    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.Content
        End Get
    End Property

    Public Sub New(ByVal epTop As CEndPoint, _
                   ByVal epBot As CEndPoint, _
                   ByVal skeyCaret As String, _
                   ByVal ceCaret As Integer)


        ' Both endpoints must be non-Nothing, since Copy is called on each.
        m_epTop = epTop.Copy
        m_epBot = epBot.Copy
        m_skeyCaretAt = skeyCaret
        m_ceCaretAt = ceCaret

    End Sub 'New
End Class 'CSelectionRecord_Content
End Namespace
