' Keeps the ordered list of child CNode views under one parent container, mirroring that parent's
' notes, and stacks them vertically in data coordinates. Each node sits both in a key lookup table
' and in an ordered List. Insert, Add, Remove, RemoveByKey and Clear update both and report the
' change to the parent through its Event_ callbacks. EnsureSubListPopulation aligns the list with
' the parent's notes before EnsureInterfacePrecalcs lays the nodes out from a given top. After
' size changes, ResetSubNodeHeights and the Propogate methods re-stack the nodes and pass the
' change toward the root.
Imports WaspPad.general

Namespace NodeView

    Friend Class CRackOfNodes
        Implements IEnumerable

        ' Hashtable for quick access to Nodes by key
        Private m_Hashtable As CHashtable_Nodes
        ' ArrayList holds the nodes so they're in order too
        Private m_ArrayList As Collections.Generic.List(Of CNode)
        ' node with subnodes that owns this collection
        Private m_Parent As INodelistContainer
        ''' <summary>
        ''' Data-space extent of the whole list. Y is the top of the first node, Height is the sum
        ''' of all node heights, and Width is the tree's right edge after layout.
        ''' </summary>
        Private m_scdRect As Rectangle
        ''' <summary>
        ''' Bit flags; Invallid and SizeComporomized are read and written through p_bIsVallid and
        ''' p_bSizeCompromized.
        ''' </summary>
        Private m_NodeFlags As ENodeFlags
        ''' <summary>
        ''' Stops in the debugger if the node and note counts differ. Otherwise it walks both in
        ''' parallel and has each node check itself against the note at the same position.
        ''' </summary>
        Friend Sub CheckIntegrity(ByVal notes As Global.WaspPad.NoteTree.CRackOfNotes)
            If notes.Count <> Count Then Stop : Return
            Dim noteEnum As Collections.IEnumerator = notes.GetEnumerator()
            ' Iterate
            Dim nodeEnum As IEnumerator = Me.GetEnumerator()
            Dim nodeThis As CNode
            Dim noteThis As Global.WaspPad.NoteTree.CNote
            While nodeEnum.MoveNext()
                nodeThis = DirectCast(nodeEnum.Current(), CNode)
                noteEnum.MoveNext()
                noteThis = DirectCast(noteEnum.Current(), Global.WaspPad.NoteTree.CNote)
                nodeThis.CheckIntegrity(noteThis)
            End While 'Wend 
        End Sub
        ''' <summary>
        ''' Setting the value updates this list's flag and passes the same value to every child
        ''' node.
        ''' </summary>
        Friend Property p_bIsVallid() As Boolean
            Get
                Return (m_NodeFlags And ENodeFlags.Invallid) = 0
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    m_NodeFlags = m_NodeFlags And (Not ENodeFlags.Invallid)
                Else
                    m_NodeFlags = m_NodeFlags Or ENodeFlags.Invallid
                End If
                For Each node As CNode In m_ArrayList
                    node.p_bIsVallid = value
                Next 'next 
            End Set
        End Property
        Friend Sub ForceTotalExpansion()
            For Each node As CNode In m_ArrayList
                node.ForceTotalExpansion()
            Next 'next 
        End Sub
        ''' <summary>
        ''' Appends a Copy of each source node after any nodes already here. It goes through Add, so
        ''' each copy takes this list's validity.
        ''' </summary>
        Public Sub CopyFrom(ByVal rnSource As CRackOfNodes)
            For Each nSrc As CNode In rnSource
                Add(nSrc.Copy())
            Next 'next 
        End Sub
        ''' <summary>
        ''' ep.m_indexAt selects a node here, and ep.m_epSub, when present, continues inside it.
        ''' Returns False when no node exists at that index, or when a nested end point reaches a
        ''' collapsed node that cannot be expanded. A collapsed expandable node is expanded as a
        ''' user action and the check recurses into its sub-list. A node that is already expanded
        ''' returns True without descending.
        ''' </summary>
        Friend Function EnsureEndPoint(ByVal ep As CEndPoint) As Boolean
            Dim nodeAt As CNode = Me.Item(ep.m_indexAt)
            EnsureEndPoint = True
            If nodeAt Is Nothing Then
                EnsureEndPoint = False
            ElseIf ep.p_bHasSub Then
                If Not nodeAt.p_bIsExpanded Then
                    EnsureEndPoint = False
                    If nodeAt.p_bExpandable Then
                        nodeAt.Expand(Navigate.EActionSource.User)
                        EnsureEndPoint = nodeAt.Nodes.EnsureEndPoint(ep.m_epSub)
                    End If
                End If
            End If
        End Function
        Public ReadOnly Property p_nodeParent() As CNode
            Get
                ' Uses an exact type test, so any container that is not exactly a CNode, including
                ' a subclass, yields Nothing.
                If m_Parent IsNot Nothing AndAlso m_Parent.GetType Is GetType(CNode) Then
                    Return DirectCast(Me.m_Parent, CNode)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' Looks the key up among direct children first. Failing that, it searches each child's
        ''' sub-list depth first in list order and returns the first match, or Nothing.
        ''' </summary>
        Public Function FindNodeFromKey(ByVal sKey As String) As CNode
            Dim result As CNode = Nothing
            If Me.m_Hashtable.Contains(sKey) Then
                result = m_Hashtable.Item(sKey)
            Else
                For Each node As CNode In m_ArrayList
                    If node.Nodes IsNot Nothing Then
                        result = node.Nodes.FindNodeFromKey(sKey)
                        If result IsNot Nothing Then Exit For
                    End If
                Next 'next 
            End If
            Return result
        End Function
        ''' <summary>
        ''' Re-stacks the nodes from the current top, giving each node the running total as its new
        ''' top. A top of 100 with heights 20 and 30 gives node tops 100 and 120 and a list height
        ''' of 50.
        ''' </summary>
        Friend Sub ResetSubNodeHeights()
            m_scdRect.Height = 0
            Dim scdOut As Integer = m_scdRect.Top
            For Each node As CNode In m_ArrayList
                node.SetNewDataTop(scdOut)
                scdOut += node.p_scWholeNodeHeight
            Next 'next 
            m_scdRect.Height = scdOut - m_scdRect.Y
        End Sub
        Friend Sub SetNewDataTop(ByVal scdTop As Integer)
            ' An unchanged top needs no re-stacking.
            If m_scdRect.Y = scdTop Then Return
            m_scdRect.Y = scdTop
            ResetSubNodeHeights()
        End Sub
        ''' <summary>
        ''' Re-stacks, then notifies the parent only when this list's height actually changed.
        ''' Propagation therefore stops at the first level whose height stays the same.
        ''' </summary>
        Friend Sub PropogateVirticalResizeBackToRoot()
            Dim iWasHeight As Integer = p_dHeight
            ResetSubNodeHeights()
            If iWasHeight <> p_dHeight And m_Parent IsNot Nothing Then
                m_Parent.PropogateVirticalResizeBackToRoot()
            End If
        End Sub
        Friend Sub PropogateResizeWarningBackToRoot()
            ' Unlike the vertical-resize path, the warning flag is set at every level up to the
            ' root, unconditionally.
            p_bSizeCompromized = True
            If m_Parent IsNot Nothing Then
                m_Parent.PropogateResizeWarningBackToRoot()
            End If
        End Sub
        Public Property p_bSizeCompromized() As Boolean
            Get
                Return CBool(m_NodeFlags And (ENodeFlags.SizeComporomized))
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    m_NodeFlags = m_NodeFlags Or ENodeFlags.SizeComporomized
                Else
                    m_NodeFlags = m_NodeFlags And (Not ENodeFlags.SizeComporomized)
                End If
            End Set
        End Property
        Public ReadOnly Property p_notesBound() As NoteTree.CRackOfNotes
            Get
                Return m_Parent.p_notesBoundSublist
            End Get
        End Property
        Public Sub EnsureSubListPopulation()
            ' Does nothing without a parent or when the parent has no notes.
            If m_Parent Is Nothing OrElse m_Parent.p_zNotes Is Nothing Then Return
            Dim sReqKey As String = m_Parent.p_skeySoleReqiredNode
            ' An empty required key means the list mirrors every note of the parent, in the
            ' parent's order.
            If sReqKey = "" Then
                Dim iIndex As Integer = 0
                For Each note As Global.WaspPad.NoteTree.CNote In m_Parent.p_zNotes
                    Dim nd As CNode = Nothing
                    nd = Me.Item(note.p_sKey)
                    ' A missing node is created at the note's position, and an existing one is
                    ' moved there. Its lookup entry stays valid because the key does not change.
                    If nd Is Nothing Then
                        nd = New CNode(note)
                        Me.Insert(nd, iIndex)
                    Else
                        ' Nodes for earlier notes already fill positions 0 to iIndex-1. An
                        ' existing node for this note therefore sits at iIndex or later, which
                        ' keeps the Item call in range.
                        If m_ArrayList.Item(iIndex) IsNot nd Then
                            m_ArrayList.Remove(nd)
                            m_ArrayList.Insert(iIndex, nd)
                        End If
                    End If
                    iIndex += 1
                Next ' note 
                Dim znodesTooMany As Collections.ObjectModel.Collection(Of CNode) = New Collections.ObjectModel.Collection(Of CNode)()
                ' Leftover nodes can exist only if the counts differ. They are collected first and
                ' removed afterwards, because removing during the For Each over m_ArrayList would
                ' break the enumeration.
                If m_Parent.p_zNotes.Count <> m_ArrayList.Count Then
                    For Each node As CNode In m_ArrayList
                        If Not m_Parent.p_zNotes.ContainsKey(node.p_sKey) Then znodesTooMany.Add(node)
                    Next
                End If
                For Each node As CNode In znodesTooMany
                    Me.Remove(node)
                Next 'next 
            Else
                Dim nd As CNode = Nothing
                nd = Me.Item(sReqKey)
                ' A list that lacks the required node is emptied entirely. If the node is already
                ' present, every other node is removed and the required one kept as it is.
                If nd Is Nothing AndAlso Me.Count > 0 Then
                    Me.Clear()
                ElseIf nd IsNot Nothing AndAlso Me.Count > 1 Then
                    ' Iterates a snapshot from ToArray, since Remove changes m_ArrayList.
                    For Each node As CNode In m_ArrayList.ToArray()
                        If node IsNot nd Then Me.Remove(node)
                    Next
                End If
                If nd Is Nothing Then
                    ' The required node is built from the parent's bound note list. If that list
                    ' has no note with the key, this list stays empty.
                    Dim noteReqired As Global.WaspPad.NoteTree.CNote = m_Parent.p_notesBoundSublist.Note(sReqKey)
                    If noteReqired IsNot Nothing Then
                        nd = New CNode(noteReqired)
                        Me.Insert(nd, 0)
                    End If
                End If
            End If
        End Sub
        Public ReadOnly Property p_bSoloBinding() As Boolean
            Get
                ' True when the parent names a sole required node, which puts the list in
                ' single-node mode.
                Return m_Parent.p_skeySoleReqiredNode <> ""
            End Get
        End Property
        Public Function EnsureInterfacePrecalcs(ByVal rii As CRecacheInfo, ByVal scdTop As Integer, ByVal iIndent As Integer, ByVal scdIndent As Integer) As Integer
            ' Without a parent nothing is laid out, and the top passes through unchanged.
            If m_Parent Is Nothing Then Return scdTop
            ' Population runs first, so the nodes laid out below match the parent's current notes.
            EnsureSubListPopulation()
            ' We need this even if this note is not expanded
            m_scdRect.Y = scdTop
            m_scdRect.X = 0
            ' With no notes, the top is already recorded but the height is left as it was, and the
            ' caller's top is returned.
            If m_Parent.p_zNotes Is Nothing Then Return scdTop
            Dim riBelow As CRecacheInfo = New CRecacheInfo(rii)
            ' Each node lays itself out at the running top and returns the top for the next node.
            ' The final value is this list's bottom, which is also returned so the caller can
            ' continue below it.
            For Each node As CNode In m_ArrayList
                scdTop = node.EnsureInterfacePrecalcs(riBelow, scdTop, iIndent, scdIndent)
            Next 'next 
            m_scdRect.Width = rii.m_scdTreeRight
            m_scdRect.Height = scdTop - Me.m_scdRect.Y
            Return scdTop
        End Function
        ''' <summary>
        ''' Combines the incoming net scale with this list's relative scale, clamped to
        ''' k_iScaleMin..k_iScaleMax, before any node is drawn.
        ''' </summary>
        Public Function Render(ByVal ri As CRenderInfo) As Global.WaspPad.NodeView.ERowListRenderResult
            Dim lr As ERowListRenderResult = ERowListRenderResult.OK
            ' Scale
            ri.m_iNetScale = Math.Max(Math.Min((ri.m_iNetScale + Me.p_iRelScale), k_iScaleMax), k_iScaleMin)
            Render = ERowListRenderResult.OK
            ' Stops at the first node that reports running off the bottom. The result is the last
            ' rendered node's result, or OK for an empty list.
            For Each Node As CNode In m_ArrayList
                lr = Node.Render(ri)
                If lr = ERowListRenderResult.RanOffTheBottom Then Exit For
            Next 'next 
            Return lr
        End Function
        Public Function GetIndentSlowly() As Integer
            ' Walks the parent chain on every call, adding one per level.
            Return m_Parent.GetIndentSlowly() + 1
        End Function
        Public ReadOnly Property p_iRelScale() As Integer
            Get
                ' Lists without bound notes have a relative scale of 0.
                If p_notesBound IsNot Nothing Then Return p_notesBound.p_iRelScale
                Return 0
            End Get
        End Property
        Public ReadOnly Property p_iNetRelScale() As Integer
            Get
                ' Sums relative scales recursively up the parent chain and clamps the total to
                ' k_iScaleMin..k_iScaleMax.
                Return Math.Max(Math.Min((m_Parent.p_iNetRelScale + Me.p_iRelScale), k_iScaleMax), k_iScaleMin)
            End Get
        End Property
        Public Function RptToDpt(ByVal rPt As PointF) As Point
            Return modScale.RptToDpt(rPt, Me.p_iNetRelScale)
        End Function
        Public Function DtoR(ByVal d As Integer) As Double
            Return modScale.DtoR(d, Me.p_iNetRelScale)
        End Function
        Public Function GetScsRect(ByVal ptDataOffset As Point) As Rectangle
            ' Returns a shifted copy; m_scdRect itself does not move, since Rectangle is a value
            ' type.
            Dim rectShifted As Rectangle = New Rectangle(m_scdRect.Location, m_scdRect.Size)
            rectShifted.Offset(ptDataOffset)
            Return rectShifted
        End Function
        Public ReadOnly Property p_dRect() As Rectangle
            Get
                Return m_scdRect
            End Get
        End Property
        Public ReadOnly Property p_cRect() As Rectangle
            Get
                Return p_treeParent.DrectToCrect(m_scdRect)
            End Get
        End Property
        Public ReadOnly Property p_dBottom() As Integer
            Get
                Return m_scdRect.Bottom
            End Get
        End Property
        Public ReadOnly Property p_dTop() As Integer
            Get
                Return m_scdRect.Y
            End Get
        End Property
        Public Property p_dLeft() As Integer
            Get
                Return m_scdRect.X
            End Get
            Set(ByVal value As Integer)
                m_scdRect.X = value
            End Set
        End Property
        Public Property p_dHeight() As Integer
            Get
                Return m_scdRect.Height
            End Get
            Set(ByVal value As Integer)
                m_scdRect.Height = value
            End Set
        End Property
        Public Property p_dWidth() As Integer
            Get
                Return m_scdRect.Width
            End Get
            Set(ByVal value As Integer)
                m_scdRect.Width = value
            End Set
        End Property
        Public ReadOnly Property p_treeParent() As CTree
            Get
                Return m_Parent.p_treeParent
            End Get
        End Property
        ''' <summary>
        ''' For an empty list, returns Nothing and leaves indexSubNode unchanged. Otherwise a point
        ''' above the list (-1) maps to the first node and one at or below the bottom (-2) to the
        ''' last, while indexSubNode keeps the negative code.
        ''' </summary>
        Public Function GetNodeFromDataPt(ByVal scdPt As Point, ByRef indexSubNode As Integer) As CNode
            If Count > 0 Then
                indexSubNode = GetNodeIndexFromDataPt(scdPt)
                Select Case indexSubNode
                    Case -1
                        Return Me.Item(0)
                    Case -2
                        Return Me.Item(m_ArrayList.Count - 1)
                End Select
                Return Me.Item(indexSubNode)
            End If
            Return Nothing ' No subnodes - error
        End Function
        Public Function GetNodeHeaderHitFromDataPt(ByVal scdPt As Point) As CHitResult
            Dim hr As CHitResult = Nothing
            Dim indexSubNode As Integer = 0
            Dim tnSub As CNode = GetNodeFromDataPt(scdPt, indexSubNode)
            If tnSub IsNot Nothing Then
                hr = tnSub.GetPartHitFromDataPt(scdPt)
            End If
            Return hr
        End Function
        ''' <summary>
        ''' Returns -1 for Y at or above the list top, -2 for Y at or below the bottom, and
        ''' otherwise the index found by binary search.
        ''' </summary>
        Public Function GetNodeIndexFromDataPt(ByVal ptScd As Point) As Integer
            Dim i_scdY As Integer = ptScd.Y
            Dim tree As CTree = p_treeParent
            If i_scdY <= p_dTop Then Return -1
            If i_scdY >= p_dBottom Then Return -2
            Dim iLeft As Integer = 0
            Dim iRight As Integer = Count - 1
            Dim i_At As Integer = -1
            ' Binary search
            While True
                ' The midpoint uses floating division and is rounded to even when stored as an
                ' Integer, so bounds 0 and 3 give 2, and bounds 0 and 1 give 0.
                i_At = ((iLeft + iRight) / 2)
                Dim tn_At As CNode = Me.Item(i_At)
                ' Example with four 20-pixel nodes starting at top 0 and Y = 25. Index 2 (top 40)
                ' misses and Y lies above its top, so the range narrows to 0..2. Index 1 (top 20,
                ' height 20) then holds 25 and is returned.
                If tn_At.IsScdYInside(i_scdY) Then
                    Return i_At
                ElseIf (iLeft = i_At) And (iRight = i_At) Then
                    Return -1
                ElseIf iLeft = iRight - 1 Then
                    ' When two neighbours remain and the tested one missed, the other one is
                    ' returned without being tested.
                    If i_At = iRight Then
                        Return iLeft
                    Else
                        Return iRight
                    End If
                ElseIf i_scdY <= tn_At.p_scdTop Then
                    ' The bounds move to i_At itself rather than past it; the two-neighbour case
                    ' above ends the narrowing.
                    iRight = i_At
                Else
                    iLeft = i_At
                End If
            End While 'End While 
        End Function
        Public Function IndexOf(ByVal node As CNode) As Integer
            Return m_ArrayList.IndexOf(node)
        End Function
        ''' <summary>
        ''' Acts only if the key is present. It tears the node down, drops it from both stores,
        ''' marks it invalid and informs the parent, then raises the cleared event once the list
        ''' becomes empty.
        ''' </summary>
        Public Sub Remove(ByVal node As CNode)
            If Me.m_Hashtable.ContainsKey(node.p_sKey) Then
                ' Remove from collection
                node.TearDown()
                m_Hashtable.Remove(node.p_sKey)
                m_ArrayList.Remove(node)
                node.p_bIsVallid = False
                m_Parent.Event_NodeRemoved(node)
                If Me.m_Hashtable.Count = 0 Then
                    m_Parent.Event_SubNodesCleared()
                End If
            End If
        End Sub
        Public Function ContainsKey(ByVal sKey As String) As Boolean
            ContainsKey = Me.m_Hashtable.ContainsKey(sKey)
        End Function
        ''' <summary>
        ''' Unlike Remove, this neither tears the node down nor raises the cleared event when the
        ''' list empties. It also informs the parent before marking the node invalid.
        ''' </summary>
        Public Sub RemoveByKey(ByVal sKey As String)
            If m_Hashtable.ContainsKey(sKey) = True Then
                Dim nodeOut As CNode = m_Hashtable.Item(sKey)
                ' Remove from collection
                m_Hashtable.Remove(sKey)
                m_ArrayList.Remove(nodeOut)
                m_Parent.Event_NodeRemoved(nodeOut)
                nodeOut.p_bIsVallid = False
            End If
        End Sub
        Public Sub New(ByVal Parent As INodelistContainer)
            m_Hashtable = New CHashtable_Nodes
            m_ArrayList = New Collections.Generic.List(Of CNode)
            m_Parent = Parent
        End Sub
        Default Public ReadOnly Property item(ByVal index As Integer) As CNode
            Get
                ' Out-of-range indexes return Nothing instead of throwing.
                If index < m_ArrayList.Count And index >= 0 Then
                    Return m_ArrayList.Item(index)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Default Public ReadOnly Property item(ByVal sNodeId As String) As CNode
            Get
                Return m_Hashtable.Item(sNodeId)
            End Get
        End Property
        ''' <summary>
        ''' Index -1 appends, and an index past the end returns False without changing anything.
        ''' Unlike Add, Insert leaves the inserted node's validity unset.
        ''' </summary>
        Public Function Insert(ByVal tn As CNode, ByVal index As Integer) As Boolean
            If index = -1 Then index = m_ArrayList.Count
            If index > m_ArrayList.Count Then Return False
            If m_ArrayList.Count = index Then
                m_ArrayList.Add(tn)
            Else
                m_ArrayList.Insert(index, tn)
            End If
            m_Hashtable.Add(tn)
            m_Parent.Event_NodeAdded(tn)
            Return True
        End Function
        Public Function Add(ByVal tn As CNode) As Integer
            m_ArrayList.Add(tn)
            m_Hashtable.Add(tn)
            ' The new node takes this list's validity.
            tn.p_bIsVallid = Me.p_bIsVallid
            m_Parent.Event_NodeAdded(tn)
            Return m_ArrayList.Count - 1
        End Function
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            ' Enumerates in list order, the same order used for stacking and hit testing.
            Return m_ArrayList.GetEnumerator
        End Function
        Public ReadOnly Property Count() As Integer
            Get
                Return m_ArrayList.Count
            End Get
        End Property
        ''' <summary>
        ''' Clearing an empty list does nothing and raises no event. Otherwise a fresh List replaces
        ''' the old one, every old node is marked invalid, and the parent is told once; the nodes
        ''' are not torn down here.
        ''' </summary>
        Friend Sub Clear()
            If Me.Count > 0 Then
                Dim listOld As Generic.List(Of CNode) = m_ArrayList
                m_Hashtable.Clear()
                m_ArrayList = New Generic.List(Of CNode)
                For Each node As CNode In listOld
                    node.p_bIsVallid = False
                Next 'next 
                m_Parent.Event_SubNodesCleared()
            End If
        End Sub
    End Class

End Namespace
