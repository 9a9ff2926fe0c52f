' Builds undoable edit records for deleting a selection and for splitting or inserting notes, and
' runs the caret, keyboard selection extension, view reset and binding, and the brushes and pens
' picked by selection state. Each edit produces a CRecord_Complex that holds a content change,
' movers, Create/Delete entries, and the selection before and after the edit. Some paths build the
' record unapplied and then run it with Redo or DoAction. Others change the notes directly and
' only file the record in m_RecordCenter. m_caret holds the caret rectangle, owner and blink start
' time, which EnsureCaret, ApplyCaret and ProcessTheCaretTick share. m_ndPrimeStart and
' m_ndPrimeEnd anchor keyboard node selections across key presses.
Option Explicit On 
Option Strict On

Imports WaspPad.NoteTree.ModNotes
Imports WaspPad.Cmds
Imports System.Drawing.Drawing2D

Namespace NodeView
Partial Friend Class CTree
    Inherits CMargined
    Implements INodelistContainer, ICmdHandler, WaspPad.Window.IWindowParent

    ''' <summary>
    ''' Builds the deletion record for the current selection without applying it. It returns Nothing
    ''' for a solo-node selection, for no selection, for a Nodes selection that fails its checks,
    ''' and for any selection type other than Content or Nodes, since the Select Case has no other
    ''' branch. For Content it also reports the top note's key and ce through skeyRet and ceRet. For
    ''' Nodes it leaves them untouched.
    ''' </summary>
    Public Function MakeDeletionRecordWithCurrentSelection(Optional ByRef skeyRet As String = "", Optional ByRef ceRet As Integer = 0) As CRecord_Complex
        Dim rc As CRecord_Complex = Nothing
        Dim SelectionSoloState As ESoloBindingState = GetSelectionSoloCharacterization()
        If SelectionSoloState = ESoloBindingState.Nodes_SoloNode Then
            ' Exit Function hands back the function's default value, Nothing, so callers must test
            ' the result.
            Exit Function
        End If
        If m_Selection Is Nothing Then
            Exit Function
        End If
        Select Case m_Selection.m_selectionType
            Case ESelectionType.Content
                Dim ndpar As INodelistContainer = Me
                Dim ndCommon As CNode = Nothing
                Dim epTopDel As CEndPoint = m_Selection.m_epTop
                Dim epBottomDel As CEndPoint = m_Selection.m_epBottom
                ' Descend while both endpoints pick the same child index, so ndpar ends as the
                ' deepest node list holding both ends and ndCommon as its owning node. ndCommon stays
                ' Nothing when the ends part at the top level, which leaves the record's parent
                ' key empty.
                Do Until epTopDel.m_epSub Is Nothing Or epBottomDel.m_epSub Is Nothing
                    If epTopDel.m_indexAt <> epBottomDel.m_indexAt Then Exit Do
                    ndCommon = ndpar.p_Nodes.Item(epTopDel.m_indexAt)
                    ndpar = ndCommon
                    epTopDel = epTopDel.m_epSub
                    epBottomDel = epBottomDel.m_epSub
                Loop
                ' The descent above walked the chains only while both ends were shared. Here each
                ' endpoint is moved to the last link of its chain, whose m_beOffset marks the
                ' actual position inside the end node.
                epTopDel = epTopDel.p_epLast
                epBottomDel = epBottomDel.p_epLast

                ' The note rack of the deepest common list, which is where CreateDelSel walks the
                ' notes lying between the top and bottom notes.
                Dim rn As CRackOfNodes = ndpar.p_Nodes
                Dim rnt As WaspPad.NoteTree.CRackOfNotes = rn.p_notesBound

                Dim eSocTop As CEndPoint = m_Selection.m_epTop
                Dim eSocBottom As CEndPoint = m_Selection.m_epBottom
                ' GetNodeAt resolves the full endpoint chain from this root rather than from
                ' ndpar, so it yields the end nodes themselves even when they sit deeper than the
                ' common list.
                Dim ndSocTop As CNode = eSocTop.GetNodeAt(Me)
                Dim rntSocTop As WaspPad.NoteTree.CNote = ndSocTop.m_noteBoundTo
                ' The offset is converted with BeToCe because the note's content-copy methods take
                ' ce positions.
                Dim ceSocBeTop As Integer = ndSocTop.BeToCe(epTopDel.m_beOffset)
                Dim ndSocBottom As CNode = eSocBottom.GetNodeAt(Me)
                Dim ceSocBeBottom As Integer = ndSocBottom.BeToCe(epBottomDel.m_beOffset)
                Dim rntSocBottom As WaspPad.NoteTree.CNote = ndSocBottom.m_noteBoundTo
                Dim SameNode As Boolean = False
                SameNode = ndSocTop Is ndSocBottom
                ' Snapshot of the top note's full content before any change, stored as the undo
                ' side of the content change.
                Dim zOld As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = rntSocTop.CopyContent()

                ' The kept pieces are the top note up to its ce and the bottom note after its ce.
                ' For instance, top ce 2 and bottom ce 3 keep the first two positions of one note
                ' and everything after position 3 of the other. Empty pieces are allowed here
                ' because the merge below asks for at least one block.
                Dim znKeptBefore As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = rntSocTop.CopyContentBeforeCe(ceSocBeTop, WaspPad.NoteTree.CNote.EEnsureNotEmpty.No)
                Dim znKeptAfter As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = rntSocBottom.CopyContentAfterCe(ceSocBeBottom, WaspPad.NoteTree.CNote.EEnsureNotEmpty.No)

                Dim zNew As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = MergeContentLists(znKeptBefore, znKeptAfter, EEnsureAlleastOneBlock.Yes)

                Dim contentChange As CContentChange = New CContentChange
                contentChange.m_zNewContent = zNew
                contentChange.m_zOldContent = zOld
                ' The merged content is written into the top note, so the bottom note's kept tail
                ' ends up joined onto the start of the top note.
                contentChange.m_keyNoteTarget = ndSocTop.p_sKey

                Dim zdReinsert As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
                Dim zmover As Collections.ObjectModel.Collection(Of CMover) = New Collections.ObjectModel.Collection(Of CMover)
                ' When both ends lie in one node, the content change alone covers the deletion and
                ' the mover and deletion lists stay empty.
                If SameNode = False Then
                    ' The mover and deletion collections go in empty and are then passed unchanged
                    ' into the record, so whatever CreateDelSel places in them becomes part of the
                    ' undo data.
                    rnt.CreateDelSel(WaspPad.NoteTree.EDelTraverseMode.Pre, rntSocTop, rntSocBottom, zmover, zdReinsert, WaspPad.NoteTree.eBase.Normal, 0, False)
                End If

                ' The parent key stays empty when the ends part at the top level.
                Dim skey = ""
                If ndCommon IsNot Nothing Then
                    skey = ndCommon.p_sKey
                End If
                Dim sel As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
                ' The after-selection is an insertion point at the top end's ce, so the caret
                ' lands where the deleted span began. The same key and ce are returned through
                ' skeyRet and ceRet.
                rc = New CRecord_Complex(Me, Me, skey, contentChange, zmover, Nothing, zdReinsert, sel, New CSelectionRecord_ExactAt(rntSocTop.p_sKey, ceSocBeTop))
                skeyRet = rntSocTop.p_sKey
                ceRet = ceSocBeTop
            Case ESelectionType.Nodes
                ' A Nodes selection needs its parent rack and self-consistent selection bits, or
                ' no record is made.
                If m_Selection.m_rnSelectParent Is Nothing Then Exit Function
                If m_Selection.CheckNodeSelectionBitIntegrity() = False Then Exit Function
                Dim zdReinsert As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
                ' Each bit is an inclusive index range in m_rnSelectParent, and every index in
                ' every range gets a Delete entry. Ranges 1 to 2 and 5 to 5 give three entries.
                For Each nsb As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
                    For i As Integer = nsb.m_indexTop To nsb.m_indexBottom
                        zdReinsert.Add(New CDeletion(m_Selection.m_rnSelectParent.Item(i).m_noteBoundTo, EDeletionType.Delete))
                    Next
                Next

                Dim sel As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()

                ' The after-selection is CSelectionRecord_None, so nothing stays selected once the
                ' nodes are gone.
                rc = New CRecord_Complex(Me, Me, Nothing, Nothing, Nothing, zdReinsert, Nothing, sel, New CSelectionRecord_None())

        End Select

        Return rc
    End Function


    ''' <summary>
    ''' Deletes the child notes of every selected node while the selected nodes themselves remain.
    ''' Unlike DeleteSelectionWithRecord, it applies the record with DoAction before filing it.
    ''' </summary>
    Public Sub DeleteSelectedNodeSublistsWithRecord()
        If Me.GetSelectionType <> ESelType.Nodes Then Exit Sub
        Dim zdReinsert As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
        If m_Selection.CheckNodeSelectionBitIntegrity() = False Then Exit Sub
        For Each nsb As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
            For indexAt As Integer = nsb.m_indexTop To nsb.m_indexBottom
                Dim nd As CNode = m_Selection.m_rnSelectParent.Item(indexAt)
                ' Only direct children are listed; their own descendants are not given separate
                ' entries here.
                For Each nt As WaspPad.NoteTree.CNote In nd.m_noteBoundTo.Notes
                    zdReinsert.Add(New CDeletion(nt, EDeletionType.Delete))
                Next
            Next
        Next
        Dim sel As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()

        Dim rc As CRecord_Complex = New CRecord_Complex(Me, Me, Nothing, Nothing, Nothing, zdReinsert, Nothing, sel, New CSelectionRecord_None())
        rc.DoAction(WaspPad.central.ERecActions.UpdateAndSelect)
        m_RecordCenter.AddAction(rc)
    End Sub
    ''' <summary>Makes the record, updates, and adds the record to the recordcenter</summary>
    ''' <remarks>Returns the record in case its owner is interested in its own interpretation of recording</remarks>
    Public Function DeleteSelectionWithRecord() As CRecord_Complex

        ' The record comes back unapplied, so Redo performs the deletion before it is filed.
        ' Nothing is filed or changed when no record could be made.
        Dim rc As CRecord_Complex = MakeDeletionRecordWithCurrentSelection()

        If rc IsNot Nothing Then
            rc.Redo(WaspPad.central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(rc)
        End If


        Return rc
    End Function

    Public Sub EnsureCaretAt(ByVal nodeCaretAt As CNode, ByVal exactAt As Integer)

        ' Convenience overload that wraps the node and offset in a CAt.
        EnsureCaretAt(New CAt(nodeCaretAt, exactAt))

    End Sub

    Public Sub EnsureCaretAt(ByVal natCaret As CAt)

        ' The node itself works out and sets the caret rectangle for the given offset.
        natCaret.m_nodeAt.EnsureCaret(natCaret.m_beAt)

    End Sub

    Public ReadOnly Property p_IsActive() As Boolean
        Get
            ' The caret is painted only while this is true, so it vanishes when another form is
            ' active.
            Return (Form.ActiveForm Is FindForm())
        End Get
    End Property

    Public Sub InvalidateSelectionAndCaret()

        ' The caret is invalidated first, then the selection's own areas if a selection exists.
        InvalidateCaret()
        If Me.m_Selection IsNot Nothing Then
            Me.m_Selection.Invallidate(Me)
        End If

    End Sub

    Public Sub InvalidateCaret()

        If m_caret IsNot Nothing Then
            ' Only the caret's rectangle is repainted, not the whole control.
            Me.Invalidate(m_caret.m_scsRect)
        End If
    End Sub

    Public Sub ClearCaret(ByVal owner As Object)
        ' Passing Nothing clears any caret. Otherwise only the owner that set the caret can clear
        ' it. The old rectangle is invalidated before the reference is dropped so its pixels get
        ' repainted.
        If m_caret IsNot Nothing AndAlso ((m_caret.m_owner Is owner) Or (owner Is Nothing)) Then
            Me.InvalidateCaret()
            m_caret = Nothing
        End If

    End Sub

    Public Sub EnsureCaret()

        ' Asks the current caret location to recompute its rectangle and does nothing when no
        ' location is set.
        If m_natCaret IsNot Nothing Then
            m_natCaret.EnsureCaretRectangle()
        End If

    End Sub

    Public Sub EnsureCaret(ByVal scsRect As Rectangle, ByVal owner As Object)
        ' Invalidating both before and after the change repaints the old and the new caret
        ' positions.
        Call InvalidateCaret()
        If m_caret Is Nothing Then
            m_caret = New CCaret(scsRect, owner)
        Else
            ' A different owner gets a fresh CCaret, while the same owner only moves its
            ' rectangle.
            If m_caret.m_owner IsNot owner Then
                m_caret = New CCaret(scsRect, owner)
            Else
                m_caret.m_scsRect = scsRect
            End If
        End If

        ' Resetting the start time restarts the blink at phase 0, which is a drawn phase, so a
        ' moved caret shows at once.
        m_caret.m_started = Now

        Me.InvalidateCaret()
    End Sub

    Public Sub ApplyCaret(ByVal g As Graphics)
        If m_caret Is Nothing Then Exit Sub

        ' The divisor is 10,000 ticks per millisecond times 600, so iPhase counts 600 ms blink
        ' phases, not milliseconds. CInt rounds to nearest, so 1.3 s elapsed gives 13,000,000 /
        ' 6,000,000 = 2.17, which is phase 2.
        Dim iPhase As Integer = CInt(Now.Subtract(m_caret.m_started).Ticks / (10000 * k_miliHalfCaretFlashPeriod))
        Dim [rem] As Integer = 0
        ' Only the parity of the phase matters: even phases draw and odd phases don't. With the
        ' divisor in the existing comment, 0.7 s gives 1.17, phase 1, hidden, and 1.3 s gives
        ' phase 2, drawn.
        Math.DivRem(iPhase, 2, [rem])

        'Not running on rem = 1,3,5
        If [rem] = 0 And p_IsActive Then
            ' The caret is a filled rectangle (inverting the screen is not implemented under X11).
            ' It is drawn only while this view's form is the active form.
            g.FillRectangle(Brushes.Black, m_caret.m_scsRect)
        End If


    End Sub

    ''' <summary>
    ''' Called for each blink tick. It invalidates the caret and forces an immediate repaint with
    ''' Update, so ApplyCaret re-evaluates the phase straight away.
    ''' </summary>
    Public Sub ProcessTheCaretTick()

        If Me.m_caret Is Nothing Then Exit Sub

        InvalidateCaret()
        Me.Update()

    End Sub

    Public ReadOnly Property p_nodeFocussed() As CNode
        Get
            ' Always returns Nothing.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Unlike ClearEveryThingExceptTheNotebookAndRecordstack, this also drops the notebook and
    ''' clears the undo history.
    ''' </summary>
    Public Sub ClearEveryThing()
        ' Dropping the notebook and the undo history first, then the view state, leaves the
        ' control with nothing bound.
        m_NoteSource = Nothing
        m_RecordCenter.Clear()
        ClearEveryThingExceptTheNotebookAndRecordstack()
    End Sub

    Public Sub ClearEveryThingExceptTheNotebookAndRecordstack()
        ' Resets view state only. m_NoteSource and m_RecordCenter survive, the node rack is
        ' replaced by an empty one, and the scale goes back to k_iInitialScale.
        ClearSelectionAndCaret()
        m_dAtPermanentX = 0
        m_epSweepContentDownAt = Nothing
        m_hitresultSweepStart = Nothing
        m_iScale = k_iInitialScale
        m_nodeDownOn = Nothing
        m_ptDataOffset = Nothing
        m_rackofnotesBoundTo = Nothing
        m_sizeData = Nothing
        m_SweepMode = ESweepMode.None
        m_zNodes = New CRackOfNodes(Me)
        m_znsbOriginal = New Collections.ObjectModel.Collection(Of CNodeSelectiongBit)
        ClearPrimes()
    End Sub

    Public Sub BindTo(ByVal rn As WaspPad.NoteTree.CRackOfNotes, ByVal NoteSource As WaspPad.NoteTree.CNoteBook)
        ' ClearEveryThing nulls m_NoteSource, so the notebook must be assigned after it. Binding
        ' with an empty sole-binding key follows.
        ClearEveryThing()
        m_NoteSource = NoteSource
        BindTo(rn, "")
    End Sub
    ''' <summary>Clears everything except the notebook and the recordstack.</summary>
    Public Sub BindTo(ByVal rn As WaspPad.NoteTree.CRackOfNotes, ByVal skeySoleBinding As String)
        ' The rack is stored and m_skeyFocussedNode set before EnsureCache reformats, and command
        ' enablings are reviewed last, once the nodes exist.
        ClearEveryThingExceptTheNotebookAndRecordstack()
        m_rackofnotesBoundTo = rn
        m_skeyFocussedNode = skeySoleBinding
        EnsureCache()
        Me.ReviewCmdEnablings()
    End Sub

    Public Sub EnsureCache()
        ' Rebuilding the cache simply means a full Reformat.
        Reformat()
    End Sub

    Public ReadOnly Property p_pointDataTL() As Point
        Get
            Return m_ptDataOffset
        End Get
    End Property

    Public ReadOnly Property p_dClient() As Rectangle
        Get
            ' The control's bounds in parent coordinates, shifted back by the data offset.
            ' Location (10, 20) with offset (0, 100) gives a rectangle at (10, -80).
            Dim rc As Rectangle = New Rectangle(Me.Location, Me.Size)
            rc.Offset(-m_ptDataOffset.X, -m_ptDataOffset.Y)
            Return rc
        End Get
    End Property

    ''' <summary>
    ''' Default indexed property. Each ESelectedState maps to its own brush and any other value
    ''' yields Nothing. The With block has no effect on the result.
    ''' </summary>
    Public ReadOnly Default Property p_brushFore(ByVal SelectionState As ESelectedState) As Brush
        Get
            With SelectionState
                Select Case SelectionState
                    Case ESelectedState.None
                        Return m_brushFore_UnSelected
                    Case ESelectedState.Selected
                        Return m_brushFore_Selected
                    Case ESelectedState.SelectedOff
                        Return m_brushFore_SelectedOff
                    Case Else
                        Return Nothing
                End Select
            End With
        End Get
    End Property

    Public ReadOnly Property p_brushLabel(ByVal SelectionState As ESelectedState) As Brush
        Get
            With SelectionState
                Select Case SelectionState
                    Case ESelectedState.None
                        Return m_brushLabel_UnSelected
                    Case ESelectedState.Selected
                        Return m_brushLabel_Selected
                    Case ESelectedState.SelectedOff
                        Return m_brushLabel_SelectedOff
                    Case Else
                        Return Nothing
                End Select
            End With
        End Get
    End Property


    Public ReadOnly Property p_brushBack(ByVal SelectionState As ESelectedState) As Brush
        Get
            With SelectionState
                Select Case SelectionState
                    Case ESelectedState.None
                        Return m_brushBack_UnSelected
                    Case ESelectedState.Selected
                        Return m_brushBack_Selected
                    Case ESelectedState.SelectedOff
                        Return m_brushBack_SelectedOff
                    Case Else
                        Return Nothing
                End Select
            End With
        End Get
    End Property

    ''' <summary>
    ''' Only the unselected state uses the dark pen. Both selected states return the same pens as
    ''' p_penFore.
    ''' </summary>
    Public ReadOnly Property p_penDarkFore(ByVal SelectionState As ESelectedState) As Pen
        Get
            With SelectionState
                Select Case SelectionState
                    Case ESelectedState.None
                        Return m_penDarkFore_UnSelected
                    Case ESelectedState.Selected
                        Return m_penFore_Selected
                    Case ESelectedState.SelectedOff
                        Return m_penFore_SelectedOff
                    Case Else
                        Return Nothing
                End Select
            End With
        End Get
    End Property

    ''' <summary>
    ''' Unselected pens also depend on whether the list is occupied. For example, None with
    ''' EOccupiedList.Yes gives m_penFore_UnSelectedOccupied.
    ''' </summary>
    Public ReadOnly Property p_penFore(ByVal SelectionState As ESelectedState, ByVal OccupiedList As WaspPad.general.EOccupiedList) As Pen
        Get

            Select Case SelectionState
                Case ESelectedState.None
                    If OccupiedList = WaspPad.general.EOccupiedList.Yes Then
                        Return m_penFore_UnSelectedOccupied
                    Else
                        Return m_penFore_UnSelected
                    End If
                Case ESelectedState.Selected
                    Return m_penFore_Selected
                Case ESelectedState.SelectedOff
                    Return m_penFore_SelectedOff
                Case Else
                    Return Nothing
            End Select

        End Get
    End Property

    ''' <summary>
    ''' The argument is ignored and the one shared pen is returned. Its DashStyle is reset to Dash
    ''' on every read, so a change made by a caller lasts only until the next read.
    ''' </summary>
    Public ReadOnly Property p_penDashed(ByVal SelectionState As ESelectionState) As Pen
        Get
            m_penDashed.DashStyle = DashStyle.Dash
            Return m_penDashed
        End Get
    End Property

    ReadOnly Property p_iNetRelScale() As Integer Implements INodelistContainer.p_iNetRelScale
        Get
            ' As the root container, the tree reports its own scale.
            Return m_iScale
        End Get
    End Property

    Public Sub Event_NodeAltClicked(ByVal nodeHit As CNode, ByVal pointAt As Point)
        ' Forwards a node Alt-click to subscribers with the hit node and point.
        RaiseEvent Event_NodeAltClick(Me, New CEventArgs_Node(nodeHit, pointAt))
    End Sub

    Public ReadOnly Property p_cEditAtX() As Integer
        Get
            ' Constant -1 for the tree itself.
            Return -1
        End Get
    End Property

    Public Function FindNodeFromKey(ByVal sKey As String) As CNode
        ' Key lookup is delegated to the root node rack.
        Return Nodes.FindNodeFromKey(sKey)
    End Function

    Public Sub OnUnusedNodeNavigation(ByVal e As Navigate.CEventArgs_Navigate)
        ' Passes navigation that no node consumed on to the tree's listeners.
        RaiseEvent Event_UnusedNodeNavigation(Me, e)
    End Sub

    Public ReadOnly Property p_dLeftGutter() As Integer
        Get
            ' The tree reports no left gutter.
            Return 0
        End Get
    End Property

    Public Sub InsertReturnAtCaretWithRecord()
        Dim SelectionSoloState As ESoloBindingState = GetSelectionSoloCharacterization()
        ' Does nothing for a pseudo insertion at a solo node. InsertReturnAtCaret changes the
        ' notes itself, so this method only files the returned record.
        If SelectionSoloState = ESoloBindingState.PseudoInsertionAtSoloNode Then Exit Sub

        Dim rc As CRecord_Complex = InsertReturnAtCaret()
        If rc IsNot Nothing Then
            m_RecordCenter.AddAction(rc)
        End If
    End Sub

    Public Sub InsertReturnAtSoloSelectedNodeWithRecord()
        Dim SelectionSoloState As ESoloBindingState = GetSelectionSoloCharacterization()

        ' Exits when the characterization is Nodes_SoloNode. Otherwise it works on the node
        ' GetSoloIndicatedNode returns.
        If SelectionSoloState = ESoloBindingState.Nodes_SoloNode Then Exit Sub
        Dim nodeInsertAt As CNode = GetSoloIndicatedNode()
        If nodeInsertAt Is Nothing Then Exit Sub
        Dim icRnt As Integer

        Dim rntsource As WaspPad.NoteTree.CRackOfNotes = Nothing
        Dim rsource As CRackOfNodes
        Dim sParentInNT As String = ""
        icRnt = 0

        rntsource = nodeInsertAt.m_noteBoundTo.p_notesParent
        rsource = nodeInsertAt.p_nodesParent
        ' A top-level note has no parent note, so the parent key stays empty.
        If nodeInsertAt.m_noteBoundTo.p_noteParent IsNot Nothing Then
            sParentInNT = nodeInsertAt.m_noteBoundTo.p_noteParent.p_sKey
        End If
        ' The new note takes the indicated note's own index, which places it just before that note
        ' in the parent rack.
        icRnt = nodeInsertAt.m_noteBoundTo.p_index

        ' The index is taken before the insert, so index + 1 names the slot the indicated node
        ' moves to once the new note is placed ahead of it.
        Dim sel As CSelectionRecord_Nodes = New CSelectionRecord_Nodes(sParentInNT, nodeInsertAt.p_index + 1)

        Dim selBefore As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()

        ' This check runs before any note is created or inserted, so exiting here changes nothing.
        If rntsource Is Nothing Then Exit Sub

        Dim ntToInsert As WaspPad.NoteTree.CNote = New WaspPad.NoteTree.CNote(Me.m_NoteSource)
        ntToInsert.EnsureMinimumContent()
        rntsource.Insert(ntToInsert, icRnt)

        Dim zd As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
        ' A Create entry lets undo remove the inserted note again.
        zd.Add(New CDeletion(ntToInsert, EDeletionType.Create))

        ReformatOneNodeAndPropagateResizeWithInvalidation(rsource.p_nodeParent, EAllwaysPropogate.No) 'INVALIDATIONS
        ' Layout is refreshed first, then the new selection is applied, and both invalidate what
        ' they touch.
        sel.Apply(Me) 'INVALIDATIONS
        Dim rc As CRecord_Complex = New CRecord_Complex(Me, Me, sParentInNT, Nothing, Nothing, zd, Nothing, selBefore, sel)
        m_RecordCenter.AddAction(rc)
    End Sub
    ''' <summary>This can be expensive when caret is at end of sub-solumn multiplied by open siblings and their decendants - so avoid.</summary>
    Public Function InsertReturnAtCaret() As CRecord_Complex
        Dim rc As CRecord_Complex = Nothing
        Dim nd As CNode = Me.p_nodeCaretAt
        If nd Is Nothing Then Exit Function
        Dim nt As WaspPad.NoteTree.CNote = nd.m_noteBoundTo
        If nt Is Nothing Then Exit Function
        Dim ce As Integer = nd.BeToCe(Me.p_beCaretOffset)

        ' ndp, the node that gets reformatted, is the caret node's parent node. It stays the caret
        ' node only when the node has no parent rack.
        Dim ndp As CNode = nd
        Dim sParent As String = ""
        If nd.p_nodesParent IsNot Nothing Then
            ndp = nd.p_nodeParent
            If ndp IsNot Nothing Then sParent = ndp.p_sKey
        End If
        Dim contentChange As CContentChange = Nothing
        Dim zMover As Collections.ObjectModel.Collection(Of CMover) = New Collections.ObjectModel.Collection(Of CMover)
        Dim seldel As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
        ' selAt keeps the caret place before the action. selAfter, set below, is where the caret
        ' goes after it.
        Dim selAt As CSelectionRecord_ExactAt = New CSelectionRecord_ExactAt(nd.p_sKey, ce)

        Dim ntNew As WaspPad.NoteTree.CNote = New WaspPad.NoteTree.CNote(m_NoteSource)

        Dim selAfter As ISelectionRecord = Nothing

        If ce = 0 Then 'At Start - slap the cknt in in a jiffy
            ntNew.EnsureMinimumContent()
            nt.p_notesParent.Insert(ntNew, nt.p_index)
            ' The original note is pushed down one, and the caret stays at its start.
            selAfter = New CSelectionRecord_ExactAt(nt.p_sKey, 0)
        Else
            ' Example: p_ceLast 10 and caret at 4 keep the content before ce 4 in the original
            ' note and move the content after it to the new note. In a collapsed node a caret at
            ' the end also splits, and the new note then gets non-empty minimal content.
            If ce < nt.p_ceLast Or (Not nd.p_bIsExpanded) Then
                ' znNewNoteContent holds the text after the caret and goes to the new note.
                ' znKeptContent holds the text before it and stays in the original.
                Dim znNewNoteContent As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = nt.CopyContentAfterCe(ce, WaspPad.NoteTree.CNote.EEnsureNotEmpty.Yes)
                ' Old content is captured before SetNewContent replaces it, for the undo side of
                ' the change.
                Dim zoldContent As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = nt.CopyContent()
                Dim znKeptContent As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent) = nt.CopyContentBeforeCe(ce, WaspPad.NoteTree.CNote.EEnsureNotEmpty.Yes)

                'Currently we must set content through object since version and callback must take place
                nt.SetNewContent(znKeptContent)
                ntNew.SetNewContent(znNewNoteContent)
                ' The split-off part is inserted directly after the original note.
                nt.p_notesParent.Insert(ntNew, nt.p_index + 1)
                ' In an expanded node the children move under the new note, so they follow the
                ' split-off text. Each move is recorded as a CMover with its index.
                If nd.p_bIsExpanded Or ce = 0 Then
                    Dim iChild As Integer = 0
                    ' Children are gathered first and moved in a second loop, because removing
                    ' from nt.Notes while enumerating it would break the For Each.
                    Dim colChildren As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                    For Each ntc As WaspPad.NoteTree.CNote In nt.Notes
                        zMover.Add(New CMover(ntc, ntNew, iChild, CMover.EDelayFromIndex.No))
                        colChildren.Add(ntc)
                        iChild += 1
                    Next
                    For Each ntc As WaspPad.NoteTree.CNote In colChildren
                        nt.Notes.Remove(ntc)
                        ntNew.Notes.Add(ntc)
                    Next
                    ' The new note is expanded so the moved children stay in view.
                    ntNew.p_bExpanded = True
                End If

                contentChange = New CContentChange
                ' The content change targets only the original note. The new note is undone
                ' through its Create entry.
                contentChange.m_keyNoteTarget = nd.p_sKey
                contentChange.m_zNewContent = CopyCollectionOfContent(znKeptContent)
                contentChange.m_zOldContent = CopyCollectionOfContent(zoldContent)
                selAfter = New CSelectionRecord_ExactAt(ntNew.p_sKey, 0)
            Else
                ntNew.EnsureMinimumContent()
                ' The caret sat at the end of an expanded node, so the new empty note becomes the
                ' first child and contentChange stays Nothing.
                nt.Notes.Insert(ntNew, 0)
                selAfter = New CSelectionRecord_ExactAt(ntNew.p_sKey, 0)
            End If
        End If
        ' Every branch creates ntNew, so each record carries exactly one Create entry.
        seldel.Add(New CDeletion(ntNew, EDeletionType.Create))
        rc = New CRecord_Complex(Me, Me, sParent, contentChange, zMover, seldel, Nothing, selAt, selAfter)

        ' The parent is reformatted before the after-selection is applied, so the caret is placed
        ' using the updated layout.
        ReformatOneNodeAndPropagateResizeWithInvalidation(ndp, EAllwaysPropogate.No) 'INVALIDATIONS
        selAfter.Apply(Me) 'INVALIDATIONS

        Return rc
    End Function

    ''' <summary>
    ''' Holds a copy of the caret location and which selection end, if any, it matched.
    ''' </summary>
    Public Class CAtInitial
        Public m_ep As CAt
        Public m_End As EEnd = EEnd.None
    End Class
    Public Enum EEnd
        None
        Top
        Bottom
    End Enum

    ''' <summary>
    ''' Reads m_natCaret before any test, so a caret location must exist. The bottom end is checked
    ''' first and wins when both ends sit at the caret. m_End stays None when the selection isn't
    ''' Content or the caret matches neither end.
    ''' </summary>
    Public Function GetBestCaretMatchingSelectionEnd() As CAtInitial
        Dim ai As CAtInitial = New CAtInitial
        ai.m_ep = Me.m_natCaret.Copy
        If Me.GetSelectionType <> ESelType.Content Then Return ai
        If Me.p_nodeCaretAt Is Nothing Then Return ai

        Dim nd As CNode = m_Selection.m_epBottom.GetNodeAt(Me)
        If nd IsNot Nothing Then
            If (nd Is p_nodeCaretAt) AndAlso (m_Selection.m_epBottom.p_epLast.m_beOffset = Me.p_beCaretOffset) Then
                ai.m_End = EEnd.Bottom
                Return ai
            End If
        End If

        nd = m_Selection.m_epTop.GetNodeAt(Me)
        If nd IsNot Nothing Then
            If (nd Is p_nodeCaretAt) AndAlso (m_Selection.m_epTop.p_epLast.m_beOffset = Me.p_beCaretOffset) Then
                ai.m_End = EEnd.Top
                Return ai
            End If
        End If

        Return ai
    End Function

    ''' <summary>
    ''' Call after moving the caret, with the CAtInitial taken before the move. In a Content
    ''' selection the matched end follows the caret, and the ends are reordered in case they
    ''' crossed. Invalidating before and after repaints both the old and the new extent. A None end
    ''' changes nothing.
    ''' </summary>
    Public Sub UpdateSelectionEndFromCaret(ByVal ai As CAtInitial)
        If Me.p_nodeCaretAt Is Nothing Then Exit Sub

        Select Case Me.GetSelectionType
            Case ESelType.Content
                Select Case ai.m_End
                    Case EEnd.Top
                        m_Selection.Invallidate(Me)
                        m_Selection.m_epTop = Me.p_nodeCaretAt.GetEndPoint(Me.p_beCaretOffset)
                        m_Selection.EnsureEndPointOrder()
                        m_Selection.Invallidate(Me)
                    Case EEnd.Bottom
                        m_Selection.Invallidate(Me)
                        m_Selection.m_epBottom = Me.p_nodeCaretAt.GetEndPoint(Me.p_beCaretOffset)
                        m_Selection.EnsureEndPointOrder()
                        m_Selection.Invallidate(Me)
                End Select

            Case ESelType.Insertion
                Dim ep0 As CEndPoint = ai.m_ep.m_nodeAt.GetEndPoint(ai.m_ep.m_beAt)
                Dim ep1 As CEndPoint = Me.p_nodeCaretAt.GetEndPoint(Me.p_beCaretOffset)
                ' Turns an insertion into a content selection running from the pre-move caret to
                ' the new caret, with the ends put in top-to-bottom order.
                CSelection.EnsureEndPointOrder(ep0, ep1)
                SetContentSelection(ep0, ep1)
                m_Selection.Invallidate(Me)
        End Select
    End Sub

    Public Sub InvalidateSelection()
        If m_Selection IsNot Nothing Then m_Selection.Invallidate(Me)
    End Sub

    Public Sub ClearPrimes()
        ' Forgets the keyboard node-selection anchor and the far end.
        m_ndPrimeStart = Nothing
        m_ndPrimeEnd = Nothing
    End Sub

    ''' <summary>
    ''' m_Selection must already exist. It is invalidated before and after, so both the old and the
    ''' new selection repaint, and the new node is scrolled into view.
    ''' </summary>
    Public Sub TryToSetSoloSelectionWithInvallidation(ByVal nd As CNode)
        If nd Is Nothing Then Exit Sub
        m_Selection.Invallidate(Me)
        SetPrimeSoloNodesSelection(nd)
        Me.EnsureNodeVisible(nd)
        m_Selection.Invallidate(Me)

    End Sub

    ''' <summary>Sets node-selection on the same relative level as prime-start.  
    ''' Prime-start is traded for last-end, and the ndEnd is saved as last end, and prime-start</summary>
    Public Sub TryToSetNodesSelectionBetweenSoloAndPrimeWithInvallidation(ByVal ndEnd As CNode)


        If ndEnd Is Nothing Then Exit Sub
        If m_ndPrimeStart Is Nothing Then Exit Sub

        ' Both ends must share one sibling rack, otherwise nothing changes.
        If ndEnd.p_nodesParent IsNot m_ndPrimeStart.p_nodesParent Then Exit Sub 'At solo-select level only

        Dim nd As CNode = m_ndPrimeStart

        ' The range runs between the end node's and the anchor's indices, in either order.
        Me.SetNodesSelection(ndEnd.p_nodesParent, ndEnd.p_index, nd.p_index)
        Me.EnsureNodeVisible(ndEnd)
        Me.InvalidateSelection()
        ' The anchor is set again after SetNodesSelection, so it persists for the next Shift step
        ' whatever that call did to it, and the new end is saved.
        m_ndPrimeStart = nd
        m_ndPrimeEnd = ndEnd

    End Sub

    ''' <summary>
    ''' With Shift, the selection grows or shrinks from the anchor, moving from the solo node or
    ''' from the last end and staying in the same sibling list. Without Shift, a new solo node is
    ''' chosen and may be in any list.
    ''' </summary>
    Public Sub KeyUpDown_Nodes(ByVal e As System.Windows.Forms.KeyEventArgs, ByVal d As EVDirection, ByVal a As EVAmount)
        Dim nd As CNode = Me.GetSoloSelectedNode()

        If e.Shift Then 'expanding/contracting selection
            ' Extension needs an anchor. Without one, Shift navigation does nothing.
            If m_ndPrimeStart Is Nothing Then Exit Sub

            Dim nodeEndOfSelection As CNode = Nothing

            If nd IsNot Nothing Then 'Continuing multiple selection
                nodeEndOfSelection = Me.GetNodeRelative(nd, d, a, ESameList.Yes)
            ElseIf m_ndPrimeEnd IsNot Nothing Then
                nodeEndOfSelection = Me.GetNodeRelative(m_ndPrimeEnd, d, a, ESameList.Yes)
            End If
            If nodeEndOfSelection Is Nothing Then Exit Sub

            Me.TryToSetNodesSelectionBetweenSoloAndPrimeWithInvallidation(nodeEndOfSelection)
        Else
            If nd IsNot Nothing Then
                'trying to get another solo
                Me.TryToSetSoloSelectionWithInvallidation(Me.GetNodeRelative(nd, d, a, ESameList.No))
            ElseIf m_ndPrimeEnd IsNot Nothing Then
                Me.TryToSetSoloSelectionWithInvallidation(Me.GetNodeRelative(m_ndPrimeEnd, d, a, ESameList.No))
            End If

        End If

    End Sub

    Public Sub EnsureCaretVisible()
        If m_natCaret Is Nothing Then Exit Sub

        Dim nd As CNode = m_natCaret.m_nodeAt
        Dim ndp As CNode = Nothing

        ' Every ancestor is expanded, innermost first, so the caret's node is laid out before
        ' scrolling to its rectangle.
        ndp = nd.p_nodeParent
        Do Until ndp Is Nothing
            ndp.Expand(Navigate.EActionSource.Application)
            ndp = ndp.p_nodeParent
        Loop
        If Me.m_caret IsNot Nothing Then EnsureScsRectVisible(m_caret.m_scsRect)
    End Sub

    ''' <summary>
    ''' Targets a point one view height past the middle of the caret's line, clamped to the data.
    ''' Caret top 300 with font height 20 gives a middle of 310. With a view height of 400, Down
    ''' targets 710, or the data height if that is smaller.
    ''' </summary>
    Public Sub KeyPageRelative(ByVal e As System.Windows.Forms.KeyEventArgs, ByVal d As EVDirection)
        If Me.Nodes.Count <= 0 Then Exit Sub
        Dim natNew As CAt = Nothing
        If p_nodeCaretAt IsNot Nothing Then
            Dim ptAt As Point = p_nodeCaretAt.GetScdFromBe(Me.p_beCaretOffset)
            Dim midPt As Integer = ptAt.Y + CInt(p_nodeCaretAt.p_scFontHeight / 2)
            If d = EVDirection.Down Then
                ptAt.Y = Math.Min(midPt + p_ViewRect.Height, m_sizeData.Height)
            Else
                ptAt.Y = Math.Max(midPt - p_ViewRect.Height, 0)
            End If
            Dim hit As CHitResult = GetNodeHeaderHitAtDataPt(ptAt)

            If hit IsNot Nothing Then
                If hit.m_node IsNot Nothing Then
                    Dim beAt = 0
                    ' A hit on the face keeps the hit offset; a hit on any other part of the
                    ' header starts at offset 0.
                    If hit.m_NodeHitBit = ENodeHitBit.Face Then beAt = hit.m_beHit
                    natNew = New CAt(hit.m_node, beAt)

                End If
            End If
            ' With no node hit, the caret falls back to the end of the last visible descendant, or
            ' to the start of the first node.
            If natNew Is Nothing Then
                Dim nd As CNode = Nothing

                Dim be As Integer = 0
                If d = EVDirection.Down Then
                    nd = Me.Nodes.Item(Me.Nodes.Count - 1).p_nodeFurthestVisibleDescendant
                    be = nd.p_beFaceLast
                    natNew = New CAt(nd, be)

                Else
                    nd = Me.Nodes.Item(0)
                    be = 0

                    natNew = New CAt(nd, be)
                End If
            End If
        End If
        Select Case Me.GetSelectionType
            Case ESelType.Content
                If e.Shift Then
                    If natNew Is Nothing Then Exit Sub
                    ' The matching end is read before SetCharacterEntryLocation moves the caret,
                    ' because it compares the old caret place against the selection ends.
                    Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd()

                    Me.SetCharacterEntryLocation(natNew, ESetPermanentX.Yes)

                    Me.UpdateSelectionEndFromCaret(ai)
                Else
                    If natNew IsNot Nothing Then
                        ' A page move without Shift drops a content selection first, leaving a
                        ' plain caret.
                        Me.ClearSelection()
                        Me.SetCharacterEntryLocation(natNew, ESetPermanentX.Yes)
                    End If

                End If

            Case ESelType.Insertion
                If e.Shift Then
                    If natNew Is Nothing Then Exit Sub
                    Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd()
                    Me.SetCharacterEntryLocation(natNew, ESetPermanentX.Yes)

                    Me.UpdateSelectionEndFromCaret(ai)
                Else
                    If natNew IsNot Nothing Then
                        Me.SetCharacterEntryLocation(natNew, ESetPermanentX.Yes)
                    End If
                End If

            Case ESelType.Nodes
                ' A node selection pages through nodes instead of moving a caret.
                KeyUpDown_Nodes(e, d, EVAmount.Page)

        End Select

    End Sub

    Public Enum ESameList
        No
        Yes
    End Enum

    ''' <summary>
    ''' Returns Nothing for an empty tree and for any amount other than Line or Page. Line takes the
    ''' neighbour in direction d, or nd itself at an edge. Page mirrors KeyPageRelative from nd's
    ''' top. With ESameList.Yes, the hit test runs within nd's own rack.
    ''' </summary>
    Public Function GetNodeRelative(ByVal nd As CNode, ByVal d As EVDirection, ByVal a As EVAmount, ByVal SameList As ESameList) As CNode
        Dim nodeTry As CNode = Nothing
        If Me.Nodes.Count <= 0 Then Exit Function


        Select Case a

            Case EVAmount.Line
                nodeTry = nd.p_nodeRelative(d)
                If nodeTry Is Nothing Then nodeTry = nd

            Case EVAmount.Page
                Dim ptAt As Point = New Point(0, nd.p_scdTop)
                Dim midPt As Integer = ptAt.Y + CInt(nd.p_scFontHeight / 2)
                If d = EVDirection.Down Then
                    ptAt.Y = Math.Min(midPt + p_ViewRect.Height, m_sizeData.Height)
                Else
                    ptAt.Y = Math.Max(midPt - p_ViewRect.Height, 0)
                End If

                Dim hit As CHitResult
                If SameList = ESameList.No Then
                    hit = GetNodeHeaderHitAtDataPt(ptAt)
                Else
                    hit = nd.p_nodesParent.GetNodeHeaderHitFromDataPt(ptAt)
                End If
                If hit IsNot Nothing Then nodeTry = hit.m_node
                ' When nothing is hit, the result falls back to the last visible descendant or to
                ' the first root node, depending on direction.
                If nodeTry Is Nothing Then
                    If d = EVDirection.Down Then
                        nodeTry = Me.Nodes(Me.Nodes.Count - 1).p_nodeFurthestVisibleDescendant
                    Else
                        nodeTry = Me.Nodes(0)
                    End If
                End If
        End Select

        If SameList = ESameList.Yes Then
            If nodeTry Is Nothing = False Then
                'Check for consistency, or constrain to legality
                'look out for mixing virtuals with real in following code
                If nodeTry.p_nodesParent Is nd.p_nodesParent = False Then
                    If d = EVDirection.Down Then
                        nodeTry = nd.p_nodesParent.Item(nd.p_nodesParent.Count - 1)
                    Else
                        nodeTry = nd.p_nodesParent.Item(0)
                    End If
                End If
            End If
        End If
        Return nodeTry
    End Function

    Public Sub Cmd_Indent()
        ' Indent acts on the selected sibling notes and records the change.
        TabSelectedSiblingNotesWithRecord()
    End Sub

    Public Sub Cmd_Outdent()
        ' Outdent is the recorded reverse of Cmd_Indent.
        UnTabSelectedSiblingNotesWithRecord()
    End Sub
End Class
End Namespace
