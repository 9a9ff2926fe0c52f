Option Strict Off
Option Explicit On



Namespace NodeView
Partial Friend Class CTree
    Inherits CMargined
    Implements INodelistContainer

    Implements Cmds.ICmdHandler
    Implements Window.IWindowParent

#Region "node selection"

#End Region

#Region "Notelist Events"

#End Region

#Region "Record interfaces"

    ''' <summary>
    ''' Joins noteAt onto the end of the note above it as one undoable step. The first content list
    ''' of noteAt is merged into the first content list of noteAbove, noteAt's children are moved
    ''' under noteAbove, and noteAt is deleted. All three parts go into one CRecord_Complex, which
    ''' is applied through Redo and then handed to the record center.
    ''' </summary>
    Public Sub DeleteJoinWithNoteAboveAndRecord(ByVal noteAt As NoteTree.CNote, ByVal selrecBefore As CSelectionRecord_ExactAt)
        ' When p_noteAbove is Nothing, the whole body is skipped, so no content changes and no
        ' record is added.
        Dim noteAbove As NoteTree.CNote = noteAt.p_noteAbove
        Dim crecc As CRecord_Complex
        If noteAbove IsNot Nothing Then
            'if we have a preceeding sibling, remove first preceeding sibling and consolitate its content
            'Path of the parent we are deleting from without key
            Dim sPathSansKey As String = ""
            ' The parent's key serves as the record's path; a note with no parent leaves the path
            ' as an empty string.
            If noteAt.p_noteParent IsNot Nothing Then
                sPathSansKey = noteAt.p_noteParent.p_sKey
            End If

            'Content change record component
            Dim contentChange As New CContentChange
            ' Only index 0 of each note's m_zContentItems takes part in the merge.
            ' EEnsureAlleastOneBlock.Yes is passed so the merged list is built under that block
            ' rule.
            With contentChange
                .m_keyNoteTarget = noteAbove.p_sKey
                ' The old content is copied before Redo runs, so undo can restore noteAbove's text
                ' as it was before the join.
                .m_zOldContent = noteAbove.CopyContent()
                .m_zNewContent = MergeContentLists(noteAbove.m_zContentItems(0), noteAt.m_zContentItems(0), EEnsureAlleastOneBlock.Yes)
            End With 'contentchange

            'record deletion component
            Dim delet As CDeletion
            Dim zdeletions As New Collections.ObjectModel.Collection(Of CDeletion)
            ' The deletion entry holds noteAt itself. Its children are carried by the movers below
            ' rather than deleted with it.
            delet = New CDeletion(noteAt, EDeletionType.Delete)
            zdeletions.Add(delet)

            'mover componets to transfer children of node to be deleted
            Dim i As Integer = 0 'insert chilren on top of
            Dim zMovers As New Collections.ObjectModel.Collection(Of CMover)
            Dim notemove As NoteTree.CNote
            ' A childless noteAt leaves zMovers as an empty collection, not Nothing, and the
            ' record still receives it.
            For Each notemove In noteAt.Notes
                zMovers.Add(New CMover(notemove, noteAbove, i, CMover.EDelayFromIndex.Yes))
                i += 1
            Next

            'selection record - join point
            Dim selrecJoinPoint As New CSelectionRecord_ExactAt(noteAbove.p_sKey, noteAbove.p_exactLen - 1)

            'complex record
            crecc = New CRecord_Complex(Me, Me, sPathSansKey _
                                        , contentChange _
                                        , zMovers _
                                        , Nothing _
                                        , zdeletions _
                                        , selrecBefore _
                                        , selrecJoinPoint)
            ' The join-point selection is built from noteAbove.p_exactLen before Redo merges the
            ' content. It therefore marks where noteAbove's original content ended: a length of 6
            ' gives exact offset 5. The record is applied first and registered after, so the
            ' record center only receives actions that have already been carried out.
            crecc.Redo(central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(crecc)
        End If

    End Sub

    ''' <summary>
    ''' Merges note2nd's first content list into note1st's and deletes note2nd, recorded the same
    ''' way as the join above. There are no movers, so note2nd's children are not carried over. Both
    ''' callers in this class only call it when note2nd has no child notes.
    ''' </summary>
    Public Sub Merge2ndInto1stAndRecord(ByVal note1st As NoteTree.CNote, ByVal note2nd As NoteTree.CNote, ByVal selrecBefore As CSelectionRecord_ExactAt)
        Dim crecc As CRecord_Complex
        'if we have a preceeding sibling, remove first preceeding sibling and consolitate its content
        'Path of the parent we are deleting from without key
        Dim sPathSansKey As String = ""
        ' The path comes from note1st's parent, even though the deleted note is note2nd.
        If note1st.p_noteParent IsNot Nothing Then
            sPathSansKey = note1st.p_noteParent.p_sKey
        End If

        'Content change record component
        Dim contentChange As New CContentChange
        ' The content change targets note1st, and its old content is snapshotted before the merge
        ' is applied.
        With contentChange
            .m_keyNoteTarget = note1st.p_sKey
            .m_zOldContent = note1st.CopyContent()
            .m_zNewContent = MergeContentLists(note1st.m_zContentItems(0), note2nd.m_zContentItems(0), EEnsureAlleastOneBlock.Yes)
        End With 'contentchange

        'record deletion component
        Dim zdeletions As New Collections.ObjectModel.Collection(Of CDeletion)
        ' Only note2nd is deleted; note1st survives and holds the combined content.
        Dim delet = New CDeletion(note2nd, EDeletionType.Delete)
        zdeletions.Add(delet)

        'selection record - join point
        Dim selrecJoinPoint As New CSelectionRecord_ExactAt(note1st.p_sKey, note1st.p_exactLen - 1)

        'complex record
        crecc = New CRecord_Complex(Me, Me, sPathSansKey _
                                    , contentChange _
                                    , Nothing _
                                    , Nothing _
                                    , zdeletions _
                                    , selrecBefore _
                                    , selrecJoinPoint)
        ' Redo applies the merge and selects the join point, computed from note1st's length before
        ' the merge. The record is then added to the record center.
        crecc.Redo(central.ERecActions.UpdateAndSelect)
        m_RecordCenter.AddAction(crecc)

    End Sub

    ''' <summary>
    ''' Handles backspace. With no caret node nothing happens. At face offset 0 the caret's note is
    ''' joined with the one before it. Otherwise the face offset is converted to an exact offset
    ''' with BeToCe and passed to DeleteCharAtContentExactViaRecord as BckSpace, which removes the
    ''' position before it.
    ''' </summary>
    Public Sub DeleteCharBeforeCaretViaRecord()
        If p_nodeCaretAt IsNot Nothing Then
            ' A face (be) offset of 0 means the caret is at the start of the node's visible text.
            If p_beCaretOffset = 0 Then
                'if we are at the beginning of a note, and it has no children or is collapsed, then
                'remove it and paste its content at the end of the one before which also should be collapsed
                Dim esbn As ESoloBindingState = GetSelectionSoloCharacterization()
                ' In the PseudoInsertionAtSoloNode state, a backspace at the start of the node
                ' does nothing.
                If esbn <> ESoloBindingState.PseudoInsertionAtSoloNode Then
                    'we are not in solo and want to delete any thing special about our binding
                    Dim selrecBefore As New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey, 0)
                    ' Ensures the fallback join runs only when the simple merge was not taken.
                    Dim AtMergePoint As Boolean = False
                    ' The simple merge needs a childless caret note that is not first in its list.
                    ' Only then does p_nodePrevious exist to merge into. VB's And evaluates both
                    ' tests.
                    If p_nodeCaretAt.m_noteBoundTo.Notes.Count = 0 And p_nodeCaretAt.p_index > 0 Then
                        ' The previous node must be collapsed. When it is expanded, the code falls
                        ' back to DeleteJoinWithNoteAboveAndRecord, which also moves children.
                        If Not p_nodeCaretAt.p_nodePrevious.p_bIsExpanded Then
                            Merge2ndInto1stAndRecord(p_nodeCaretAt.p_nodePrevious.m_noteBoundTo _
                                            , p_nodeCaretAt.m_noteBoundTo _
                                            , selrecBefore)
                            AtMergePoint = True
                        End If
                    End If
                    ' The fallback also covers the first note in a list and a note with children.
                    ' If p_noteAbove is Nothing there, that method records nothing.
                    If Not AtMergePoint Then
                        'Delete the current note and record
                        Me.DeleteJoinWithNoteAboveAndRecord(p_nodeCaretAt.m_noteBoundTo, selrecBefore)
                    End If
                End If
            Else
                'handle case in solo and general case
                DeleteCharAtContentExactViaRecord( _
                                                  p_nodeCaretAt.m_noteBoundTo, _
                                                   p_nodeCaretAt.BeToCe(p_beCaretOffset, Nothing, 0, 0), _
                                                   CTree.EDelType.BckSpace)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Looks up the solo root by p_skeySoleReqiredNode only while solo bound. Otherwise it returns
    ''' Nothing, and callers test for Nothing before using the result.
    ''' </summary>
    Public Function GetSoloBoundRootNote() As NoteTree.CNote
        If p_bIsSoloBound Then
            Return m_NoteSource.FindNoteFromKey(p_skeySoleReqiredNode)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Handles the delete key. At the last face position of the caret node, the note below is
    ''' pulled up into it. Elsewhere the next deletable exact position is deleted.
    ''' </summary>
    Public Sub DeleteCharAfterCaretViaRecord()
        Dim nodeAt As CNode
        nodeAt = p_nodeCaretAt
        If nodeAt IsNot Nothing Then
            ' p_beFaceLast marks the end of the node's visible text, so this branch runs only at
            ' the end of the note.
            If p_beCaretOffset = nodeAt.p_beFaceLast Then
                ' Starts as allowed; only the solo check below can forbid pulling up the next
                ' note.
                Dim CanDeletePostWithNotePostConsolidation As Boolean = True
                'if we are at the end of a note, and it is collapsed, then
                'remove it and paste it at the end of the one it appends to which also should be collapsed
                'cannot delete past last note in solo
                If p_bIsSoloBound Then
                    Dim noteAt As NoteTree.CNote = p_nodeCaretAt.m_noteBoundTo
                    Dim note As NoteTree.CNote = GetSoloBoundRootNote()
                    If note IsNot Nothing Then
                        ' In solo mode, deletion past the end is refused when the caret note is
                        ' the solo root's furthest descendant. If the root lookup returns Nothing,
                        ' the default stays True.
                        CanDeletePostWithNotePostConsolidation = noteAt IsNot note.GetFurthestDescendant()
                    End If
                End If


                If CanDeletePostWithNotePostConsolidation Then
                    ' If p_noteBelow is Nothing, there is nothing to pull up and the key does
                    ' nothing.
                    Dim notePostToDeleteOrConsolidate As NoteTree.CNote = p_nodeCaretAt.m_noteBoundTo.p_noteBelow()
                    If notePostToDeleteOrConsolidate IsNot Nothing Then
                        'find caret character exact location before hand
                        Dim selrecBefore As New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey _
                                                    , p_nodeCaretAt.m_noteBoundTo.p_exactLen - 1)
                        'bring up the note below into the caret's node
                        'if note below has no children also merge its data into the caret node
                        Dim AtMergePoint As Boolean = False
                        ' The merge needs a next node, a collapsed caret node, and a childless
                        ' note in the next node. And combines the first two tests, and AndAlso
                        ' then reads the child count only when that combined result is True, so
                        ' nodeMerge is never dereferenced when it is Nothing. The merge uses the
                        ' next node, while the fallback joins the note returned by p_noteBelow
                        ' into its own note above.
                        Dim nodeMerge As CNode = p_nodeCaretAt.p_nodeNext()
                        If nodeMerge IsNot Nothing And Not (p_nodeCaretAt.p_bIsExpanded) AndAlso
                                nodeMerge.m_noteBoundTo.Notes.Count = 0 Then
                            Merge2ndInto1stAndRecord(p_nodeCaretAt.m_noteBoundTo _
                                                     , nodeMerge.m_noteBoundTo _
                                                     , selrecBefore)

                            ' Records that the merge was done, so the join with the note below is
                            ' skipped.
                            AtMergePoint = True
                        End If
                        If Not AtMergePoint Then
                            'Delete the note below current note and record
                            Me.DeleteJoinWithNoteAboveAndRecord(notePostToDeleteOrConsolidate, selrecBefore)
                        End If
                    End If
                End If
            Else
                'in general case delete the character after the caret
                Dim noteDel As NoteTree.CNote, be As Integer, ce As Integer
                ' The note is taken from the caret node, so the later selection records, which use
                ' p_nodeCaretAt, refer to the same note.
                noteDel = nodeAt.m_noteBoundTo
                ' The face offset of the caret is the starting point, converted to an exact offset
                ' next.
                be = Me.p_beCaretOffset
                'skip ahead if nessassary to character not hidden by solo that is free to delete
                ce = Me.p_nodeCaretAt.BeToCe(be, Nothing, 0, 0)
                ' Moves forward past positions that IsContentExactAtObject rejects, stopping at
                ' p_exactLen - 2. With p_exactLen of 10, the scan ends at ce 8 at the latest, so
                ' an all-hidden tail still yields a position in range.
                While Not noteDel.IsContentExactAtObject(ce) And ce < noteDel.p_exactLen - 2
                    ce = ce + 1
                End While
                ' Del deletes at ce itself rather than the position before it.
                DeleteCharAtContentExactViaRecord(noteDel, ce, CTree.EDelType.Del)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes one exact position from noteAt's first content list directly through DeleteObject.
    ''' Copies of the content before and after are stored in a CContentChange, and the record is
    ''' added without calling Redo, because the change is already applied. The selection records and
    ''' caret update use p_nodeCaretAt, so the caller must pass the caret's own note, as both
    ''' callers here do.
    ''' </summary>
    Public Sub DeleteCharAtContentExactViaRecord(ByVal noteAt As NoteTree.CNote, ByVal ceBefore As Integer, ByVal DelType As CTree.EDelType)
        Dim ceAfter As Integer, crecc As CRecord_Complex, be As Integer
        Dim contentChange As CContentChange, selrecBefore As ISelectionRecord, selrecAfter As ISelectionRecord

        'get copies of content before deleting
        Dim contentOld As Collections.ObjectModel.Collection(Of NoteTree.IContent) = NoteTree.ModNotes.CopyContentList(noteAt.m_zContentItems(0))

        'record deletion component
        Dim zdeletions As New Collections.ObjectModel.Collection(Of CDeletion)

        'determine exact deletion
        Dim ceToDelete As Integer = ceBefore
        ' For backspace, the target is the position before ceBefore, moved further back past
        ' positions IsContentExactAtObject rejects, but never below 0. With ceBefore at 5 and
        ' positions 4 and 3 rejected, position 2 is deleted.
        If DelType = CTree.EDelType.BckSpace Then
            ' Position 0 has nothing before it, so the method leaves without changing content or
            ' adding a record.
            If ceToDelete > 0 Then
                ceToDelete -= 1
                'deal with teh situation when we have negative indeces (hidden objects)
                While Not (noteAt.IsContentExactAtObject(ceToDelete)) And ceToDelete > 0
                    'seek forward to first face char we can delete
                    ceToDelete -= 1
                End While
            Else
                Stop
                Exit Sub
            End If
        End If

        'remove current exact character
        noteAt.DeleteObject(ceToDelete)

        'get copy of content after deleting
        Dim contentNew As Collections.ObjectModel.Collection(Of NoteTree.IContent) = NoteTree.ModNotes.CopyContentList(noteAt.m_zContentItems(0))

        ' The old snapshot is taken before DeleteObject and the new one after it, so undo and redo
        ' can swap whole content lists instead of replaying the single deletion.
        contentChange = New CContentChange
        With contentChange
            .m_zNewContent = contentNew
            .m_zOldContent = contentOld
            .m_keyNoteTarget = noteAt.p_sKey
        End With

        'selection records
        selrecBefore = New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey _
                                                    , ceBefore)
        ' After deletion, the caret sits where the removed object was. A backspace from exact
        ' offset 5 ends at 4.
        selrecAfter = New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey _
                                                   , ceToDelete)

        'complex record
        crecc = New CRecord_Complex(Me, Me, "" _
                                    , contentChange _
                                    , Nothing _
                                    , Nothing _
                                    , Nothing _
                                    , selrecBefore _
                                    , selrecAfter)

        'Set the caret to the be offset after deletion
        If p_nodeCaretAt IsNot Nothing Then
            ' The caret node's header is reformatted and resizes are propagated before the caret
            ' is moved.
            p_nodeCaretAt.ReformatHeader_PropogateResizes_AndInvalidate()
        End If

        ' The exact offset is converted back to a face offset, because SetCharacterEntryLocation
        ' takes a face position within the node.
        be = p_nodeCaretAt.CeToBe(ceToDelete)
        SetCharacterEntryLocation(New CAt(p_nodeCaretAt, be))

        'Add a complex record to record center
        m_RecordCenter.AddAction(crecc)

    End Sub

#End Region

    ''' <summary>
    ''' Returns Nothing both when there is no caret object and when the caret has no node.
    ''' </summary>
    Public ReadOnly Property p_nodeCaretAt As CNode
        Get
            If m_natCaret IsNot Nothing Then
                If m_natCaret.m_nodeAt IsNot Nothing Then
                    Return m_natCaret.m_nodeAt
                End If
                Return Nothing
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when there is no caret, without checking whether the caret has a node.
    ''' </summary>
    Public ReadOnly Property p_ceCaretOffset As Integer
        Get
            If m_natCaret IsNot Nothing Then
                Return m_natCaret.m_ceAt
            Else
                Return 0
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when either the caret or its node is missing, so 0 is ambiguous with the start of
    ''' a note. Callers test p_nodeCaretAt first.
    ''' </summary>
    Public ReadOnly Property p_beCaretOffset As Integer
        Get
            If m_natCaret IsNot Nothing Then
                If m_natCaret.m_nodeAt IsNot Nothing Then
                    Return m_natCaret.m_beAt
                End If
                Return 0
            Else
                Return 0
            End If
        End Get
    End Property


    ''' <summary>
    ''' Forwards the navigation to listeners of Event_EditNavigation, with this tree as the sender.
    ''' </summary>
    Public Overloads Sub OnEditNavigation(e As Navigate.CEventArgs_Navigate)
        RaiseEvent Event_EditNavigation(Me, e)
    End Sub


#Region "command accessors"
#End Region

#Region "Keyboard Navigation Methods"

    ''' <summary>
    ''' Callback type that receives the navigation event built by StandardCmdKeyNavigation.
    ''' </summary>
    Delegate Sub deligateOnNavigate(ByVal e As Navigate.CEventArgs_Navigate)
    ''' <summary>
    ''' Wraps any navigation other than None in event args tagged as coming from the edit control,
    ''' and passes them to OnNavigate. Returns True then, so the caller treats the key as handled;
    ''' None returns False with no callback.
    ''' </summary>
    Friend Function StandardCmdKeyNavigation(nav As Navigate.Navigation, OnNavigate As deligateOnNavigate) As Boolean

        If nav.m_NavType <> Navigate.ENavType.None Then
            OnNavigate(New Navigate.CEventArgs_Navigate(nav, Navigate.ENavSource.EditControl))
            Return True
        End If
        Return False
    End Function


#End Region


#Region "Rendering"


    ''' <summary>
    ''' The setter is private and fires Event_VisibleRectangleChanged only when the rectangle
    ''' actually differs, so assigning the same value raises nothing.
    ''' </summary>
    Friend Property p_rectVisible() As Rectangle
        Get
            Return m_rectVisible
        End Get
        Private Set(ByVal value As Rectangle)
            If (m_rectVisible <> value) Then
                m_rectVisible = value
                Me.Event_VisibleRectangleChanged()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Overridable hook with no body here; derived views can react to a new visible rectangle.
    ''' </summary>
    Public Overridable Sub Event_VisibleRectangleChanged()

    End Sub


    Public Property HideSelection() As Boolean
        Get
            Return m_bHideSelection
        End Get
        Set(ByVal value As Boolean)
            m_bHideSelection = value
        End Set
    End Property

    Public Function GetSelectedRgn() As Region
        If m_Selection IsNot Nothing Then
            If m_Selection.m_selectionType <> ESelectionType.Content Then

            End If
        End If
        Return New Region
    End Function

#End Region

#Region "Keyboard Navigation Commands"


#End Region

#Region "Command Interface Core"

    ''' <summary>
    ''' The manager is looked up by name in the repository on every access rather than cached.
    ''' </summary>
    Public ReadOnly Property p_cmEdit() As Cmds.CCmdManager
        Get
            Return m_CmdManager_Repository.GetCmdManager("Edit")
        End Get
    End Property

    Public ReadOnly Property p_cmInsert As Cmds.CCmdManager
        Get
            Return m_CmdManager_Repository.GetCmdManager("Insert")
        End Get
    End Property

    Public ReadOnly Property p_cmSelection As Cmds.CCmdManager
        Get
            Return m_CmdManager_Repository.GetCmdManager("Selection")
        End Get
    End Property

    ''' <summary>
    ''' Enables the Edit, Insert and Selection managers with this tree as the handler, then calls
    ''' ReviewCmdEnablings so the command states match the tree.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        m_CmdManager_Repository.EnableCmdManager("Edit", Me)
        m_CmdManager_Repository.EnableCmdManager("Insert", Me)
        m_CmdManager_Repository.EnableCmdManager("Selection", Me)
        ReviewCmdEnablings()
    End Sub

    ''' <summary>
    ''' Disables the same three manager names that OnGotFocus enabled, passing this tree so the
    ''' repository can match the handler.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        m_CmdManager_Repository.DisableCmdManager("Edit", Me)
        m_CmdManager_Repository.DisableCmdManager("Insert", Me)
        m_CmdManager_Repository.DisableCmdManager("Selection", Me)

    End Sub

#End Region

#Region "coordinate Navigation"
    ''' <summary>
    ''' Adds the data offset's Y to a data-space Y. With an offset Y of -40, a data Y of 100 becomes
    ''' 60.
    ''' </summary>
    Public Function DyToCy(ByVal dy As Integer) As Integer
        Return dy + Me.m_ptDataOffset.Y
    End Function
    ''' <summary>
    ''' Point is a structure passed ByVal, so Offset changes only the local copy that is returned.
    ''' </summary>
    Public Function DptToCpt(ByVal dPt As Point) As Point
        dPt.Offset(Me.m_ptDataOffset)
        Return dPt
    End Function
    ''' <summary>
    ''' Only the location is shifted by the data offset; width and height are kept.
    ''' </summary>
    Public Function DrectToCrect(ByVal dRect As Rectangle) As Rectangle
        Return New Rectangle(dRect.X + Me.m_ptDataOffset.X, dRect.Y + Me.m_ptDataOffset.Y, dRect.Width, dRect.Height)
    End Function
#End Region

#Region "Navigation Methods"

    ''' <summary>
    ''' Only Nd reads the first node; the other listed types have no action here. Types not listed
    ''' go to OnUnusedNodeNavigation.
    ''' </summary>
    Private Sub Act_Navigate(ByVal e As Navigate.CEventArgs_Navigate)
        Select Case e.m_NavType
            Case Navigate.ENavType.Right
            Case Navigate.ENavType.Left
            Case Navigate.ENavType.Up
            Case Navigate.ENavType.Down
            Case Navigate.ENavType.Ret
            Case Navigate.ENavType.PgUp
            Case Navigate.ENavType.PgDown
            Case Navigate.ENavType.Home
            Case Navigate.ENavType.Nd
                Dim node As CNode = Me.Nodes.Item(0)
                If node IsNot Nothing Then
                End If
            Case Else
                Me.OnUnusedNodeNavigation(e)
        End Select
    End Sub

    ''' <summary>
    ''' Returns False for every key without calling the base, so no key is treated as a command key
    ''' here and normal message processing continues.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return False
    End Function
#End Region

#Region "Interface to Cmds.ICMdListener and Centeral"


    ''' <summary>
    ''' Invalidates only the node's whole-node rectangle instead of repainting the control.
    ''' </summary>
    Friend Sub Event_NodeRenderIsInvallid(ByVal node As CNode)
        Invalidate(node.p_scdRectWholeNode)
    End Sub

    ''' <summary>
    ''' Exposes the data offset that the coordinate conversions in this class add or subtract.
    ''' </summary>
    Public ReadOnly Property p_ptDTL() As Point
        Get
            Return m_ptDataOffset
        End Get
    End Property

#End Region

#Region "Noteview Interface"

    ''' <summary>
    ''' Resolves the endpoint to a node in this tree and does nothing when no node is found.
    ''' </summary>
    Public Sub EnsureNodeVisible(ByVal ep As CEndPoint)
        Dim node As CNode = ep.GetNodeAt(Me)
        If node IsNot Nothing Then
            EnsureNodeVisible(node)
        End If
    End Sub
    ''' <summary>
    ''' A key not found in this tree is ignored silently.
    ''' </summary>
    Public Sub EnsureNodeVisible(ByVal sKeyNode As String)
        Dim node As CNode = Me.FindNodeFromKey(sKeyNode)
        If node IsNot Nothing Then
            EnsureNodeVisible(node)
        End If
    End Sub

    ''' <summary>
    ''' Expands every ancestor with Application as the action source, so the node is laid out, then
    ''' scrolls vertically only. If the vertical scroll bar is hidden, no scrolling is done.
    ''' </summary>
    Public Sub EnsureNodeVisible(ByVal node As CNode)
        If node IsNot Nothing Then
            Dim sc_top, sc_bottom As Integer

            Dim nodeAt As CNode
            nodeAt = node.p_nodeParent
            While nodeAt IsNot Nothing
                nodeAt.Expand(Navigate.EActionSource.Application)
                nodeAt = nodeAt.p_nodeParent
            End While


            'scroll to keep node visible
            sc_top = node.p_scsTop
            ' The bottom is the bottom of the node's header, not of its expanded children.
            sc_bottom = sc_top + node.p_scHeadHeight()

            'if the bottom of node is below the y window portion, the 
            'increase the offset so that the bottom appears at bottom (if possible)
            Dim ViewportHeight As Integer = p_VGap
            ' A visible horizontal scroll bar takes its height away from the usable viewport.
            If Me.c_hscroll.Visible Then
                ViewportHeight -= Me.c_hscroll.Height
            End If
            If m_bVscrollVisible Then

                'if the header is taller than the viewport, then put the row with the cursor at 1/3 of the viewport height
                Dim bEnlargeNodeExceedsView As Boolean = node.p_scHeadHeight > ViewportHeight
                If bEnlargeNodeExceedsView Then
                    ' Context is 100 pixels, or half the viewport when the viewport is under 150.
                    ' A viewport of 120 gives 60.
                    Dim iScrollContext = 100
                    If iScrollContext > ViewportHeight - 50 Then
                        iScrollContext = CType((ViewportHeight / 2), Integer)
                    End If
                    ' Scrolling happens only when the top lies beyond 50 pixels above the
                    ' viewport's bottom or above the top edge. The scroll value is clamped at 0.
                    If sc_top > ViewportHeight - 50 Or sc_top < Me.p_TopEdge Then
                        Dim yDesired As Integer = -Me.m_ptDataOffset.Y + sc_top - iScrollContext
                        If yDesired < 0 Then yDesired = 0
                        Me.c_vscroll.Value = yDesired
                    End If

                Else

                    'Else NodeFits

                    If sc_top < 0 Then
                        ' Scrolls so the header's top meets the viewport's top. With an offset Y
                        ' of -200 and a top of -30, the value becomes 170.
                        Me.c_vscroll.Value = -Me.m_ptDataOffset.Y + sc_top
                    ElseIf sc_bottom > ViewportHeight Then
                        ' Scrolls so the header's bottom meets the viewport's bottom. With an
                        ' offset Y of -200, a bottom of 450 and a viewport of 400, the value
                        ' becomes 250.
                        Me.c_vscroll.Value = -Me.m_ptDataOffset.Y + sc_bottom - ViewportHeight
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts a data rectangle to screen space by adding the data offset, then reuses the
    ''' screen-space check.
    ''' </summary>
    Public Sub EnsureScdRectVisible(ByVal dR As Rectangle)
        Dim R As Rectangle = dR
        R.Offset(Me.m_ptDataOffset)
        EnsureScsRectVisible(R)
    End Sub

    ''' <summary>
    ''' Takes the rectangle back to data space, then picks a scroll value. Integer.MinValue marks
    ''' "no scroll needed". A rectangle above the view scrolls to its data top. One below the view
    ''' puts its bottom at the view's bottom: a view height of 300, a rectangle at Y 280 with height
    ''' 40, and an offset Y of -100 give 380 - 260 = 120.
    ''' </summary>
    Public Sub EnsureScsRectVisible(ByVal scsR As Rectangle)
        If m_bVscrollVisible Then
            Dim offsetRectXY As Rectangle = scsR
            offsetRectXY.X -= Me.m_ptDataOffset.X
            offsetRectXY.Y -= Me.m_ptDataOffset.Y

            Dim ViewportHeight As Integer

            ViewportHeight = p_ViewRect.Height

            Dim iDesVScrollVal As Integer = Integer.MinValue


            If scsR.Top < 0 Then
                iDesVScrollVal = offsetRectXY.Top
            ElseIf scsR.Bottom > ViewportHeight Then
                iDesVScrollVal = offsetRectXY.Top - (p_ViewRect.Height - offsetRectXY.Height)
            End If

            If iDesVScrollVal <> Integer.MinValue Then
                SetVScrollValue(iDesVScrollVal)
            End If
        End If

    End Sub


    Public Sub SetVScrollValue(ByVal iValue As Integer)
        ' Clamps the value into Minimum through Maximum - LargeChange, and the Minimum test is
        ' applied last so it wins. With Minimum 0, Maximum 1000 and LargeChange 200, 900 becomes
        ' 800 and -5 becomes 0.
        c_vscroll.Value = Math.Max(Math.Min(iValue, c_vscroll.Maximum - c_vscroll.LargeChange), c_vscroll.Minimum)
    End Sub

    Public m_bShowLines As Boolean = True
    Public Property p_bShowLines() As Boolean
        Get
            Return m_bShowLines
        End Get
        Set(ByVal bNew As Boolean)
            m_bShowLines = bNew
        End Set
    End Property

    ''' <summary>
    ''' Reads through p_imglistUser but writes the field directly.
    ''' </summary>
    Public Property p_ImageList() As ImageList
        Get
            Return p_imglistUser
        End Get
        Set(ByVal ImgListNew As ImageList)
            Me.m_imglistUser = ImgListNew
        End Set
    End Property

    ''' <summary>
    ''' The top-level rack of nodes that rendering, hit tests and the navigation code start from.
    ''' </summary>
    Public ReadOnly Property Nodes() As CRackOfNodes
        Get
            Return m_zNodes
        End Get
    End Property

#End Region

#Region "Centeral Event Delegates"
    'Events that we need to hook

    '   deligate beith may be called by model
    'm_RecordCenter.Event_FocusedNoteChanged

    '       Subroutine is not called by view
    Friend Sub Event_TextChanged(ByVal node As CNode)

    End Sub
    '       Subroutine is not called by view
    Friend Sub Event_NodeTreeChangedSize()

    End Sub

#End Region

#Region "Suspend Updates"

    ''' <summary>
    ''' Returns the suspender's token, which must be passed back to ResumeDisplayUpdates.
    ''' </summary>
    Friend Function SuspendDisplayUpdates() As Integer
        Return m_suspender.Suspend()
    End Function
    ''' <summary>
    ''' Hands the token and the resume policy to the suspender; IfMissed is the default policy.
    ''' </summary>
    Friend Function ResumeDisplayUpdates(ByVal isl As Integer, Optional ByVal ResumeAtZeroPolicy As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed) As Integer
        m_suspender.Resumme(isl, ResumeAtZeroPolicy)
    End Function

#End Region

#Region "Node Editing"
    Public ReadOnly Property p_nodeEdit() As CNode
        Get
            Return Nothing
        End Get
    End Property

    Friend Sub StartEdit()

    End Sub

    Friend Sub EndEdit()

    End Sub

#End Region

    'Do suspended action is to reformat the nodeview and redraw it
    Private Sub m_suspender_Event_DoSuspendedAction(ByVal sender As Object, ByVal e As EventArgs) Handles m_suspender.Event_DoSuspendedAction
        ' Runs when the suspender raises its deferred action. It reformats the whole view and then
        ' invalidates, so layout is current before the repaint.
        Me.Reformat()
        Invalidate()
    End Sub


    'when the window is being updated and the view needs to be updated, set this to True
    Public Property p_bUpdateMissed() As Boolean
        Get
            ' Set by UpdateIfNotSuspended when an update arrives during suspension, so the
            ' suspender knows one was skipped.
            Return m_suspender.p_bMissed
        End Get
        Set(ByVal bNew As Boolean)
            m_suspender.p_bMissed = bNew
        End Set
    End Property

    Private ReadOnly Property p_bUpdateSuspended() As Boolean
        Get
            ' True while the suspender holds an open suspension.
            Return m_suspender.p_bSuspended
        End Get
    End Property

#Region "Zoom Support and Font Support"

    ''' <summary>
    ''' Drops the cached fonts and recomputes the pixel font size before reformatting. Refresh then
    ''' repaints at once rather than waiting for a later paint.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
        MyBase.OnFontChanged(e)
        m_zFonts = New Collection
        RedoFontRelatedSizes()
        Reformat()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Font.Height is the line spacing in pixels for the control's font.
    ''' </summary>
    Public Sub RedoFontRelatedSizes()
        'Get font height using GDI+
        m_pixelFontSize = Me.Font.Height
    End Sub


    ''' <summary>
    ''' Changes the scale by iDelta, clamps it to k_iScaleMin through k_iScaleMax, and then
    ''' reformats, keeps the caret visible and repaints, in that order.
    ''' </summary>
    Public Sub Cmd_Zoom(ByVal iDelta As Integer)


        ' OR sets the Zoom bit in the global feature flags; repeated zooms leave it set.
        RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.Zoom
        ' The scale is clamped after the change, so a large delta lands on the limit instead of
        ' being rejected.
        m_iScale += iDelta

        If m_iScale < general.modGeneral.k_iScaleMin Then m_iScale = general.modGeneral.k_iScaleMin
        If (m_iScale > general.modGeneral.k_iScaleMax) Then
            m_iScale = general.modGeneral.k_iScaleMax
        End If
        Me.Reformat()
        Me.EnsureCaretVisible()
        Me.Invalidate()

    End Sub

    ''' <summary>
    ''' With Ctrl held, the wheel zooms; otherwise it scrolls by SmallChange per notch, and a
    ''' positive delta scrolls up. The conversion of Delta / 120 uses VB's round-half-to-even, so a
    ''' delta of 60 gives 0 and a delta of 180 gives 2.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseWheel(e)

        ' Under Option Strict Off, the masked key value is treated as True whenever Ctrl is in the
        ' mask.
        If (Control.ModifierKeys And Keys.Control) Then
            Cmd_Zoom((CType((e.Delta / 120), Integer)))
        Else
            If Me.p_bVScrollVisible Then
                ApplyPossibleVScrollDelta(-(CType(e.Delta / 120, Integer)) * c_vscroll.SmallChange)
            End If
        End If

    End Sub
    ''' <summary>
    ''' Goes through SetVScrollValue so the result stays within the scroll bar's range.
    ''' </summary>
    Public Sub ApplyPossibleVScrollDelta(ByVal iDelta As Integer)
        SetVScrollValue(c_vscroll.Value + iDelta)
    End Sub

    'new implementation for unifying contextmenu statements accross windows
    Friend Overridable Property p_ContextMenuStrip() As Cmds.CContextMenuStrip
        Get
            ' Returns the menu only when it is a CContextMenuStrip. The setter does not assign
            ' ContextMenuStrip directly; it calls SetRef on the new strip or SetCmsToNothing when
            ' clearing.
            If Me.ContextMenuStrip IsNot Nothing _
                      AndAlso general.modGeneral.IsType(Me.ContextMenuStrip, GetType(Cmds.CContextMenuStrip)) Then
                Return CType(Me.ContextMenuStrip, Cmds.CContextMenuStrip)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Cmds.CContextMenuStrip)
            If value IsNot Nothing Then
                value.SetRef(Me)
            Else
                Cmds.modToolStripManagement.SetCmsToNothing(Me)
            End If
        End Set
    End Property


#Region "Autoscroll support"
    Private WithEvents c_timerScroll As Timer
    ''' <summary>
    ''' While the mouse is above or below the view, scrolls by one SmallChange per 50 pixels of
    ''' distance, rounded half-to-even. A mouse Y of -120 gives -2 steps, and a mouse 25 pixels
    ''' below gives none. After scrolling, the last mouse position is replayed through DoOnMouseMove
    ''' with the current buttons, so a drag selection follows the scroll.
    ''' </summary>
    Public Sub TimerScroll()
        If p_bVScrollVisible Then
            Dim iDeltaScroll As Integer = 0
            If m_scMouseLastAt.Y < 0 Then
                iDeltaScroll = (CType(m_scMouseLastAt.Y / 50, Integer)) * c_vscroll.SmallChange
            ElseIf m_scMouseLastAt.Y > p_ViewRect.Height Then
                iDeltaScroll = (CType((m_scMouseLastAt.Y - p_ViewRect.Height) / 50, Integer)) * c_vscroll.SmallChange
            End If
            If iDeltaScroll <> 0 Then
                ApplyPossibleVScrollDelta(iDeltaScroll)
                DoOnMouseMove(m_scMouseLastAt, Control.MouseButtons())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Each tick of the autoscroll timer passed into the constructor drives one TimerScroll step.
    ''' </summary>
    Private Sub c_timerAutoScroll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_timerAutoScroll.Tick
        TimerScroll()
    End Sub

    'New re-entrant interface for Autoscroll timer
    Public Sub EnsureAutoScroll()
        ' Enabling only when off lets nested callers call this repeatedly while a single timer
        ' keeps running.
        If Not c_timerAutoScroll.Enabled Then
            'to have only one timer running as things nest
            c_timerAutoScroll.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Stops the timer regardless of how many times EnsureAutoScroll was called.
    ''' </summary>
    Public Sub EndAutoScroll()
        c_timerAutoScroll.Enabled = False
    End Sub


#End Region 'autoscrollsupport

#End Region 'Zoomsupport

#Region "Capture Mode"
    ''' <summary>
    ''' Captures the mouse and remembers which child window owns the capture.
    ''' </summary>
    Public Sub SetCaptureWindow(ByVal w As Window.CWindow)
        Capture = True
        m_wCaptured = w
    End Sub
    Public Sub ClearCaptureWindow(ByVal w As Window.CWindow)
        ' Only the window that took the capture can release it; a call from any other window is
        ' ignored.
        If m_wCaptured Is w Then
            Capture = False
            m_wCaptured = Nothing
        End If
    End Sub
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates the scroll bars, suspender, font cache and drawing brushes and pens. It stores the
    ''' shared registry, temp store, command repository and record center, and attaches the
    ''' autoscroll timer supplied by the caller. Font sizes are computed before the node rack is
    ''' created.
    ''' </summary>
    Public Sub New(ByVal imglistUser As ImageList _
                   , ByVal RecordCenter As central.CRecordCenter _
                   , ByVal cmr As Cmds.CCmdManager_Repository _
                   , ByVal TimerScroll As Timer _
                   , ByVal registry As RegVerLib.TRegAccess(Of ERegValues) _
                   , ByVal Tempstore As management.CTempStore)


        Me.m_registry = registry
        Me.c_vscroll = New VScrollBar
        Me.c_hscroll = New HScrollBar
        Me.m_suspender = New CSuspender
        Me.m_zFonts = New Collection
        m_brushFore_UnSelected = New SolidBrush(Color.Black)
        m_brushFore_Selected = New SolidBrush(Color.White)
        m_brushFore_SelectedOff = New SolidBrush(Color.Black)
        m_brushLabel_UnSelected = New SolidBrush(Color.DimGray)
        m_brushLabel_Selected = New SolidBrush(Color.White)
        m_brushLabel_SelectedOff = New SolidBrush(Color.Black)
        m_brushBack_UnSelected = New SolidBrush(Color.White)
        m_brushBack_Selected = New SolidBrush(Color.RoyalBlue)
        m_brushBack_SelectedOff = New SolidBrush(Color.LightBlue)
        m_penFore_UnSelectedOccupied = New Pen(Color.RoyalBlue)
        m_penFore_UnSelected = New Pen(Color.Gray)
        m_penFore_Selected = New Pen(Color.White)
        m_penFore_SelectedOff = New Pen(Color.Black)
        m_penDarkFore_UnSelected = New Pen(Color.Black)
        m_penDashed = New Pen(Color.Gray)
        m_MyInvalidateDelegate = AddressOf MyInvalidate
        Me.m_TempStore = Tempstore
        Me.AllowDrop = True
        ' The timer comes from the caller, and its Tick event is handled here through
        ' c_timerAutoScroll.
        Me.c_timerAutoScroll = TimerScroll

        Me.m_CmdManager_Repository = cmr

        ' Assigned through the property so the shared tree-view menu gets SetRef with this tree.
        Me.p_ContextMenuStrip = Cmds.modToolStripManagement.g_contextmenustripTreeView
        Me.m_RecordCenter = RecordCenter

        Me.BackColor = Color.White
        ' Double buffering with user painting and all painting in WM_PAINT lets Draw render every
        ' frame.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)

        ' The scroll bars are child controls of the tree.
        Me.Controls.Add(Me.c_vscroll)
        Me.Controls.Add(Me.c_hscroll)

        ' Must run before layout code reads m_pixelFontSize.
        Me.RedoFontRelatedSizes() 'intialize lineheight ect

        Me.m_imglistUser = imglistUser
        ' The node rack receives this tree as its owner.
        Me.m_zNodes = New CRackOfNodes(Me)

        Me.Width = 150
    End Sub

#End Region


    Public ReadOnly Property p_imglistUser As ImageList
        Get
            Return m_imglistUser
        End Get
    End Property


#Region "Draw Methods"
    ''' <summary>
    ''' Drawing order: base drawing, the logo, the solo marker line above, the nodes under the clip,
    ''' the clip restored, the solo line below, and then the overlays (mouse captor cursor, caret,
    ''' drag indicator and sponsor window) on top.
    ''' </summary>
    Friend Overrides Sub Draw(ByVal g As Graphics)
        MyBase.Draw(g)

        Dim imgLogo As Image

        ' The original clip is kept so it can be restored before the overlays are drawn.
        Dim xRegOriginal As Region = g.Clip
        Dim xReg As Region = g.Clip
        Dim rectVisual As New Rectangle(p_LeftEdge, p_TopEdge, p_HGap, p_VGap)
        xReg.Intersect(rectVisual)

        Dim selectionTraverse As CSelectionTraverse = Nothing
        If m_Selection IsNot Nothing Then
            ' A selection traverse is built only when a selection exists; otherwise the render
            ' info gets Nothing.
            selectionTraverse = New CSelectionTraverse(m_Selection)
        End If

        imgLogo = My.Resources.VertSponsor
        ' The logo is drawn at the left with its bottom at the bottom of the view rectangle.
        g.DrawImage(imgLogo, 0, p_ViewRect.Height - imgLogo.Height)

        Dim ri As New CRenderInfo(g, selectionTraverse, m_RenderDest)
        ri.m_iNetScale = m_iScale
        ri.m_BackgroundStatus = EBackgroundStatus.Empty
        ri.m_bAllContentHeighlighted = False
        ri.m_PostSelection = EPostSelection.No
        ri.m_bShowExpanders = m_bShowExpanders

        ' When the caret node is top level, the render info marks the sub list as occupied.
        If p_nodeCaretAt IsNot Nothing Then If p_nodeCaretAt.p_nodeParent Is Nothing Then ri.m_SubListOccupied = general.EOccupiedList.Yes

        Dim iBottomSolidLine As Integer
        If p_bIsSoloBound Then
            ' In solo mode, a 100-pixel light blue line is drawn 5 pixels below the data origin,
            ' and a matching one 5 pixels below the nodes' bottom after rendering.
            iBottomSolidLine = m_ptDataOffset.Y + 5
            g.DrawLine(Pens.LightBlue, 0, iBottomSolidLine, 100, iBottomSolidLine)
        End If
        Nodes.Render(ri)

        ' Restoring the clip lets the overlays draw outside the node area.
        g.Clip = xRegOriginal

        If p_bIsSoloBound Then
            iBottomSolidLine = Me.Nodes.p_dBottom + m_ptDataOffset.Y + 5
            g.DrawLine(Pens.LightBlue, 0, iBottomSolidLine, 100, iBottomSolidLine)
        End If


        If Me.m_MouseCaptor IsNot Nothing Then m_MouseCaptor.RenderCursor(g)

        ApplyCaret(g)

        ' The drag indicator is drawn only while its rectangle is not empty.
        If Not Me.m_scsDragIndicator.IsEmpty() Then
            g.FillRectangle(Brushes.Black, Me.m_scsDragIndicator)
        End If


        If Me.m_wSponsor IsNot Nothing Then
            m_wSponsor.RenderAll(g)
        End If

    End Sub


#End Region



#Region "Coordinate System Transformation"
    ''' <summary>
    ''' The inverse of DptToCpt: it subtracts the data offset. With an offset of (0, -40), the point
    ''' (10, 60) becomes (10, 100).
    ''' </summary>
    Friend Function CtoD(ByVal c As Point) As Drawing.Point
        'translates coordinate in model coordinates to render coordates
        Return New Point(c.X - m_ptDataOffset.X, c.Y - m_ptDataOffset.Y)
    End Function
#End Region

#Region "Character Entry"

    ''' <summary>
    ''' Hit testing is passed straight to the node rack with a data-space point.
    ''' </summary>
    Friend Function GetNodeHeaderHitAtDataPt(ByVal ptScd As Point) As CHitResult
        Return Nodes.GetNodeHeaderHitFromDataPt(ptScd)
    End Function


#End Region

#Region "Set Caret"

    ''' <summary>
    ''' Converts the exact offset to a face offset on the found node and sets the caret with a
    ''' permanent X. An unknown key clears the caret instead.
    ''' </summary>
    Public Sub SetCharacterEntryLocationFromKeyAndCe(ByVal skeyNoteKeyFocussed As String, ByVal ceFocussed As Integer)
        Dim node As CNode = FindNodeFromKey(skeyNoteKeyFocussed)
        If node IsNot Nothing Then
            Dim be As Integer = node.CeToBe(ceFocussed)
            SetCharacterEntryLocationFromNodeAndBe(node, be, CTree.ESetPermanentX.Yes)
        Else
            Me.ClearCharEntryPoint()
        End If
    End Sub

#End Region

#Region "Clear Focus"

    Public Sub ClearSelectionAndCaret()

        ' The selection is cleared before the caret.
        ClearSelection()

        Me.ClearCharEntryPoint()

    End Sub

    Public Sub ClearSelection()
        If m_Selection IsNot Nothing Then
            ' The old selection invalidates its own area before the reference is dropped, so it is
            ' repainted without highlight.
            m_Selection.Invallidate(Me)
            m_Selection = Nothing
        End If
        ' ClearPrimes runs even when there was no selection.
        ClearPrimes()
    End Sub
#End Region

#Region "Selection Methods"
    Public Sub SetFocussedNode(ByVal node As CNode _
                               , Optional ByVal exactlyAt As Integer = 0)

        ' Any current selection is cleared.
        If Not m_Selection Is Nothing Then
            ClearSelection()
        End If

    End Sub





    Protected Overridable _
   Sub OnBeforeSelect(ByVal node As CNode)

    End Sub
#End Region

#Region "Selection Events"
    Protected Overridable Sub OnAfterSelect(ByVal node As CNode)

    End Sub

    ''' <summary>
    ''' When updates are suspended, the view is not updated; the skipped update is marked as missed
    ''' instead.
    ''' </summary>
    Friend Sub UpdateIfNotSuspended()
        If Not p_bUpdateSuspended() Then
            Update()
        Else
            p_bUpdateMissed = True
        End If
    End Sub


    Friend Overridable Sub Event_SelectionCleared()
        'new architecture, NoteModels pass this on to NodeViews

    End Sub

    ''' <summary>
    ''' Listeners receive plain EventArgs with this tree as the sender.
    ''' </summary>
    Protected Overridable Sub OnSelectionChanged(ByVal nodeSelected As CNode)

        RaiseEvent Event_NodeSelectionChanged(Me, New EventArgs)
    End Sub

#End Region

#Region "Selection Rendering Management"
    Public Sub InvalidateIfEnabled()
        ' Invalidation is skipped entirely while suspended.
        If Not p_bUpdateSuspended() Then
            Invalidate()
        End If
    End Sub

#End Region

#Region "Expand and Collapse Methods"
    ''' <summary>
    ''' The default allows every expansion; overrides can return False to veto it.
    ''' </summary>
    Protected Overridable _
    Function OnBeforeExpand(ByVal node As CNode, ByVal ActionSource As Navigate.EActionSource) As Boolean
        Return True
    End Function

    Protected Overridable Sub OnAfterExpand(ByVal node As CNode)
    End Sub


    Protected Overridable _
    Sub OnBeforeCollapse(ByVal node As CNode, ByVal ActionSource As Navigate.EActionSource)
    End Sub

    Protected Overridable Sub OnAfterCollapse(ByVal node As CNode)
    End Sub


    ''' <summary>
    ''' Order: the view's veto hook, the node's before-hook, the expanded flag, a reformat that
    ''' always propagates size changes to the nodes below, the node's after-hook, the view's
    ''' after-hook, and then an invalidate. Returns whether the expansion was allowed.
    ''' </summary>
    Public Function Event_NodeRequestsExpansion(ByVal node As CNode, ByVal ActionSource As Navigate.EActionSource) As Boolean
        Dim fOK As Boolean = True

        '                                           GET THE NODE EXPANDED
        'RECORD                   TRIGGERED BY USER EXPANSION
        fOK = OnBeforeExpand(node, ActionSource)


        If fOK Then
            node.OnBeforeExpand()

            '                                           GET THE NODE EXPANDED
            '                    TRIGGERED BY USER EXPANSION
            node.IsExpanded = True

            '                                       UPDATE REFORMAT AND 
            '                                           PROCESS SUBSEQUENT NODES
            ReformatOneNodeAndPropagateResizeWithInvalidation(node, EAllwaysPropogate.Yes)

            node.OnAfterExpand()

            '                                       SIGNAL EXPAND CHANGE EVENT
            OnAfterExpand(node)
            InvalidateIfEnabled()
        End If

        Return fOK
    End Function

#End Region

#Region "Dispose of object correctly"
    Private m_bDisposed As Boolean = False

#End Region

#Region "Sweep Selection State Machine"
    ''' <summary>
    ''' The sweep selection state starts as None.
    ''' </summary>
    Private m_SweepMode As ESweepMode = ESweepMode.None

#End Region

#Region "Drag and Drop Selection State Machine"
    ''' <summary>
    ''' The drag state starts as None.
    ''' </summary>
    Private m_DragType As EDragType = EDragType.None
#End Region


#Region "Reformat"

    Dim m_bReformatting As Boolean = False

#End Region

#Region "Responsibility Chain"

#End Region

End Class
End Namespace
