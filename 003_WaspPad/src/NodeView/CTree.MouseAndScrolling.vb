' Handles mouse input, drag and drop, selection, scrolling and sizing for the note tree control,
' along with the commands that act on the selection. A mouse press goes first to any overlay
' window; otherwise it is hit-tested in data coordinates, which are the screen point minus
' m_ptDataOffset. The press then becomes an expansion, a node-handle selection, a block capture,
' or a caret placement that starts a content sweep, and later moves grow that selection according
' to the m_SweepMode set at the press. m_Selection holds either two content end points or index
' bits under one parent rack of nodes, and Reformat keeps it across re-layout by saving node keys
' and character indexes and looking them up again afterwards. PostRootFormat and
' ReformatScrollBars turn the laid-out size into scroll ranges, and the scroll bars write their
' values back into m_ptDataOffset. Changes such as expansion, drops, resizing and deletion are
' built as records and added to m_RecordCenter.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Collections.ObjectModel
Imports WaspPad.central

Imports RegVerLib.Questionaire
Imports WaspPad.general
Imports WaspPad.NoteTree
Imports WaspPad.Window
Imports WaspPad.Cmds
Imports WaspPad.Navigate
Imports WaspPad.management

Imports SubStreams

Namespace NodeView


    Partial Friend Class CTree
        Inherits CMargined
        Implements Window.IWindowParent, INodelistContainer, Cmds.ICmdHandler

#Region "scroll stuff "
        'Keep track of how where the data is displacedin


        ' retransform


#End Region



        'added for WaspPad events
#Region " Events "

#End Region

        ''' <summary>
        ''' Collapses node in a fixed order. The before-notifications go out while the node is still
        ''' expanded. Then IsExpanded is cleared and the node is re-laid out with
        ''' EAllwaysPropogate.Yes. Only after that do the after-notifications fire and the control
        ''' repaint, so listeners of the after events see the collapsed layout.
        ''' </summary>
        Public Sub Event_NodeRequestsCollapse(ByVal node As CNode, ByVal ActionSource As EActionSource)


            OnBeforeCollapse(node, ActionSource)
            node.OnBeforeContract()
            node.IsExpanded = False

            ReformatOneNodeAndPropagateResizeWithInvalidation(node, EAllwaysPropogate.Yes)


            OnAfterCollapse(node)
            node.OnAfterContract()
            InvalidateIfEnabled()


        End Sub


        ''' <summary>
        ''' Converts a screen point to a data point by subtracting the scroll offset. m_ptDataOffset
        ''' holds the negated scroll bar values: with the vertical bar at 300 the offset Y is -300,
        ''' so a screen point at Y = 50 maps to data Y = 50 - (-300) = 350.
        ''' </summary>
        Friend Function SCSptToSCDpt(ByVal scsPt As Point) As Point

            SCSptToSCDpt = New Point(scsPt.X - m_ptDataOffset.X, scsPt.Y - m_ptDataOffset.Y)
        End Function

        'Node Double clicked
#Region "Node Double Clicked"
        ''' <summary>
        ''' EventArgs carries no location, so the position comes from m_scMouseLastAt, which the
        ''' mouse down, move and up handlers keep current. The block under the mouse gets the double
        ''' click first. The node is told, and Event_NodeDoubleClick raised, only when the block did
        ''' not handle it and the hit was on the expander part. m_nodeDownOn is cleared in every
        ''' case.
        ''' </summary>
        Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
            MyBase.OnDoubleClick(e)
            Dim bHandled As Boolean
            Dim hit As CHitResult
            Dim nodeHit As CNode = Nothing
            Dim scdMouseAt As Point
            Dim scsAt As Point = m_scMouseLastAt

            scdMouseAt = SubtractPt(scsAt, m_ptDataOffset)
            hit = GetNodeHeaderHitAtDataPt(scdMouseAt)
            If hit IsNot Nothing Then
                nodeHit = hit.m_node
            End If

            bHandled = False
            ' The block is offered the double click only when the hit carries a block and reports
            ' EActualBlockHit.Yes.
            If hit IsNot Nothing AndAlso (hit.m_blkHit IsNot Nothing And hit.m_ActualBlockHit = EActualBlockHit.Yes) Then
                Dim args As New CMouseArgs(Me, MouseButtons, hit.m_scsrBlock, scsAt, hit.m_node)
                bHandled = hit.m_blkHit.OnDblClick(args)
            End If

            If hit IsNot Nothing And Not bHandled AndAlso hit.m_NodeHitBit = ENodeHitBit.Expander Then
                nodeHit.Event_DoubleClick()
                OnNodeDoubleClick(nodeHit, scsAt)
            End If

            m_nodeDownOn = Nothing
        End Sub

        ''' <summary>
        ''' The event carries the screen-space point, not the data-space point used for the hit
        ''' test.
        ''' </summary>
        Protected Sub OnNodeDoubleClick(ByVal nodeTarget As CNode, ByVal pointAt As Point)
            RaiseEvent Event_NodeDoubleClick(Me, New CEventArgs_Node(nodeTarget, pointAt))
        End Sub
#End Region

        'Mouse Click on nothing
        Private Sub DoClickOnNothing()
            ' Focus returns whether the control actually received focus, and the selection is
            ' cleared only then. A click on empty space therefore leaves the selection unchanged
            ' when focus cannot be taken.
            If Me.Focus Then
                Me.ClearSelection()
            End If
        End Sub



        ' In place nodehandle select  
#Region "Nodehandle Select Mode"
        ''' <summary>
        ''' Grows a node selection to the node under the mouse during a handle sweep. It only acts
        ''' on node selections that have a parent rack, because the indexes are positions within
        ''' that rack. The selection area is invalidated both before and after the change, so the
        ''' painting covers both a shrinking range and a growing one.
        ''' </summary>
        Public Sub UpdateNodeHandleSelection(ByVal HitResult As CHitResult, ByVal scdMouseAt As Point)

            If HitResult IsNot Nothing And m_Selection IsNot Nothing Then


                Select Case m_Selection.m_selectionType
                    Case ESelectionType.Nodes


                        If m_Selection.m_rnSelectParent IsNot Nothing Then


                            Dim nIndex As Int32

                            m_Selection.Invallidate(Me)

                            nIndex = m_Selection.m_rnSelectParent.GetNodeIndexFromDataPt(scdMouseAt)

                            ' GetNodeIndexFromDataPt can return the special values -1 and -2;
                            ' these are clamped to the first and last index of the rack. For
                            ' example, with Count = 5 a result of -2 becomes 4. Any other result
                            ' is used as it is.
                            If nIndex = -1 Then

                                nIndex = 0

                            ElseIf nIndex = -2 Then


                                nIndex = m_Selection.m_rnSelectParent.Count - 1


                            End If


                            ' In Ctrl mode the range runs from the node pressed on and is passed
                            ' along with m_znsbOriginal, the bits saved at the press. In the other
                            ' modes it runs from m_ndNodeHandleSelectionStart, which the press set
                            ' to the prime start for Shift or to the clicked node for a plain
                            ' click.
                            If Me.m_SweepMode = ESweepMode.AltNodeHandles Then
                                If Me.m_nodeDownOn IsNot Nothing Then

                                    m_Selection.EnsureIncludesNodes(Me.m_nodeDownOn.p_index, nIndex, Me.m_znsbOriginal)

                                End If
                            ElseIf Me.m_ndNodeHandleSelectionStart IsNot Nothing Then

                                m_Selection.EnsureIncludesNodes(m_ndNodeHandleSelectionStart.p_index, nIndex)

                            End If

                            m_Selection.Invallidate(Me)

                        End If

                End Select

            End If

        End Sub
#End Region


        ''' <summary>
        ''' Only content selections are tested. One whose bottom compares equal to its top is
        ''' dropped entirely, which leaves just the caret; node selections are never touched here.
        ''' </summary>
        Public Sub ClearZeroLengthSelection()
            If m_Selection IsNot Nothing Then
                Select Case m_Selection.m_selectionType
                    Case ESelectionType.Content

                        If m_Selection.m_epBottom.Compare(m_Selection.m_epTop) = 0 Then

                            m_Selection = Nothing
                        End If


                End Select

            End If

        End Sub
        'Select Content in one node
#Region "Set Content Selection"

        ''' <summary>
        ''' Delegates to the root rack of nodes. SetContentSelection needs both end points to pass
        ''' this check before it builds a selection.
        ''' </summary>
        Public Function EnsureEndPoint(ByVal ep As CEndPoint) As Boolean

            EnsureEndPoint = Nodes.EnsureEndPoint(ep)
        End Function

        ''' <summary>
        ''' The current selection is always cleared first, so when either end point fails the check
        ''' the control ends with no selection. Because AndAlso is used, epBot is not checked when
        ''' epTop already fails. The Copy of each end point is stored, not the passed object, and
        ''' EnsureEndPointOrder is called on the new selection.
        ''' </summary>
        Public Sub SetContentSelection(ByVal epTop As CEndPoint, ByVal epBot As CEndPoint)

            ClearSelection()

            If EnsureEndPoint(epTop) AndAlso EnsureEndPoint(epBot) Then

                m_Selection = New CSelection
                m_Selection.m_selectionType = ESelectionType.Content

                m_Selection.m_epTop = epTop.Copy
                m_Selection.m_epBottom = epBot.Copy

                m_Selection.EnsureEndPointOrder()


            End If
        End Sub


        ' Make a docontent selection between two points
        Public Sub UpdateContentSelection(ByVal HitResult As CHitResult)


            ' Sets the content selection to run between the anchor fixed at the press
            ' (m_epSweepContentDownAt) and the end point under the mouse. When the mouse point
            ' compares greater than the anchor, the anchor becomes the top; otherwise, including
            ' when they are equal, the mouse point is the top. Nothing changes unless a content
            ' selection, an anchor and a pressed node all exist. The end points are stored as they
            ' are, without Copy.
            If Me.m_Selection IsNot Nothing And HitResult IsNot Nothing Then
                If HitResult.m_node IsNot Nothing Then


                    Select Case m_Selection.m_selectionType
                        Case ESelectionType.Content

                            Dim epmouse As CEndPoint


                            If m_epSweepContentDownAt IsNot Nothing And m_nodeDownOn IsNot Nothing Then

                                epmouse = HitResult.m_node.GetEndPoint(HitResult.m_beHit)

                                If epmouse.Compare(m_epSweepContentDownAt) > 0 Then

                                    m_Selection.m_epTop = m_epSweepContentDownAt
                                    m_Selection.m_epBottom = epmouse


                                Else


                                    m_Selection.m_epTop = epmouse
                                    m_Selection.m_epBottom = m_epSweepContentDownAt


                                End If


                            End If


                    End Select

                End If

            End If


        End Sub

#End Region

        'Select Nodes
#Region "Set Nodes Selection"

        ''' <summary>
        ''' Selects node alone, as the one-element range i..i in its parent rack, and then makes it
        ''' the prime start that later Shift presses extend from. ClearPrimes runs after the
        ''' selection is set and before m_ndPrimeStart is assigned. A null node changes nothing.
        ''' </summary>
        Public Sub SetPrimeSoloNodesSelection(ByVal node As CNode)
            Dim i As Int32


            If node IsNot Nothing Then
                i = node.p_index
                SetNodesSelection(node.p_nodesParent, New CNodeSelectiongBit(i, i))
                Me.ClearPrimes()
                m_ndPrimeStart = node
            End If
        End Sub

        ''' <summary>
        ''' Swaps the bounds so that i1 &lt;= i2; for example (7, 3) becomes a single bit covering
        ''' 3..7. The bit is then passed in a one-element list to the collection overload.
        ''' </summary>
        Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal i1 As Int32, ByVal i2 As Int32)
            Dim zNodeSelectiongBit As Collection(Of CNodeSelectiongBit)
            If i1 > i2 Then
                Dim i As Int32

                i = i1
                i1 = i2
                i2 = i

            End If

            zNodeSelectiongBit = New Collection(Of CNodeSelectiongBit)


            zNodeSelectiongBit.Add(New CNodeSelectiongBit(i1, i2))
            SetNodesSelection(nodesParent, zNodeSelectiongBit)


        End Sub
        ''' <summary>
        ''' The other overloads end up here. The old selection is always cleared, but a new one is
        ''' built only when both arguments are non-null. For each bit its Copy is stored, not the
        ''' caller's bit object. ReviewCmdEnablings runs only when a selection was actually built.
        ''' </summary>
        Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal zNsb As Collection(Of CNodeSelectiongBit))
            ClearSelection()

            Dim nsbb As CNodeSelectiongBit

            If nodesParent IsNot Nothing And zNsb IsNot Nothing Then


                m_Selection = New CSelection

                m_Selection.m_selectionType = ESelectionType.Nodes

                m_Selection.m_rnSelectParent = nodesParent

                m_Selection.m_zNodeSelectiongBits = New Collection(Of CNodeSelectiongBit)


                For Each nsbb In zNsb
                    m_Selection.m_zNodeSelectiongBits.Add(nsbb.Copy)

                Next nsbb

                ReviewCmdEnablings()


            End If


        End Sub
        ''' <summary>
        ''' Wraps the single bit in a list and hands it to the collection overload, which clears the
        ''' selection again as its first step.
        ''' </summary>
        Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal nsb As CNodeSelectiongBit)
            Dim zNsb As Collection(Of CNodeSelectiongBit)
            ClearSelection()


            zNsb = New Collection(Of CNodeSelectiongBit)


            zNsb.Add(nsb)


            SetNodesSelection(nodesParent, zNsb)

        End Sub


        ''' <summary>
        ''' Returns the selection's own bit collection, not a copy, so changes made through it alter
        ''' the selection. It is Nothing when there is no selection or when the selection is of
        ''' content.
        ''' </summary>
        Public ReadOnly Property p_zNodeSelectionBits() As Collection(Of CNodeSelectiongBit)
            Get
                Dim nsb As Collection(Of CNodeSelectiongBit)

                nsb = Nothing
                If m_Selection IsNot Nothing Then
                    If m_Selection.m_selectionType = ESelectionType.Nodes Then

                        nsb = m_Selection.m_zNodeSelectiongBits

                    End If

                End If


                p_zNodeSelectionBits = nsb

            End Get

        End Property
#End Region


        'Select Window
#Region "Get Mouse Window"

        ''' <summary>
        ''' Picks the overlay window that should receive this mouse event; without a sponsor window
        ''' there is none. A captured window keeps receiving events only while the control still
        ''' holds mouse capture. Once capture is lost, the captured reference is dropped and the
        ''' sponsor is asked through GetWindow as usual.
        ''' </summary>
        Public Function GetMouseWindow(ByVal e As MouseEventArgs) As CWindow
            Dim w As CWindow
            w = Nothing


            If m_wSponsor IsNot Nothing Then

                If m_wCaptured IsNot Nothing Then
                    If Me.Capture Then
                        w = m_wCaptured
                    Else
                        m_wCaptured = Nothing
                    End If
                End If

                If w Is Nothing Then
                    w = m_wSponsor.GetWindow(e)
                End If


            End If


            GetMouseWindow = w
        End Function
#End Region

        'Node Expanding
#Region "Expand Nodes"

        ''' <summary>
        ''' Opens or closes node through a record. selrec is the selection before the change and
        ''' selrecEx the selection to set after it; by default they are the same object. When
        ''' closing and the selection lies in node or below it, selrecEx becomes no selection. When
        ''' only a caret exists in a different node, selrecEx becomes character 0 of node.
        ''' </summary>
        Public Sub Cmd_Expand(ByVal node As CNode, ByVal ExpansionType As EExpansionType)
            Dim rec As CRecord_Expansion
            Dim selrec As ISelectionRecord

            If node IsNot Nothing Then
                selrec = MakeSelRecFromCurrentSelection()


                Dim selrecEx As ISelectionRecord


                selrecEx = selrec

                Dim bExpInSel As Boolean

                bExpInSel = False

                If ExpansionType = EExpansionType.Close Then


                    Select Case GetSelectionType()
                        Case ESelType.Content

                            Dim nd As CNode

                            nd = m_Selection.m_epTop.GetNodeAt(Me)
                            If nd IsNot Nothing Then
                                ' A content selection counts as inside when the node of either end
                                ' point is node itself or a descendant of it. The bottom end point
                                ' is checked only when the top one is not inside.
                                bExpInSel = (nd.IsDescendantOf(node) Or nd Is node)
                            End If

                            If bExpInSel Then

                            Else
                                nd = m_Selection.m_epBottom.GetNodeAt(Me)
                                If nd IsNot Nothing Then
                                    bExpInSel = (nd.IsDescendantOf(node) Or nd Is node)
                                End If

                            End If

                        ' When a caret sits in another node, the after-selection moves to
                        ' character 0 of node. A caret already in node keeps selrec unchanged.
                        Case ESelType.Insertion

                            If m_natCaret IsNot Nothing Then

                                If m_natCaret.m_nodeAt IsNot node Then
                                    If m_natCaret.m_nodeAt IsNot node Then
                                        selrecEx = New CSelectionRecord_ExactAt(node.p_sKey, 0)
                                    End If


                                End If

                            End If
                        Case ESelType.Nodes

                            If m_Selection.m_rnSelectParent IsNot Nothing Then

                                Dim nd As CNode

                                ' A node selection is tested through the parent node of its rack.
                                ' When the rack has no parent node, bExpInSel stays False.
                                nd = m_Selection.m_rnSelectParent.p_nodeParent

                                If nd IsNot Nothing Then

                                    bExpInSel = (nd.IsDescendantOf(node) Or nd Is node)


                                End If


                            End If


                    End Select

                Else

                    ' On open, only the caret case changes the after-selection; content and node
                    ' selections are kept as they were.
                    Select Case GetSelectionType()
                        Case ESelType.Insertion

                            If m_natCaret IsNot Nothing Then

                                If m_natCaret.m_nodeAt IsNot node Then

                                    selrecEx = New CSelectionRecord_ExactAt(node.p_sKey, 0)

                                End If


                            End If

                    End Select


                End If

                If bExpInSel Then


                    ' This only happens for content or node selections, so it never overrides the
                    ' caret case set above.
                    selrecEx = New CSelectionRecord_None

                End If

                ' The change is applied here through Redo with UpdateAndSelect, and only after
                ' that is the record added to m_RecordCenter.
                rec = New CRecord_Expansion(Me, node.p_sKey, ExpansionType, selrec, selrecEx)

                rec.Redo(ERecActions.UpdateAndSelect)


                m_RecordCenter.AddAction(rec)


            End If


        End Sub
#End Region

        'Mouse follow
#Region " Mouse Follow "
        ''' <summary>
        ''' Drives auto scroll and the active sweep. When the mouse is outside the view rectangle,
        ''' auto scroll starts; when it is back inside, auto scroll stops. The hit test works in
        ''' data coordinates. The sweep mode set at the press decides what the hit is used for:
        ''' growing a node-handle range, moving the content end point, feeding a captor, or, when no
        ''' sweep is active, choosing the cursor.
        ''' </summary>
        Public Sub DoOnMouseMove(ByVal scsAt As Point, ByVal b As MouseButtons)
            Dim scdMouseAt As Point
            Dim hit As CHitResult
            Dim ndMouseOver As CNode
            Dim curs As Cursor

            If p_ViewRect.Contains(scsAt) Then

                EndAutoScroll()

            Else

                EnsureAutoScroll()

            End If

            scdMouseAt = SubtractPt(scsAt, m_ptDataOffset)
            ndMouseOver = Nothing
            hit = GetNodeHeaderHitAtDataPt(scdMouseAt)
            If hit IsNot Nothing Then
                ndMouseOver = hit.m_node
            End If


            Select Case m_SweepMode
                'Sweep Mode Nodehandle select 
                Case ESweepMode.SelectingNodeHandles, ESweepMode.AltNodeHandles

                    UpdateNodeHandleSelection(hit, scdMouseAt)
                    ' Besides the bits, the prime end follows the mouse, but only over siblings of
                    ' the prime start that share its parent rack. Hovering over a node in another
                    ' rack leaves the prime end unchanged.
                    If m_ndPrimeStart IsNot Nothing And ndMouseOver IsNot Nothing Then
                        If m_ndPrimeStart.p_nodesParent Is ndMouseOver.p_nodesParent Then
                            m_ndPrimeEnd = ndMouseOver
                        End If
                    End If

                    'Sweep content select 
                Case ESweepMode.SelectingContent

                    If hit IsNot Nothing Then

                        UpdateContentSelection(hit)

                        Me.Invalidate()

                    End If


                Case ESweepMode.Captor

                    ' A captor gets every move that hits a node header, with Nothing passed in
                    ' place of the MouseEventArgs. Moves that hit nothing are not passed on.
                    If hit IsNot Nothing And m_MouseCaptor IsNot Nothing Then
                        m_MouseCaptor.OnMouseMove(Nothing, New CMouseArgs(Me, MouseButtons, hit.m_scsrBlock, scsAt, hit.m_node))
                    End If


                Case Else
                    ' With no sweep active, the cursor is taken from the hit block when the hit is
                    ' really on a block, and is the default cursor elsewhere on a node. Moves that
                    ' hit nothing leave the cursor as it was.
                    If hit IsNot Nothing Then
                        curs = Cursors.Default

                        If hit.m_node IsNot Nothing Then
                            If hit.m_ActualBlockHit = EActualBlockHit.Yes Then
                                curs = hit.m_blkHit(hit.m_scsrBlock, scsAt)

                            End If


                        End If

                        Cursor = curs

                    End If
            End Select

        End Sub
#End Region


        'Drag and drop
#Region "Drag an Drop and Cut and paste?"
        ''' <summary>
        ''' Records which supported format OnDragEnter found in the dragged data. OnDragOver and
        ''' OnDragDrop do nothing while it is None.
        ''' </summary>
        Enum EDragType
            None = 0
            NoteListImg = 1
            URL = 2
            Text = 3

        End Enum

        ''' <summary>
        ''' The formats are checked in a fixed priority: NoteListImg first, then
        ''' UniformResourceLocator, then Text. Data that offers several formats is treated as the
        ''' first one found. The effect is limited to move or copy within what the source allows;
        ''' for example, a source allowing Copy and Link gets Copy.
        ''' </summary>
        Protected Overrides Sub OnDragEnter(ByVal drgevent As System.Windows.Forms.DragEventArgs)

            'Test if format accepted works just like the data in this application being dragged
            Dim formats() As String = drgevent.Data.GetFormats(False)
            If drgevent.Data.GetDataPresent("NoteListImg") Then

                m_DragType = EDragType.NoteListImg
                drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Move Or DragDropEffects.Copy)


            ElseIf drgevent.Data.GetDataPresent("UniformResourceLocator") Then

                m_DragType = EDragType.URL
                drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Move Or DragDropEffects.Copy)
            ElseIf drgevent.Data.GetDataPresent("Text") Then

                m_DragType = EDragType.Text
                drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Move Or DragDropEffects.Copy)


            Else
                m_DragType = EDragType.None

                drgevent.Effect = DragDropEffects.None

            End If


            MyBase.OnDragEnter(drgevent)

        End Sub

        ''' <summary>
        ''' Maps the modifier keys held right now to the effects that may be asked for. Ctrl alone
        ''' allows only copy, no modifier allows move or copy, and any other combination, including
        ''' Alt, Shift, or Ctrl together with another key, allows nothing. Callers AND the result
        ''' with a single effect; with Ctrl held, Move And Copy gives None, and they then fall back
        ''' to Copy.
        ''' </summary>
        Function RequestedDropEffect() As DragDropEffects
            Dim keysDown As Keys = Keys.None

            If My.Computer.Keyboard.AltKeyDown Then
                keysDown = keysDown Or Keys.Alt
            End If
            If My.Computer.Keyboard.ShiftKeyDown Then
                keysDown = keysDown Or Keys.Shift
            End If
            If My.Computer.Keyboard.CtrlKeyDown Then
                keysDown = keysDown Or Keys.Control
            End If

            Select Case keysDown
                Case Keys.Control
                    Return DragDropEffects.Copy

                Case Keys.None
                    Return DragDropEffects.Copy Or DragDropEffects.Move

                Case Else
                    Return DragDropEffects.None

            End Select


        End Function

        'Shows drag found at moues   sort of 
        Protected Overrides Sub OnDragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)
            ' Each pass erases the old drop indicator, computes a new one under the mouse, and
            ' paints it at once with Update. Move is tried first. If the source does not allow
            ' move, or the keys refuse it, Copy is tried next. A target that is a dragged note, or
            ' lies below one, is refused with None and shows no indicator.
            If m_DragType <> EDragType.None Then
                Dim scdMouseAt As Point
                Dim result As CHitResult



                ' The drag coordinates are screen coordinates, so the point is first made
                ' client-relative and then shifted into data space.
                scdMouseAt = PointToClient(New Point(drgevent.X, drgevent.Y))
                scdMouseAt = SubtractPt(scdMouseAt, m_ptDataOffset)

                result = GetNodeHeaderHitAtDataPt(scdMouseAt)
                Invalidate(m_scsDragIndicator)
                m_scsDragIndicator = Rectangle.Empty

                drgevent.Effect = DragDropEffects.None


                If result IsNot Nothing Then
                    If result.m_node IsNot Nothing AndAlso Not IsInDraggedNotes(result.m_node) Then

                        drgevent.Effect = DragDropEffects.None

                        If (drgevent.AllowedEffect And DragDropEffects.Move) <> 0 Then
                            drgevent.Effect = DragDropEffects.Move And RequestedDropEffect()

                        End If

                        If drgevent.Effect = DragDropEffects.None And (drgevent.AllowedEffect And DragDropEffects.Copy) <> 0 Then
                            drgevent.Effect = DragDropEffects.Copy And RequestedDropEffect()

                        End If

                        ' The indicator is the caret rectangle at the position that was hit. It is
                        ' invalidated together with the already cleared old area, so both get
                        ' repainted.
                        m_scsDragIndicator = result.m_node.GetCaretRect(result.m_beHit)

                    End If

                End If

                Invalidate(m_scsDragIndicator)
                Me.Update()

            End If

            MyBase.OnDragOver(drgevent)

        End Sub

        'drag and drop goes here
        Protected Overrides Sub OnDragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
            ' Repeats the hit test from OnDragOver and clears the indicator, then inserts
            ' according to the type found at drag enter. A drop on nothing, or on a dragged note
            ' or below one, leaves Effect at None and changes nothing.
            If m_DragType <> EDragType.None Then


                Dim result As CHitResult
                Dim scdMouseAt As Point

                scdMouseAt = PointToClient(New Point(drgevent.X, drgevent.Y))
                scdMouseAt = SubtractPt(scdMouseAt, m_ptDataOffset)

                result = GetNodeHeaderHitAtDataPt(scdMouseAt)
                Invalidate(m_scsDragIndicator)
                m_scsDragIndicator = Rectangle.Empty


                drgevent.Effect = DragDropEffects.None
                If result IsNot Nothing Then
                    If result.m_node IsNot Nothing AndAlso Not IsInDraggedNotes(result.m_node) Then

                        Select Case m_DragType
                            Case EDragType.Text
                                Dim sTxt As String
                                Dim obj As Object
                                sTxt = ""
                                obj = drgevent.Data.GetData("Text", True)
                                If obj IsNot Nothing Then
                                    Try
                                        sTxt = obj.ToString
                                    Catch ex As Exception
                                        sTxt = ""
                                    End Try
                                End If
                                ' The text becomes a note list image pasted at the character
                                ' position hit. An empty string adds no record, but the effect is
                                ' still reported from the keys.
                                If sTxt <> "" Then

                                    Dim imgNotelist As CNoteListImg
                                    Dim recPaste As IRecord

                                    imgNotelist = MakeNoteListImgFromText(sTxt)

                                    recPaste = PasteNodeListImgAt(imgNotelist, result.m_node.m_noteBoundTo, result.m_ceHit)

                                    m_RecordCenter.AddAction(recPaste)

                                End If


                                drgevent.Effect = RequestedDropEffect()

                            Case EDragType.URL
                                Dim sUrl As String
                                Dim obj As Object
                                sUrl = ""

                                obj = drgevent.Data.GetData("UniformResourceLocator", True)
                                If obj IsNot Nothing Then
                                    Try
                                        Dim stream As MemoryStream
                                        Dim encoding As System.Text.Encoding
                                        Dim bytes() As Byte

                                        ' The URL data is read as a MemoryStream of bytes, decoded
                                        ' as ASCII and cut at the first zero character. Any
                                        ' failure, including a missing zero that makes Substring
                                        ' throw, leaves sUrl empty, and then nothing is inserted.
                                        ' The URL is passed as both arguments of CContent_URL.
                                        stream = CType(obj, System.IO.MemoryStream)
                                        bytes = stream.ToArray()
                                        encoding = System.Text.Encoding.ASCII
                                        sUrl = encoding.GetString(bytes)
                                        sUrl = sUrl.Substring(0, sUrl.IndexOf(Chr(0)))
                                    Catch ex As Exception
                                        sUrl = ""
                                    End Try

                                    If sUrl <> "" Then

                                        InsertContentWithRecord(New CContent_URL(sUrl, sUrl), result.m_node.m_noteBoundTo, result.m_ceHit)

                                    End If
                                End If

                            Case EDragType.NoteListImg
                                ' Notes dragged in the tree are pasted where they are dropped; a
                                ' move first deletes them where they were, and the deletion and
                                ' the paste are one record.
                                Dim serbuf As CSerializableBuffer = CType(drgevent.Data.GetData("NoteListImg"), CSerializableBuffer)
                                Dim nli As New CNoteListImg
                                ' The buffer is read back into a note list image through a reader
                                ' over m_TempStore. The effect then follows the same
                                ' move-then-copy order as in OnDragOver.
                                nli.ReadFromBr_io(New CReader(New BinaryReader(New MemoryStream(serbuf.m_buffer)), Nothing, m_TempStore))
                                drgevent.Effect = DragDropEffects.Move And RequestedDropEffect()
                                If drgevent.Effect = DragDropEffects.None Then drgevent.Effect = DragDropEffects.Copy And RequestedDropEffect()
                                If drgevent.Effect = DragDropEffects.Move Then
                                    ' Redo runs the deletion prepared when the drag began before
                                    ' PasteNodeListImgAt is called for the drop position.
                                    m_recDragDeletion.Redo(ERecActions.None)
                                    m_recDragDeletion.SetSecondaryRecord(PasteNodeListImgAt(nli, result.m_node.m_noteBoundTo, result.m_ceHit))
                                    m_RecordCenter.AddAction(m_recDragDeletion)
                                Else
                                    m_RecordCenter.AddAction(PasteNodeListImgAt(nli, result.m_node.m_noteBoundTo, result.m_ceHit))
                                End If
                        End Select

                    End If

                End If
                ' Paints the erased indicator area at once.
                Me.Update()
            End If
            MyBase.OnDragDrop(drgevent)

        End Sub

        'Clear drag found
        Protected Overrides Sub OnDragLeave(ByVal e As System.EventArgs)

            ' Only the indicator is erased; m_DragType keeps its value until the next drag enter
            ' sets it again.
            Invalidate(m_scsDragIndicator)
            m_scsDragIndicator = Rectangle.Empty


            MyBase.OnDragLeave(e)

        End Sub


#End Region

        'Node Single cliked
#Region "Node Clicked"
        ''' <summary>
        ''' An empty overridable hook; the tree itself does nothing on a single node click.
        ''' </summary>
        Protected Overridable Sub OnNodeClicked(ByVal node As CNode)
        End Sub


#End Region

        ' Scrollbars
#Region " Scrollbars "
        ' retained for scrollbar derived sizes.

        Public Property p_rDataHeightOverhead() As Double
            Get
                Return m_rDataHeightOverhead
            End Get
            Set(ByVal value As Double)
                m_rDataHeightOverhead = value
            End Set
        End Property

        Public ReadOnly Property p_dDataHeightOverhead(ByVal iScale As Int32) As Int32
            Get
                ' Converts the stored overhead from its Double form to an integer at the given
                ' scale through RtoD.
                Return RtoD(m_rDataHeightOverhead, iScale)
            End Get
        End Property

        Friend Sub Reformat()

            ' Creates a temporary Graphics for the layout and disposes it when the layout returns.
            Using g As Graphics = CreateGraphics()
                Reformat(g)
            End Using
        End Sub
        ''' <summary>
        ''' Re-lays out the whole tree while keeping the caret and any content selection. Both are
        ''' saved as node keys plus character indexes, and after EnsureInterfacePrecalcs they are
        ''' rebuilt from those keys and indexes. m_bReformatting makes a nested call return without
        ''' doing anything. While m_suspender is suspended nothing is laid out, and p_bMissed
        ''' records that a layout was skipped; a completed layout resets it to False.
        ''' </summary>
        Friend Sub Reformat(ByVal g As Graphics)
            If Not m_bReformatting Then

                m_bReformatting = True

                If Not m_suspender.p_bSuspended Then


                    Dim scdTop As Int32
                    Dim ceTopIndex As Int32
                    Dim ceBottomIndex As Int32
                    Dim ceCaret As Int32
                    Dim iCharIndent As Int32


                    ' The bound file is opened for shared reading for the layout and closed once
                    ' PostRootFormat has run.
                    Dim ms As New CMultiStream_Delaid(p_sBoundFile, IO.FileMode.Open, EFileShare.Read_Shared)
                    Dim rcharinfo As New CRecacheInfo(g, Nodes.p_iNetRelScale, 0, m_scPageWidth, m_RenderDest, ms, m_TempStore)
                    Dim iIndent As Int32

                    'Retain Caret
                    Dim sTopKey As String = ""
                    Dim sBottomKey As String = ""
                    Dim sCaretKey As String = ""

                    ceTopIndex = 0
                    ceBottomIndex = 0
                    If GetSelectionType() = ESelType.Content Then


                        sTopKey = m_Selection.m_epTop.GetCeAndKey(Me, ceTopIndex)
                        sBottomKey = m_Selection.m_epBottom.GetCeAndKey(Me, ceBottomIndex)


                    End If


                    ceCaret = 0
                    sCaretKey = ""
                    If m_natCaret IsNot Nothing Then

                        InvalidateCaret()
                        sCaretKey = m_natCaret.m_nodeAt.p_sKey
                        ceCaret = m_natCaret.m_ceAt
                        InvalidateCaret()

                    End If

                    iIndent = 0
                    iCharIndent = GetIndentAmountFromIndent(iIndent)

                    scdTop = 0
                    ' A solo-bound tree starts its layout 10 units below the top; any other tree
                    ' starts at 0.
                    If p_bIsSoloBound Then
                        scdTop = 10
                    End If
                    Nodes.EnsureInterfacePrecalcs(rcharinfo, scdTop, iIndent, iCharIndent)
                    If m_natCaret IsNot Nothing And sCaretKey IsNot Nothing Then

                        ' After the layout, the caret is placed again from the saved key and
                        ' character index.
                        SetCharacterEntryLocationFromKeyAndCe(sCaretKey, ceCaret)

                    End If

                    'ReFetch End Points
                    If GetSelectionType() = ESelType.Content And sTopKey <> "" And sBottomKey <> "" Then

                        Dim ndTop As CNode
                        Dim ndBot As CNode

                        ndTop = FindNodeFromKey(sTopKey)
                        ndBot = FindNodeFromKey(sBottomKey)

                        ' When either saved node can no longer be found, the whole selection is
                        ' cleared rather than half restored.
                        If ndTop IsNot Nothing And ndBot IsNot Nothing Then

                            m_Selection.m_epTop = ndTop.GetEndPoint(ndTop.CeToBe(ceTopIndex))

                            m_Selection.m_epBottom = ndBot.GetEndPoint(ndBot.CeToBe(ceBottomIndex))

                        Else
                            ClearSelection()
                        End If
                    End If

                    ' Copies the new layout size into m_sizeData, updates the scroll bars when
                    ' needed, and calls EnsureCaret.
                    PostRootFormat()

                    m_suspender.p_bMissed = False
                    ms.Close()


                Else

                    m_suspender.p_bMissed = True

                End If
                m_bReformatting = False

            End If

        End Sub


        Public Sub RedoCaretBe()

            ' Asks the caret to recompute its position; without a caret nothing happens.
            If m_natCaret IsNot Nothing Then

                m_natCaret.RedoBe()

            End If

        End Sub

        ''' <summary>
        ''' Stores the root rack's laid-out size in m_sizeData with 100 extra units of height; for
        ''' example, a laid-out height of 700 is stored as 800. ReformatScrollBars is called when
        ''' the stored height differs from the laid-out height, and EnsureCaret always runs last.
        ''' </summary>
        Public Sub PostRootFormat()
            Dim bNeedsResizeScroll As Boolean

            bNeedsResizeScroll = (m_sizeData.Height <> Nodes.p_dHeight)
            m_sizeData.Height = Nodes.p_dHeight + 100

            m_sizeData.Width = Nodes.p_dWidth
            If bNeedsResizeScroll Then
                ReformatScrollBars()

            End If
            EnsureCaret()


        End Sub

        Public Property p_bVScrollVisible() As Boolean


            Get
                Return m_bVscrollVisible
            End Get

            Set(ByVal value As Boolean)

                ' Keeps the flag and the bar's Visible property in step. ReformatScrollBars reads
                ' m_bVscrollVisible when it places the sponsor window.
                m_bVscrollVisible = value

                c_vscroll.Visible = value

            End Set


        End Property
        ''' <summary>
        ''' Places both bars along the right and bottom edges and decides from the data size,
        ''' compared with p_VGap and p_HGap, whether the vertical bar is needed. It pulls the data
        ''' offset back so the data does not scroll past its end, and sets the bar ranges. Finally
        ''' it moves the sponsor window to the bottom right corner and sets p_rectVisible.
        ''' </summary>
        Private Sub ReformatScrollBars()
            Dim bVscrollWasVisible As Boolean
            Dim bHscrollWasVisible As Boolean
            Dim rect As Rectangle
            Dim iDataHeight As Int32
            Dim iDataWidth As Int32
            Dim iUsableHeight As Int32
            Dim iUsableWidth As Int32


            rect = New Rectangle(0, 0, Me.Width, Me.Height)


            iDataHeight = m_sizeData.Height

            iDataWidth = m_sizeData.Width
            iUsableHeight = p_VGap
            iUsableWidth = Me.p_HGap


            c_vscroll.Top = 0
            c_vscroll.Height = Me.Height
            c_vscroll.Left = Me.Width - c_vscroll.Width

            c_hscroll.Top = Me.Height - c_hscroll.Height
            c_hscroll.Width = Me.Width
            c_hscroll.Left = 0


            ' The visibility from before this pass decides, further below, whether a bar resets to
            ' its start or only has its value clamped.
            bVscrollWasVisible = c_vscroll.Visible
            bHscrollWasVisible = c_hscroll.Visible

            ' When the data is taller than the view, the vertical bar takes its width out of the
            ' usable width.
            If iDataHeight > iUsableHeight Then

                iUsableWidth -= c_vscroll.Width

                p_bVScrollVisible = True


            Else


                p_bVScrollVisible = False


            End If

            ' Data wider than the view takes the horizontal bar's height from the usable height.
            ' That can make the vertical bar necessary after all, so the vertical test is repeated
            ' with the smaller height.
            If iDataWidth > iUsableWidth Then


                iUsableHeight -= c_hscroll.Height

                If iDataHeight > iUsableHeight Then
                    iUsableWidth -= c_vscroll.Width

                    p_bVScrollVisible = True


                Else

                    p_bVScrollVisible = False


                End If


            Else


                c_hscroll.Visible = False


            End If


            c_hscroll.Visible = False
            If iUsableHeight > 0 And iUsableWidth > 0 Then


                If iDataHeight > iUsableHeight Then
                    ' If the bottom of the data has scrolled above the bottom edge, the offset is
                    ' pulled back so the last line sits on that edge. For example, iDataHeight = 800,
                    ' offset Y = -500 and bottom edge 400 give 300 < 400, so the offset becomes
                    ' 400 - 800 = -400.
                    If iDataHeight + m_ptDataOffset.Y < p_BottomEdge Then
                        m_ptDataOffset.Y = p_BottomEdge - iDataHeight
                    End If


                    c_vscroll.Minimum = 0
                    ' Maximum is the full data height and LargeChange the usable height, and the
                    ' code clamps Value to Maximum - LargeChange. For example, data 800 high with
                    ' 400 usable gives values from 0 to 400.
                    c_vscroll.LargeChange = iUsableHeight
                    c_vscroll.Maximum = iDataHeight
                    ' One arrow click scrolls by the height of one line in the current font.
                    c_vscroll.SmallChange = CInt(GetFont(m_iScale).m_scFontHeight)


                    ' A bar that was hidden before starts at the top with a zero offset. A bar
                    ' that was already shown keeps its value, clamped when the data got shorter.
                    ' Setting Value raises ValueChanged when the value changes, and that handler
                    ' rewrites m_ptDataOffset.Y.
                    If bVscrollWasVisible = False Then
                        c_vscroll.Value = c_vscroll.Minimum
                        m_ptDataOffset.Y = 0

                    ElseIf c_vscroll.Value > c_vscroll.Maximum - c_vscroll.LargeChange Then

                        c_vscroll.Value = c_vscroll.Maximum - c_vscroll.LargeChange


                    End If


                Else

                    ' Data that fits in the view is always shown from the top.
                    m_ptDataOffset.Y = 0


                End If

                If iDataWidth > iUsableWidth Then
                    ' The same pull-back as for the height: when the right end of the data lies
                    ' left of p_RightEdge, the offset is moved so the data ends on that edge.
                    If iDataWidth + m_ptDataOffset.X < p_RightEdge Then
                        m_ptDataOffset.X = p_RightEdge - iDataWidth

                    End If
                    c_hscroll.Minimum = 0
                    c_hscroll.LargeChange = iUsableWidth
                    c_hscroll.Maximum = iDataWidth
                    ' One arrow click moves a fifth of the data width, e.g. iDataWidth = 1000 gives steps
                    ' of 200.
                    c_hscroll.SmallChange = CInt(iDataWidth / 5)

                    If bHscrollWasVisible = False Then


                        c_hscroll.Value = 0
                        m_ptDataOffset.X = 0


                    ElseIf c_hscroll.Value > c_hscroll.Maximum - c_hscroll.LargeChange Then


                        c_hscroll.Value = c_hscroll.Maximum - c_hscroll.LargeChange


                    End If


                Else

                    m_ptDataOffset.X = 0


                End If


            End If

            ' p_rectVisible leaves out any visible bar. For example, a control 500 wide with a
            ' 17-wide vertical bar at Left 483 has a visible width of 483.
            If c_vscroll.Visible = True Then

                rect.Width = c_vscroll.Left
            End If

            If c_hscroll.Visible = True Then
                rect.Height = c_hscroll.Top

            End If


            If m_wSponsor IsNot Nothing Then
                Dim scx As Int32
                ' The sponsor window is kept 10 units from the right and bottom of the view, and
                ' further left by the bar width when the vertical bar shows. For example, a view
                ' 600 wide, a window 100 wide and a bar 17 wide give x = 600 - 110 - 17 = 473.
                scx = p_ViewRect.Width - (10 + m_wSponsor.Width)

                If m_bVscrollVisible Then
                    scx -= c_vscroll.Width

                End If

                m_wSponsor.p_scdLocation = New Point(scx, p_ViewRect.Height - (10 + m_wSponsor.Height))

                m_wSponsor.Reformat(New CWinFormatArgs)

            End If

            p_rectVisible = rect

        End Sub

        Private Sub c_hscroll_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_hscroll.ValueChanged

            ' The offset is the negated bar value, so scrolling right by 200 shifts the data 200
            ' to the left. Update paints at once, so the view follows the thumb while it is
            ' dragged.
            m_ptDataOffset.X = -c_hscroll.Value
            Invalidate()


            Update()

        End Sub

        Private Sub c_vscroll_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_vscroll.ValueChanged
            m_ptDataOffset.Y = -c_vscroll.Value
            ' Vertical scrolling also calls EnsureCaret, which the horizontal handler does not do.
            EnsureCaret()
            Invalidate()
            Update()


        End Sub

#End Region

        'Get and set Data height

#Region "Sizing"

        ''' <summary>
        ''' Replaces m_graphicsAdhoc. The old object is disposed first; then the printing Graphics
        ''' is reused when there is one, and otherwise a new Graphics is created for the control.
        ''' </summary>
        Public Sub LoadAdHocGraphics()
            If m_graphicsAdhoc IsNot Nothing Then
                m_graphicsAdhoc.Dispose()
                m_graphicsAdhoc = Nothing
            End If

            If m_graphicsPrint IsNot Nothing Then
                m_graphicsAdhoc = m_graphicsPrint
            Else
                m_graphicsAdhoc = CreateGraphics()
            End If
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)

            ' Nothing is done while the view has no width. The layout page width is the view width
            ' minus the vertical bar's width, whether or not the bar is shown; for example, a view
            ' 600 wide with a 17-wide bar gives 583. A reformat runs only when m_scPageWidth
            ' differs from Width. The scroll bars, the repaint and the ad hoc Graphics are renewed
            ' on every size change with a positive width.
            If p_ViewRect.Width > 0 Then
                If m_scPageWidth <> Width Then
                    m_scPageWidth = p_ViewRect.Width - c_vscroll.Width
                    m_scTotalPageWidth = p_ViewRect.Width
                    Reformat()
                End If

                ReformatScrollBars()
                Invalidate()
                LoadAdHocGraphics()
            End If
        End Sub

#End Region

        'Node list container
#Region "Node List Container"

        ''' <summary>
        ''' An empty method, so removing a node does not alter the selection.
        ''' </summary>
        Friend Sub EnsureNodeIsnotSelected(ByVal node As CNode)
        End Sub

        Public Sub Event_NodeAdded(ByVal Node As CNode) Implements INodelistContainer.Event_NodeAdded
            ' Adding a node makes this tree its parent; removing a node sets its tree parent back
            ' to Nothing.
            Node.p_treeParent = Me
        End Sub

        Public Sub Event_NodeRemoved(ByVal Node As CNode) Implements INodelistContainer.Event_NodeRemoved
            Node.p_treeParent = Nothing
            EnsureNodeIsnotSelected(Node)
        End Sub

        Public Overridable Sub Event_SubNodesCleared() Implements INodelistContainer.Event_SubNodesCleared
            ' Clearing the sub nodes also drops the reference to the node that was pressed on.
            m_nodeDownOn = Nothing
        End Sub

        Public ReadOnly Property p_treeParent() As CTree Implements INodelistContainer.p_treeParent
            Get
                ' The tree is the top of the container chain, so it returns itself. p_zNotes and
                ' p_notesBoundSublist both return the same bound rack of notes.
                Return Me
            End Get
        End Property

        Public ReadOnly Property p_zNotes() As CRackOfNotes Implements INodelistContainer.p_zNotes
            Get
                Return m_rackofnotesBoundTo
            End Get
        End Property

        Public ReadOnly Property p_Nodes() As CRackOfNodes Implements INodelistContainer.p_Nodes
            Get
                Return Nodes
            End Get
        End Property

        Public ReadOnly Property p_notesBoundSublist() As CRackOfNotes Implements INodelistContainer.p_notesBoundSublist
            Get
                Return m_rackofnotesBoundTo
            End Get
        End Property

        Public Function GetNoteFromKey(ByVal sKey As String) As CNote
            Return m_NoteSource.FindNoteFromKey(sKey)
        End Function

        ''' <summary>
        ''' Resize warnings stop here with no action, while vertical resizes that reach the tree end
        ''' in PostRootFormat.
        ''' </summary>
        Public Sub PropogateResizeWarningBackToRoot() Implements INodelistContainer.PropogateResizeWarningBackToRoot
        End Sub

        Public Sub PropogateVirticalResizeBackToRoot() Implements INodelistContainer.PropogateVirticalResizeBackToRoot
            PostRootFormat()
        End Sub

        Public Function GetIndentSlowly() As Int32 Implements INodelistContainer.GetIndentSlowly
            ' The tree reports -1 as its indent.
            Return -1
        End Function

#End Region

        'Cmd Handler functions
#Region "Cmd Handler"

        Public Sub DoCommand_Val(ByVal cmd As CCmd) Implements Cmds.ICmdHandler.DoCommand_Val
            ' Passes the manager's ID and the command ID on to the three-argument overload, with
            ' Nothing as the value.
            DoCommand_Val(cmd.m_CmdManager.m_sID, cmd.m_idCmd, Nothing)
        End Sub

        ''' <summary>
        ''' Puts two formats on the clipboard: the plain text that the call leaves in sText, and the
        ''' serialized buffer under the CSerializableBuffer type. When no buffer is produced, the
        ''' clipboard is not touched.
        ''' </summary>
        Public Sub CopySelectionToClipboard()
            Dim buffer As CSerializableBuffer
            Dim sText As String = ""

            buffer = CopySelectionToSerializableObject(sText)
            If buffer IsNot Nothing Then
                Dim dataObj As New DataObject

                dataObj.SetData(DataFormats.Text, sText)
                dataObj.SetData(GetType(CSerializableBuffer), buffer)
                Clipboard.SetDataObject(dataObj)
            End If
        End Sub

        Public Sub Cmd_Copy()
            If m_Selection IsNot Nothing Then
                CopySelectionToClipboard()
            End If
        End Sub

        Public Sub Cmd_Cut()
            If m_Selection IsNot Nothing Then
                ' The copy is made before the delete, so the clipboard holds the selection as it
                ' was before removal.
                CopySelectionToClipboard()
                DeleteSelectionWithRecord()
            End If
        End Sub

        Public Sub Cmd_DeleteSelectedNodes()
            ' A caret-only selection is ignored; content and node selections are deleted through a
            ' record.
            Select Case GetSelectionType()
                Case ESelType.Content, ESelType.Nodes
                    DeleteSelectionWithRecord()
            End Select
        End Sub

        Public Sub Cmd_DeleteSelectedNodeSublists()
            If GetSelectionType() = ESelType.Nodes Then
                DeleteSelectedNodeSublistsWithRecord()
            End If
        End Sub

        Public Sub Cmd_Resize(ByVal iDelta As Int32)
            ' Sets the Resize feature flag, then finds one note to act on: the caret's note, or
            ' the first note of the first sibling group in the selection. It records a zoom change
            ' of the relative scale of the rack holding that note by iDelta; for example, a scale
            ' of 2 with iDelta -1 gives 2 to 1. The change is keyed by the parent note, or by an
            ' empty key when there is none, applied with DoAction, and then added to
            ' m_RecordCenter.
            modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Resize

            Dim note As CNote = Nothing

            Select Case GetSelectionType()
                Case ESelType.Insertion
                    note = p_nodeCaretAt.m_noteBoundTo

                Case ESelType.Content, ESelType.Nodes
                    Dim zGroups As Collection(Of CNoteGroup) = m_Selection.GetSiblingNoteGroups(Me)
                    If zGroups IsNot Nothing AndAlso zGroups.Count > 0 Then
                        note = zGroups(0).m_znOn(0)
                    End If

            End Select

            If note IsNot Nothing Then
                Dim rec As CRecord_Complex
                Dim change As CContentChange_zoom
                Dim sParentKey As String = ""

                If note.p_noteParent IsNot Nothing Then
                    sParentKey = note.p_noteParent.p_sKey
                End If

                change = New CContentChange_zoom(sParentKey, note.p_notesParent.p_iRelScale, note.p_notesParent.p_iRelScale + iDelta)
                rec = New CRecord_Complex(Me, Me, sParentKey, change, Nothing, Nothing, Nothing, Nothing, Nothing)
                rec.DoAction(ERecActions.UpdateAndSelect)
                m_RecordCenter.AddAction(rec)
            End If
        End Sub

#End Region


#Region "Fff needed for RT Receiver"

#Region "Initial format stuff"
        'Format Private members

#End Region

#End Region


#Region "Ten Digits Selection Related Stuff"

#End Region

        '****************************************************
#Region "Remove once moved"
#Region "new initial format routines"

        'prime add on select consitues body 

#End Region
#End Region

        'Supported  Features flags


#Region "Feature Flags"

#End Region

        'Window Captured because could on outside of tree


#Region "Window Capture"

#End Region

        'General evil one on one mouse tracking stuff 
#Region "On On Mouse Tracking"

        'Hold Last mouse location  Datalist Coordinate System

        'Mouse Captor sort of hack

        ''' <summary>
        ''' The left button on an expander opens or closes the branch; on a node handle it selects
        ''' the node (Shift extends from the prime start, Ctrl adds or removes nodes); on content it
        ''' goes first to the block (a captor takes the moves and the up), then to the content (a
        ''' check box, link or clip acts), and otherwise places the caret and starts a text sweep.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Both last-position fields are updated. OnDoubleClick reads m_scMouseLastAt because
            ' its EventArgs carries no location.
            m_scMouseLastAt = e.Location
            m_scsLastMouseAt = e.Location
            Dim w As CWindow = GetMouseWindow(e)
            ' An overlay window under the mouse takes the whole press, and then no hit test or
            ' selection change happens.
            If w IsNot Nothing Then
                w.OnMouseDown(e)
                Exit Sub
            End If
            Dim scdMouseAt As Point = SubtractPt(e.Location, m_ptDataOffset)
            Dim hit As CHitResult = GetNodeHeaderHitAtDataPt(scdMouseAt)
            ' The hit is kept so that OnMouseUp can give a captor the block rectangle from the
            ' press.
            m_hitresultSweepStart = hit
            m_nodeDownOn = Nothing
            ' A button other than the left one only takes focus and leaves the selection
            ' unchanged.
            If e.Button <> MouseButtons.Left Then
                Focus()
            ElseIf hit Is Nothing Then
                DoClickOnNothing()
            Else
                Focus()
                m_nodeDownOn = hit.m_node
                Select Case hit.m_NodeHitBit
                    Case ENodeHitBit.Expander
                        If hit.m_node.p_bIsExpanded Then
                            Cmd_Expand(hit.m_node, EExpansionType.Close)
                        Else
                            Cmd_Expand(hit.m_node, EExpansionType.Open)
                        End If
                    Case ENodeHitBit.Handle
                        If ModifierKeys = Keys.None AndAlso GetSelectionType() = ESelType.Nodes AndAlso m_Selection.IsNodeSelected(hit.m_node) Then
                            ' A press on a selected note drags the selection once the mouse moves.
                            m_bDragNotes = True
                        ElseIf (ModifierKeys And Keys.Control) = Keys.Control AndAlso GetSelectionType() = ESelType.Nodes _
                                AndAlso m_Selection.m_rnSelectParent Is hit.m_node.p_nodesParent Then
                            ' The saved bits are the selection's live collection, assigned by
                            ' reference, and the sweep passes them back to EnsureIncludesNodes.
                            m_znsbOriginal = m_Selection.m_zNodeSelectiongBits
                            m_SweepMode = ESweepMode.AltNodeHandles
                            UpdateNodeHandleSelection(hit, scdMouseAt)
                        ElseIf (ModifierKeys And Keys.Shift) = Keys.Shift AndAlso m_ndPrimeStart IsNot Nothing _
                                AndAlso m_ndPrimeStart.p_nodesParent Is hit.m_node.p_nodesParent Then
                            ' The prime start stays the anchor, so the following moves measure the
                            ' range from it and not from the clicked node.
                            m_ndNodeHandleSelectionStart = m_ndPrimeStart
                            TryToSetNodesSelectionBetweenSoloAndPrimeWithInvallidation(hit.m_node)
                            m_SweepMode = ESweepMode.SelectingNodeHandles
                        Else
                            ' A plain press starts a new one-node selection, and that node becomes
                            ' the anchor for the sweep.
                            ClearSelectionAndCaret()
                            SetPrimeSoloNodesSelection(hit.m_node)
                            m_ndNodeHandleSelectionStart = hit.m_node
                            InvalidateSelection()
                            m_SweepMode = ESweepMode.SelectingNodeHandles
                        End If
                    Case Else
                        Dim bTaken As Boolean = False
                        ' bTaken stays False when the hit is not really on a block, so such
                        ' presses always place the caret.
                        If hit.m_ActualBlockHit = EActualBlockHit.Yes And hit.m_blkHit IsNot Nothing Then
                            Dim args As New CMouseArgs(Me, e.Button, hit.m_scsrBlock, e.Location, hit.m_node)
                            m_MouseCaptor = hit.m_blkHit.OnMouseDown(e, args)
                            If m_MouseCaptor IsNot Nothing Then
                                m_SweepMode = ESweepMode.Captor
                                bTaken = True
                            Else
                                bTaken = hit.m_cHit.ProcessMouseDown(hit.m_node.m_noteBoundTo, args)
                            End If
                        End If
                        If Not bTaken Then
                            ' A zero length content selection at the caret is the anchor the sweep
                            ' grows from; the up drops it again if the mouse did not move.
                            ClearSelection()
                            SetCharacterEntryLocationFromNodeAndBe(hit.m_node, hit.m_beHit)
                            m_epSweepContentDownAt = hit.m_node.GetEndPoint(hit.m_beHit)
                            SetContentSelection(m_epSweepContentDownAt, m_epSweepContentDownAt)
                            m_SweepMode = ESweepMode.SelectingContent
                        End If
                End Select
            End If
            ' Runs after every press that reaches the tree itself, so command states match the new
            ' selection.
            ReviewCmdEnablings()
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            m_scMouseLastAt = e.Location
            m_scsLastMouseAt = e.Location
            Dim w As CWindow = GetMouseWindow(e)
            ' The first left-button move after pressing a selected note starts the drag. The flag
            ' is cleared first, so a press starts at most one drag. Otherwise an overlay window
            ' gets the move, and only when there is none does the tree handle the move itself.
            If m_bDragNotes And e.Button = MouseButtons.Left Then
                m_bDragNotes = False
                DragSelectedNotes()
            ElseIf w IsNot Nothing Then
                w.OnMouseMove(e)
            Else
                DoOnMouseMove(e.Location, e.Button)
            End If
        End Sub

        ''' <summary>
        ''' Set by a press on a note that is already selected, and cleared by the first move or by
        ''' the release.
        ''' </summary>
        Private m_bDragNotes As Boolean = False
        ''' <summary>
        ''' The deletion prepared when a note drag starts; OnDragDrop uses it only for a move drop.
        ''' </summary>
        Private m_recDragDeletion As CRecord_Complex

        ''' <summary>
        ''' Drags the selected notes; OnDragDrop pastes them and, when they are moved, not copied,
        ''' deletes them where they were with the deletion record made here.
        ''' </summary>
        Private Sub DragSelectedNotes()
            ' The deletion record is built before DoDragDrop, while the selection still names the
            ' dragged notes. DoDragDrop does not return until the drag ends, so a drop on this
            ' same tree finds the record ready.
            m_recDragDeletion = MakeDeletionRecordWithCurrentSelection()
            Dim ser As CSerializableBuffer = CopySelectionToSerializableObject("")
            If ser IsNot Nothing Then DoDragDrop(New DataObject("NoteListImg", ser), DragDropEffects.Move Or DragDropEffects.Copy)
        End Sub

        ''' <summary>True when notes are dragged and nd is one of the selected notes or below one.</summary>
        Private Function IsInDraggedNotes(ByVal nd As CNode) As Boolean
            Do While m_DragType = EDragType.NoteListImg And nd IsNot Nothing
                If m_Selection IsNot Nothing AndAlso m_Selection.IsNodeSelected(nd) Then Return True
                nd = nd.p_nodeParent
            Loop
            Return False
        End Function

        ''' <summary>
        ''' Ends the sweep: a captor gets the up (a picture takes its new size), a sweep that
        ''' selected no text leaves only the caret, and swept node bits are merged.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            m_scMouseLastAt = e.Location
            m_scsLastMouseAt = e.Location
            Dim w As CWindow = GetMouseWindow(e)
            If w IsNot Nothing Then
                w.OnMouseUp(e)
                Exit Sub
            End If
            EndAutoScroll()
            ' The release also cancels a pending note drag where the mouse never moved.
            m_bDragNotes = False
            If m_MouseCaptor IsNot Nothing Then
                ' The captor gets the block rectangle from the press, not from the release point,
                ' together with the node that was pressed on.
                m_MouseCaptor.OnMouseUp(e, New CMouseArgs(Me, e.Button, m_hitresultSweepStart.m_scsrBlock, e.Location, m_nodeDownOn))
                m_MouseCaptor = Nothing
                Invalidate()
            End If
            ClearZeroLengthSelection()
            If GetSelectionType() = ESelType.Nodes Then m_Selection.RationalizeNodeSelectionBits()
            ' Resetting the mode to None sends later moves back to cursor tracking.
            m_SweepMode = ESweepMode.None
            ReviewCmdEnablings()
        End Sub

#End Region
        'Allows selection of content or more then one node
#Region "Sweep Select "

        ' End points at down for caret based selection


#End Region

        'Hold original node selection for adding on to
#Region "Node Selection Parameters"


        ' hold the nsbs before addition know as zero 

#End Region

#Region "Lots of Old See if used "


        'Drag and Drop Related Stuff



#End Region

    End Class

End Namespace
