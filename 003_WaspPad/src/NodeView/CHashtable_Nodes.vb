' Hashtable of tree nodes keyed by each node's p_sKey, with Item returning the stored entry cast
' to CNode.
Namespace NodeView
Friend Class CHashtable_Nodes
    Inherits WaspPad.general.CHashtable

    Public Overloads Sub Add(ByVal tn As CNode)
        MyBase.Add(tn, tn.p_sKey)

    End Sub 'Add
    Public Shadows Function Item(ByVal sNodeId As String) As CNode
        Return CType(MyBase.Item(sNodeId), CNode)
    End Function 'Item


End Class 'CHashtable_Nodes
End Namespace
