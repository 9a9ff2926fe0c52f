' An undo record for opening or closing one node, which is found again by key each time the record
' runs. Redo performs the recorded expansion type and Undo performs the opposite one. Each then
' applies the selection record for its own side, if there is one. Open and Close check the node's
' current state first, so repeating them changes nothing, and a key no longer in the tree is
' skipped.
Namespace NodeView
Friend Class CRecord_Expansion
    Implements WaspPad.central.IRecord

#Region " Data "
    Friend m_tree As CTree
    Friend m_skeyNote As String
    Friend m_ExpansionType As EExpansionType = EExpansionType.Open
    Friend m_selrecAfter As ISelectionRecord
    Friend m_selrecBefore As ISelectionRecord
#End Region

#Region " New "
    Sub New(ByVal treeEdit As CTree, ByVal skeyNote As String, ByVal ExpansionType As EExpansionType, ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)
        Me.m_skeyNote = skeyNote
        Me.m_ExpansionType = ExpansionType
        Me.m_tree = treeEdit
        Me.m_selrecBefore = selrecBefore
        Me.m_selrecAfter = selrecAfter
    End Sub
#End Region

#Region " Re/Un-do "

    Public Sub Open()
        Dim nd As CNode = m_tree.FindNodeFromKey(m_skeyNote)
        If nd IsNot Nothing Then
            If Not nd.p_bIsExpanded Then nd.Expand(Navigate.EActionSource.Application)
        End If
    End Sub

    Public Sub Close()
        Dim nd As CNode = m_tree.FindNodeFromKey(m_skeyNote)
        If nd IsNot Nothing Then
            If nd.p_bIsExpanded Then nd.Collapse(Navigate.EActionSource.Application)
        End If
    End Sub

    Sub ApplySelRecAfter() Implements WaspPad.central.IRecord.ApplySelRecAfter
        If Me.m_selrecAfter IsNot Nothing Then _
              Me.m_selrecAfter.Apply(m_tree)
    End Sub

    ''' <summary>
    ''' The UpdateAndSel argument does not gate anything here; the after-selection is applied
    ''' whenever it is present.
    ''' </summary>
    Sub Redo(ByVal UpdateAndSel As WaspPad.central.ERecActions) Implements WaspPad.central.IRecord.Redo
        If Me.m_ExpansionType = EExpansionType.Open Then
            Open()
        Else
            Close()
        End If
        If Me.m_selrecAfter IsNot Nothing Then _
              Me.m_selrecAfter.Apply(m_tree)
    End Sub

    Sub Undo(ByVal UpdateAndSel As WaspPad.central.ERecActions) Implements WaspPad.central.IRecord.Undo
        If Me.m_ExpansionType = EExpansionType.Open Then
            Close()
        Else
            Open()
        End If
        If Me.m_selrecBefore IsNot Nothing Then _
               Me.m_selrecBefore.Apply(m_tree)
    End Sub

#End Region

End Class
End Namespace
