' Carries a node and a point together, both set once at construction.
Namespace NodeView
Friend Class CEventArgs_Node

#Region " Data "
    Friend m_node As CNode
    Friend m_pointAt As Point
#End Region

#Region " New "
    Sub New(ByVal node As CNode, ByVal pointAt As Point)
        m_node = node
        m_pointAt = pointAt
    End Sub
#End Region

End Class
End Namespace
