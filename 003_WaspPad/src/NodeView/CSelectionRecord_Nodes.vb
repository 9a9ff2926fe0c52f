' Selection record for index ranges of sibling nodes under one parent, stored as the parent's key
' and a list of CNodeSelectiongBit ranges. Apply finds the parent, makes sure it is expanded and
' laid out, then selects the ranges and scrolls to the first one.
Imports System.Collections.ObjectModel
Imports WaspPad.NoteTree
Namespace NodeView
Friend Class CSelectionRecord_Nodes
    Implements ISelectionRecord

    ''' <summary>
    ''' Empty means the siblings sit at the tree's top level.
    ''' </summary>
    Dim m_skeyParent As String = ""
    Dim m_zNodeSelectiongBits As New Collection(Of CNodeSelectiongBit)
    Public Sub New(ByVal ndSolo As CNode)
        Dim index As Integer = ndSolo.p_index
        If ndSolo.p_nodeParent IsNot Nothing Then
            m_skeyParent = ndSolo.p_nodeParent.p_sKey
        End If
        ' A single node is stored as a range that starts and ends at the same index.
        Me.m_zNodeSelectiongBits.Add(New CNodeSelectiongBit(index, index))
    End Sub 'New
    Public Sub New(ByVal keyParent As String, ByVal indexSolo As Integer)
        m_skeyParent = keyParent

        Me.m_zNodeSelectiongBits.Add(New CNodeSelectiongBit(indexSolo, indexSolo))
    End Sub 'New
    Public Sub New(ByVal keyParent As String, _
                  ByVal znsb As Collection(Of CNodeSelectiongBit))

        m_skeyParent = keyParent
        Dim nsb As CNodeSelectiongBit

        For Each nsb In znsb
            ' Each range is stored through nsb.Copy rather than as the caller's instance.
            Me.m_zNodeSelectiongBits.Add(nsb.Copy)
        Next
    End Sub 'New
    Public Sub New(ByVal nodes As CRackOfNodes, _
                   ByVal znsb As Collection(Of CNodeSelectiongBit))

        Dim ndParent As CNode = nodes.p_nodeParent
        If ndParent IsNot Nothing Then
            m_skeyParent = ndParent.p_sKey
        End If

        Dim nsb As CNodeSelectiongBit

        For Each nsb In znsb
            Me.m_zNodeSelectiongBits.Add(nsb.Copy)
        Next

    End Sub 'New

    Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply

        tree.ClearSelectionAndCaret()

        Dim Nodes As CRackOfNodes = tree.Nodes
        If m_skeyParent <> "" Then

            Dim noteParent As CNote = tree.m_NoteSource.GetNoteFromKey(m_skeyParent)
            If noteParent IsNot Nothing Then

                ' Reformat runs only if ExpandToVisibility returns True or the parent itself had
                ' to be expanded. This makes the parent's child nodes exist before FindNodeFromKey
                ' and nd.Nodes are used.
                Dim bReformat As Boolean = noteParent.ExpandToVisibility()
                If noteParent.p_bExpanded = False Then
                    noteParent.p_bExpanded = True
                    bReformat = True
                End If
                If bReformat Then
                    tree.Reformat()
                End If
                Dim nd As CNode = tree.FindNodeFromKey(m_skeyParent)
                If nd IsNot Nothing Then
                    ' If the parent note or its node is not found, the selection falls back to the
                    ' top-level nodes.
                    Nodes = nd.Nodes
                End If
            End If
        End If

        If Nodes IsNot Nothing Then
            tree.SetNodesSelection(Nodes, m_zNodeSelectiongBits)
            If m_zNodeSelectiongBits.Count > 0 Then
                ' Scrolls only to the top of the first stored range.
                Dim nd As CNode = Nodes(m_zNodeSelectiongBits(0).m_indexTop)
                tree.EnsureNodeVisible(nd)
            End If
        End If
    End Sub 'Apply

    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.Nodes
        End Get
    End Property

End Class 'CSelectionRecord_Nodes
End Namespace
