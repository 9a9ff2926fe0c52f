' An undo record for moving the tree's focus from one note to another, with both notes kept as
' keys. Redo focuses the after key and Undo the before key. Each then applies its matching
' selection record, but only when the action is Select or UpdateAndSelect.
Namespace NodeView
Friend Class CRecord_Focus
    Implements WaspPad.central.IRecord

#Region " Data "
    Friend m_tree As CTree
    Friend m_skeyFocusBefore As String
    Friend m_skeyFocusAfter As String
    Friend m_selrecAfter As ISelectionRecord
    Friend m_selrecBefore As ISelectionRecord
#End Region

#Region " New "
    Sub New(ByVal treeEdit As CTree, ByVal skeyFocusBefore As String, ByVal skeyFocusAfter As String, ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)
        Me.m_tree = treeEdit
        Me.m_skeyFocusBefore = skeyFocusBefore
        Me.m_skeyFocusAfter = skeyFocusAfter
        Me.m_selrecBefore = selrecBefore
        Me.m_selrecAfter = selrecAfter
    End Sub
#End Region

#Region " Re/Un-Do "
    ''' <summary>
    ''' An empty key refocuses the root by passing Nothing. A non-empty key is looked up in the
    ''' tree's note source, and if no note matches, the focus is left as it was.
    ''' </summary>
    Public Sub ApplyFocus(ByVal skeyFocus As String)
        Dim rackOfNotes As NoteTree.CRackOfNotes = Nothing
        If skeyFocus <> "" Then
            Dim myNote As NoteTree.CNote = Me.m_tree.m_NoteSource.FindNoteFromKey(skeyFocus)
            If myNote IsNot Nothing Then
                m_tree.FocusOn(myNote)
            End If
        Else
            'Back to the root
            m_tree.FocusOn(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Applies only the after-selection and leaves focus untouched; Redo calls it after ApplyFocus.
    ''' </summary>
    Public Sub ApplySelRecAfter() Implements WaspPad.central.IRecord.ApplySelRecAfter
        If m_selrecAfter IsNot Nothing Then m_selrecAfter.Apply(m_tree)
    End Sub

    Sub Redo(ByVal UpdateAndSel As WaspPad.central.ERecActions) Implements WaspPad.central.IRecord.Redo
        ApplyFocus(Me.m_skeyFocusAfter)
        Select Case UpdateAndSel
            Case central.ERecActions.Select, central.ERecActions.UpdateAndSelect : ApplySelRecAfter()
        End Select
    End Sub

    Sub Undo(ByVal UpdateAndSel As WaspPad.central.ERecActions) Implements WaspPad.central.IRecord.Undo
        ApplyFocus(Me.m_skeyFocusBefore)
        Select Case UpdateAndSel
            Case central.ERecActions.Select, central.ERecActions.UpdateAndSelect
                If Me.m_selrecBefore IsNot Nothing Then _
                   Me.m_selrecBefore.Apply(m_tree)
        End Select
    End Sub

#End Region

End Class
End Namespace
