Option Strict On
Option Explicit On

Imports WaspPad.NoteTree
Imports WaspPad.central
Imports WaspPad.general

Namespace NodeView

  ''' <summary>
  ''' Implemented by whatever holds a list of nodes. The Event_ members tell it when a node is added
  ''' or removed, or when all nodes are cleared.
  ''' </summary>
  Interface INodelistContainer

#Region "Current Status Change Notifications"
    Sub Event_NodeAdded(ByVal Node As CNode)
    Sub Event_NodeRemoved(ByVal Node As CNode)
    Sub Event_SubNodesCleared()
#End Region
#Region "Access to Neighbor Objects"
    ReadOnly Property p_zNotes() As CRackOfNotes
    ReadOnly Property p_Nodes() As CRackOfNodes
    ReadOnly Property p_treeParent() As CTree
    ReadOnly Property p_notesBoundSublist() As CRackOfNotes
    ReadOnly Property p_iNetRelScale() As Integer
#End Region
#Region "Notes Interface"
    ''' <summary>
    ''' These pass resize notice upward toward the tree root.
    ''' </summary>
    Sub PropogateResizeWarningBackToRoot()
    Sub PropogateVirticalResizeBackToRoot()
    Function GetIndentSlowly() As Integer
#End Region
#Region "Linear singnature"
    'Nodes can be separated by \n, or by $nodeKey$. Because implementation of 
    'interface IContent is very complicate we make it simple and implement only
    'version \n 
    ReadOnly Property p_skeySoleReqiredNode() As String
#End Region
    Property p_bIsVallid() As Boolean
  End Interface

  ''' <summary>
  ''' Gives access to the owning node and tree.
  ''' </summary>
  Interface INodeParent

#Region "Access to Neighbors"
    ReadOnly Property p_Node() As CNode
    ReadOnly Property p_Tree() As CTree
#End Region

  End Interface

End Namespace
