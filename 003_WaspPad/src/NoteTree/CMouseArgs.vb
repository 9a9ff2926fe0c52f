Imports WaspPad.NodeView
Namespace NoteTree
''' <summary>
''' Carries one mouse event's context to content handlers: tree, button, hit block rectangle, point
''' and hit node, all set once by the constructor.
''' </summary>
Class CMouseArgs
    Friend m_treeEdit As CTree
    Friend m_button As MouseButtons
    Friend m_scsBlock As Rectangle
    Friend m_scAt As Point
    Friend m_nodeHit As CNode

    Sub New(tree As CTree, button As MouseButtons, scsblock As Rectangle, scAt As Point, nodeHit As CNode)
        m_treeEdit = tree
        m_button = button
        m_scsBlock = scsblock
        m_scAt = scAt
        m_nodeHit = nodeHit
    End Sub
End Class
End Namespace
