' Handles keyboard input for the note tree view. OnKeyDown maps Alt/Control chords to undo and
' expand/collapse. It maps plain keys to clearing the selection, indenting or outdenting,
' deleting, inserting returns, moving the caret and paging, while OnKeyPress turns typed
' characters into insertions. Each edit is built as a record, applied with Redo or DoAction, and
' then handed to m_RecordCenter so one undo reverses it. The shared state is m_Selection (a node
' or content selection) and the caret (p_nodeCaretAt with its offsets); most handlers check the
' selection before the caret. The caret helpers fall back to the node above or below when a move
' runs off the current node, and the reformat helpers re-lay out a node or rack and repaint the
' whole control only when its size changed.
Imports System.Collections.ObjectModel

Imports WaspPad.NoteTree
Imports WaspPad.central

Imports SubStreams

Namespace NodeView
Partial Friend Class CTree
    Inherits CMargined
    Implements INodelistContainer
    Implements WaspPad.Cmds.ICmdHandler
    Implements Window.IWindowParent

#Region "Data"

#End Region 'Data

#Region "CTree-Specific Handlers"

    ''' <summary>
    ''' Key handling runs in two passes. Any key pressed with Alt or Control is consumed by the
    ''' first block, so the plain-key Select below sees only keys without those modifiers.
    ''' Afterwards tree integrity is always checked, command enablings are refreshed only if the key
    ''' was consumed, and then the base handler runs.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)

        '------------------------
        '---Magic cmd handling---
        '------------------------

        If e.Control And (e.KeyCode <> Keys.ControlKey) Then
            Dim nT As Integer = 0
        End If

        ' The modifiers and the key code are combined into one Keys value so Select Case can match
        ' whole chords. For example, Ctrl+Right gives Keys.Control Or Keys.Right and matches the
        ' second case, while Ctrl+Shift+Right also carries Keys.Shift and matches no case.
        If e.Alt Or e.Control Then
            Dim ksWhole As Keys = Keys.None

            If e.Alt Then
                ksWhole = ksWhole Or Keys.Alt
            End If

            If e.Shift Then
                ksWhole = ksWhole Or Keys.Shift
            End If

            If e.Control Then
                ksWhole = ksWhole Or Keys.Control
            End If

            ksWhole = ksWhole Or e.KeyCode

            ' Alt+Backspace undoes the last recorded action. Ctrl+Right opens the single indicated
            ' node only when it is expandable and currently closed. Ctrl+Left closes it only when
            ' it is currently expanded.
            Select Case ksWhole
                Case Keys.Alt Or Keys.Back
                    Me.m_RecordCenter.Undo()
                Case Keys.Control Or Keys.Right
                    Dim ndAt As CNode = Me.GetSoloIndicatedNode
                    If ndAt IsNot Nothing Then
                        If (ndAt.p_bIsExpandable And Not ndAt.p_bIsExpanded) Then
                            Me.Cmd_Expand(ndAt, EExpansionType.Open)
                        End If
                    End If

                Case Keys.Control Or Keys.Left
                    Dim ndAt As CNode = Me.GetSoloIndicatedNode
                    If ndAt IsNot Nothing AndAlso ndAt.p_bIsExpanded Then
                        Me.Cmd_Expand(ndAt, EExpansionType.Close)
                    End If
            End Select

            ' Every Alt/Control chord is suppressed here, matched or not, and that also keeps the
            ' plain-key pass below from acting on it.
            e.SuppressKeyPress = True

        End If

        If Not e.SuppressKeyPress Then
            Select Case e.KeyCode 'basic key handling without ctrl
                ' Escape only drops the selection; the caret, if any, is left in place.
                Case Keys.Escape
                    Me.ClearSelection()

                    e.SuppressKeyPress = True
                ' Tab indents and Shift+Tab outdents the notes chosen by
                ' CreateSiblingNoteGroupsFromCurrentSelection, each as a single undoable record;
                ' whether anything moves is decided by the solo-binding checks inside.
                Case Keys.Tab
                    If e.Shift Then 'negative tab
                        Me.UnTabSelectedSiblingNotesWithRecord()
                    Else 'tab
                        Me.TabSelectedSiblingNotesWithRecord()
                    End If

                    e.SuppressKeyPress = True
                ' Backspace and Delete remove the whole selection when there is one and otherwise
                ' delete one character before or after the caret. With neither a selection nor a
                ' caret nothing changes, but the key is still consumed.
                Case Keys.Back
                    If Me.m_Selection IsNot Nothing Then
                        Me.DeleteSelectionWithRecord()
                    Else
                        If Me.p_nodeCaretAt IsNot Nothing Then
                            Me.DeleteCharBeforeCaretViaRecord()
                        End If
                    End If

                    e.SuppressKeyPress = True
                Case Keys.Delete
                    If Me.m_Selection IsNot Nothing Then
                        Me.DeleteSelectionWithRecord()
                    Else
                        If Me.p_nodeCaretAt IsNot Nothing Then
                            Me.DeleteCharAfterCaretViaRecord()
                        End If
                    End If

                    e.SuppressKeyPress = True
                ' Return is handled by selection kind. Node and insertion selections each have
                ' their own recorded insert. A content selection is first deleted and then
                ' replaced by a return, unless the selection is the pseudo insertion at a solo
                ' node, in which case Return does nothing.
                Case Keys.Return
                    Select Case Me.GetSelectionType
                        Case ESelType.Content
                            Dim sbest As ESoloBindingState = Me.GetSelectionSoloCharacterization()
                            If sbest <> ESoloBindingState.PseudoInsertionAtSoloNode Then
                                Dim skeyTopNote As String = ""
                                Dim ceLostAt As Integer = 0
                                ' MakeDeletionRecordWithCurrentSelection fills skeyTopNote and
                                ' ceLostAt by reference. Only a non-empty key lets the deletion be
                                ' applied and the return be inserted as its secondary record, so
                                ' one undo reverses both. The deletion record is registered either
                                ' way.
                                Dim rc As CRecord_Complex = Me.MakeDeletionRecordWithCurrentSelection(skeyTopNote, ceLostAt)
                                If skeyTopNote <> "" Then
                                    rc.DoAction(ERecActions.UpdateAndSelect)

                                    Dim ri As CRecord_Complex = Me.InsertReturnAtCaret()
                                    rc.SetSecondaryRecord(ri)
                                End If
                                Me.m_RecordCenter.AddAction(rc)
                            End If
                        Case ESelType.Nodes
                            Me.InsertReturnAtSoloSelectedNodeWithRecord()
                        Case ESelType.Insertion
                            Me.InsertReturnAtCaretWithRecord()
                    End Select

                    e.SuppressKeyPress = True
                ' With Shift, the selection-end anchor is captured before the caret moves and
                ' updated from the caret afterwards, so the selection grows or shrinks from its
                ' fixed end. Without Shift, the selection is cleared first so the caret moves
                ' alone.
                Case Keys.Left
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd
                            Me.MoveCaretLeft()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretLeft()
                        End If
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Right
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd
                            Me.MoveCaretRight()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretRight()
                        End If
                    Else
                        If Me.GetSelectionType = ESelType.Nodes Then
                            Dim ndAt As CNode = Me.GetSoloSelectedNode
                            If ndAt IsNot Nothing Then
                                Me.ClearSelectionAndCaret()
                                Me.SetCharacterEntryLocationFromNodeAndBe(ndAt, 0, ESetPermanentX.Yes)
                            End If
                        End If
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Up
                    ' Up and Down move the caret line by line in character entry. Otherwise they
                    ' move the node selection one line through KeyUpDown_Nodes.
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd
                            Me.MoveCaretUp()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretUp()
                        End If
                    Else 'if not in character entry
                        Me.KeyUpDown_Nodes(e, EVDirection.Up, EVAmount.Line)
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Down
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd

                            Me.MoveCaretDown()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretDown()
                        End If
                    Else 'if not in character entry
                        Me.KeyUpDown_Nodes(e, EVDirection.Down, EVAmount.Line)
                    End If
                    e.SuppressKeyPress = True
                ' End and Home stay inside the caret's node; unlike Left and Right they never fall
                ' back to a neighbouring node.
                Case Keys.End
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd
                            Me.MoveCaretToEndOfLine()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretToEndOfLine()
                        End If
                    End If
                    e.SuppressKeyPress = True
                Case Keys.Home
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        If e.Shift Then
                            Dim ai As CAtInitial = Me.GetBestCaretMatchingSelectionEnd
                            Me.MoveCaretToStartOfLine()
                            Me.UpdateSelectionEndFromCaret(ai)
                        Else
                            Me.ClearSelection()
                            Me.MoveCaretToStartOfLine()
                        End If
                    End If
                    e.SuppressKeyPress = True
                ' PageDown and PageUp do not set SuppressKeyPress here; KeyPageRelative receives
                ' the event args, so whether the key counts as consumed is left to it.
                Case Keys.PageDown
                    Me.KeyPageRelative(e, EVDirection.Down)
                Case Keys.PageUp
                    Me.KeyPageRelative(e, EVDirection.Up)
            End Select
        End If

        ' The integrity check runs after every key, whether or not anything was handled.
        Me.CheckTreeIntegrity()

        If e.SuppressKeyPress Then
            Me.ReviewCmdEnablings()
        End If

        MyBase.OnKeyDown(e)


    End Sub

    ''' <summary>
    ''' Typing with a content selection deletes the selection, then inserts the character in the
    ''' note named by the deletion at the offset where content was lost, chained as a secondary
    ''' record so one undo restores the selection. A node selection ignores typed characters. With
    ''' no selection, the character goes in at the caret note and caret offset.
    ''' </summary>
    Protected Overloads Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ''by here all others consumed this event if wanted



        MyBase.OnKeyPress(e)

        If Me.m_Selection IsNot Nothing Then
            If (Me.m_Selection.m_selectionType = ESelectionType.Content) Then
                Dim skeyTopNote As String = ""
                Dim ceLostAt As Integer = 0
                Dim rc As CRecord_Complex = Me.MakeDeletionRecordWithCurrentSelection(skeyTopNote, ceLostAt)
                If skeyTopNote <> "" Then
                    ' Update is used rather than UpdateAndSelect because the selection is set
                    ' afterwards by the insertion's Redo.
                    rc.DoAction(ERecActions.Update)

                    ' The note is fetched by key after the deletion has been applied; ceLostAt is
                    ' the character offset inside that note where the removed content began.
                    Dim ntWhere As CNote = Me.m_NoteSource.GetNoteFromKey(skeyTopNote)

                    If ntWhere IsNot Nothing Then
                        Dim rcic As IRecord = Me.MakeInsertCharacterRecord(e.KeyChar, ntWhere, ceLostAt)
                        If rcic IsNot Nothing Then
                            rcic.Redo(ERecActions.UpdateAndSelect)

                            rc.SetSecondaryRecord(rcic)
                        End If
                    End If
                End If
                ' The deletion record is registered even when no character could be inserted, so
                ' undo still restores the deleted content.
                Me.m_RecordCenter.AddAction(rc)
            End If
        Else
            If Me.p_nodeCaretAt IsNot Nothing Then
                ' A Nothing result means the content at the caret allowed no insertion, and then
                ' nothing is recorded.
                Dim rcic As IRecord = Me.MakeInsertCharacterRecord(e.KeyChar, Me.p_nodeCaretAt.m_noteBoundTo, Me.p_ceCaretOffset)

                If rcic IsNot Nothing Then
                    rcic.Redo(ERecActions.UpdateAndSelect)
                    Me.m_RecordCenter.AddAction(rcic)
                End If
            End If
        End If
        Me.CheckTreeIntegrity()

        Me.ReviewCmdEnablings()
    End Sub

    ''' <summary>
    ''' AnalyseCe maps the note-wide offset ceAt to the content item containing it (returned in cnt
    ''' by reference) and to the offset within that item, and the item decides. GoAhead inserts the
    ''' character directly at ceAt. InsertContBefore or InsertContAfter wraps it in new text content
    ''' placed at the first or last ce of that item. Any other permission, or no content, yields
    ''' Nothing. The record is only built; callers apply it with Redo and register it.
    ''' </summary>
    Public Function MakeInsertCharacterRecord(ByVal c As Char, ByVal ntAt As CNote, ByVal ceAt As Integer) As IRecord
        Dim rc As IRecord = Nothing
        Dim cnt As IContent = Nothing
        Dim ceInContent As Integer = ntAt.AnalyseCe(ceAt, cnt)

        If cnt IsNot Nothing Then
            Dim eip As EInsertionPermission = cnt.InsertionPermission(ceInContent, EInsertionType.Char)

            Select Case eip
                Case EInsertionPermission.GoAhead
                    rc = New CRecord_InsertChar(Me, Me, ntAt.p_sKey, ceAt, c)
                Case EInsertionPermission.InsertContBefore
                    Dim ciiBefore As Integer = ntAt.GetFirstCeOfContent(cnt)
                    rc = Me.MakeInsertContentRecord(New CContent_Text(CStr(c)), ntAt, ciiBefore)
                Case EInsertionPermission.InsertContAfter
                    Dim ciiAfter As Integer = ntAt.GetLastCeOfContent(cnt)
                    rc = Me.MakeInsertContentRecord(New CContent_Text(CStr(c)), ntAt, ciiAfter)
            End Select
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Returns a node only for a node selection made of exactly one bit whose top and bottom
    ''' indices are equal. The index points into m_rnSelectParent, the rack holding the selected
    ''' siblings: a bit with top 3 and bottom 3 gives the node at index 3, while top 3 and bottom 4
    ''' gives Nothing.
    ''' </summary>
    Public Function GetSoloSelectedNode() As CNode
        If Me.m_Selection IsNot Nothing Then
            Select Case Me.m_Selection.m_selectionType
                Case ESelectionType.Nodes
                    If Me.m_Selection.m_zNodeSelectiongBits.Count = 1 Then
                        Dim ns As CNodeSelectiongBit = Me.m_Selection.m_zNodeSelectiongBits(0)
                        If (ns.m_indexBottom = ns.m_indexTop) Then
                            Return Me.m_Selection.m_rnSelectParent(ns.m_indexTop)
                        End If
                    End If
            End Select
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Broader than GetSoloSelectedNode. It also returns the common node when a content selection
    ''' starts and ends in the same node, and returns the caret node when there is no selection. The
    ''' node case additionally guards against an empty rack.
    ''' </summary>
    Public Function GetSoloIndicatedNode() As CNode
        If Me.m_Selection IsNot Nothing Then
            Select Case Me.m_Selection.m_selectionType
                Case ESelectionType.Nodes
                    If Me.m_Selection.m_zNodeSelectiongBits.Count = 1 Then
                        Dim ns As CNodeSelectiongBit = Me.m_Selection.m_zNodeSelectiongBits(0)
                        If (ns.m_indexBottom = ns.m_indexTop) Then
                            If Me.m_Selection.m_rnSelectParent.Count > 0 Then
                                Return Me.m_Selection.m_rnSelectParent(ns.m_indexTop)
                            End If
                        End If
                    End If
                Case ESelectionType.Content
                    Dim ndTop As CNode = Me.m_Selection.m_epTop.GetNodeAt(Me)
                    Dim ndBottom As CNode = Me.m_Selection.m_epBottom.GetNodeAt(Me)
                    If ndTop Is ndBottom Then
                        Return ndTop
                    End If
            End Select
        Else
            If Me.p_nodeCaretAt IsNot Nothing Then
                Return Me.p_nodeCaretAt
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Snapshots the current selection for undo and redo. Node selections keep the rack and bits.
    ''' Content selections keep both end points plus the caret key and offset, with an empty key and
    ''' 0 when there is no caret. A lone caret becomes an exact position converted from its be
    ''' offset to a ce offset, and anything else becomes a None record, so the result is never
    ''' Nothing.
    ''' </summary>
    Public Function MakeSelRecFromCurrentSelection() As ISelectionRecord
        If Me.m_Selection IsNot Nothing Then
            Select Case Me.m_Selection.m_selectionType
                Case ESelectionType.Nodes
                    Return New CSelectionRecord_Nodes(Me.m_Selection.m_rnSelectParent, Me.m_Selection.m_zNodeSelectiongBits)
                Case ESelectionType.Content
                    Dim sKeyCaret As String = ""
                    Dim ceCaret As Integer = 0

                    If Me.p_nodeCaretAt IsNot Nothing Then
                        sKeyCaret = Me.p_nodeCaretAt.p_sKey
                        ceCaret = Me.p_ceCaretOffset
                    End If

                    Return New CSelectionRecord_Content(Me.m_Selection.m_epTop, Me.m_Selection.m_epBottom, sKeyCaret, ceCaret)

            End Select
        Else
            If Me.p_nodeCaretAt IsNot Nothing Then
                Return New CSelectionRecord_ExactAt(Me.p_nodeCaretAt.p_sKey, Me.p_nodeCaretAt.BeToCe(Me.p_beCaretOffset, Nothing, 0, 0))
            End If
        End If

        Return New CSelectionRecord_None
    End Function

    ''' <summary>
    ''' The caret takes precedence over the selection here, and a content selection without a caret
    ''' is reduced to an exact position at its bottom end, so the result is never a content range.
    ''' It returns Nothing when there is neither a caret nor a recognised selection.
    ''' </summary>
    Public Function MakeSelRecFromCurrentSelection_QualifyContentSelection() As ISelectionRecord
        Dim selr As ISelectionRecord = Nothing

        If Me.p_nodeCaretAt IsNot Nothing Then
            selr = New CSelectionRecord_ExactAt(Me.p_nodeCaretAt.p_sKey, Me.p_nodeCaretAt.BeToCe(Me.p_beCaretOffset, Nothing, 0, 0))
        Else
            If (Me.m_Selection IsNot Nothing) Then
                Select Case Me.m_Selection.m_selectionType
                    Case ESelectionType.Nodes
                        selr = New CSelectionRecord_Nodes(Me.m_Selection.m_rnSelectParent, Me.m_Selection.m_zNodeSelectiongBits)
                        Exit Select
                    Case ESelectionType.Content 'if lost 'caret'
                        Dim ceBottom As Integer = 0
                        ' GetCeAndKey returns the key of the bottom end's note and fills ceBottom
                        ' by reference.
                        selr = New CSelectionRecord_ExactAt(Me.m_Selection.m_epBottom.GetCeAndKey(Me, ceBottom), ceBottom)
                End Select
            End If
        End If

        Return selr
    End Function

    Public Sub UnTabSelectedSiblingNotesWithRecord()
        ' An empty group collection, from no selection and no caret, means there is nothing to
        ' outdent.
        Dim zNoteGroups As Collection(Of CNoteGroup) = Me.CreateSiblingNoteGroupsFromCurrentSelection
        If zNoteGroups IsNot Nothing Then
            If zNoteGroups.Count > 0 Then
                Me.UnTabSelectedSiblingNoteGroupsWithRecord(zNoteGroups)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Outdents only when the selection has no solo-binding state and the first group's first note
    ''' has both p_noteAbove and a parent. Each group's m_znOn notes move into the grandparent just
    ''' after the parent. The group's m_znAfter siblings become trailing children of the last moved
    ''' note, so they stay below it in order.
    ''' </summary>
    Public Sub UnTabSelectedSiblingNoteGroupsWithRecord(ByVal zNoteGroups As Collection(Of CNoteGroup))
        Dim sbest As ESoloBindingState = Me.GetSelectionSoloCharacterization()

        If (sbest = ESoloBindingState.None) AndAlso (zNoteGroups.Count > 0) Then
            Dim ntg As CNoteGroup = zNoteGroups(0)
            Dim ntFirst As CNote = ntg.m_znOn(0)
            Dim ntAbove As CNote = ntFirst.p_noteAbove

            If ntAbove IsNot Nothing Then
                Dim ntMom As CNote = ntFirst.p_noteParent
                If ntMom IsNot Nothing Then
                    ' The AmNoder bit is ORed into the global g_FeatureFlags once per outdent that
                    ' passes the checks above.
                    RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.AmNoder

                    Dim iiInsert As Integer = ntFirst.p_index
                    Dim ntGrandparent As CNote = ntMom.p_noteParent

                    Dim zMovers As New Collection(Of CMover)
                    Dim sGrandparent As String = ""
                    If (ntGrandparent IsNot Nothing) Then
                        sGrandparent = ntGrandparent.p_sKey
                    End If

                    ' iInsertAfter starts one past the parent's index and is shared by all groups,
                    ' so outdented notes from every group land consecutively after the parent. For
                    ' example, with the parent at index 2 and two notes moved, they take indices 3
                    ' and 4 and iInsertAfter ends at 5.
                    Dim iInsertAfter As Integer = ntMom.p_index + 1

                    For Each ntgC As CNoteGroup In zNoteGroups
                        If ntgC.m_znOn.Count > 0 Then
                            ' Following siblings are appended after the existing children of the
                            ' group's last note; iInsertOn counts up from its original child
                            ' count.
                            Dim ntOn As CNote = ntgC.m_znOn(ntgC.m_znOn.Count - 1)
                            Dim iInsertOn As Integer = ntOn.Notes.Count
                            For Each ntC As CNote In ntgC.m_znAfter
                                zMovers.Add(New CMover(ntC, ntOn, iInsertOn, CMover.EDelayFromIndex.No))
                                iInsertOn += 1
                            Next ntC
                            For Each ntC As CNote In ntgC.m_znOn
                                ' ntGrandparent is Nothing at the root, and sGrandparent then stays "".
                                zMovers.Add(New CMover(ntC, ntGrandparent, iInsertAfter, CMover.EDelayFromIndex.No))
                                iInsertAfter += 1
                            Next ntC
                        End If
                    Next ntgC

                    ' The before snapshot must be taken before Redo changes the tree.
                    Dim selrBefore As ISelectionRecord = Me.MakeSelRecFromCurrentSelection

                    Dim selr As ISelectionRecord = Nothing

                    ' For a node selection, the new selection lies in the grandparent's node rack,
                    ' or the root rack when there is no grandparent or no node is found for its
                    ' key. It is built only for a single group, spanning parent index + 1 to
                    ' iInsertAfter - 1 (3 to 4 in the example above); several groups end with a
                    ' None record.
                    If m_Selection IsNot Nothing Then
                        Dim rnSelAt As CRackOfNodes = Me.Nodes ''weird way to de-null
                        If ntGrandparent IsNot Nothing Then
                            Dim ndTwin As CNode = Me.FindNodeFromKey(ntGrandparent.p_sKey)
                            If ndTwin IsNot Nothing Then
                                rnSelAt = ndTwin.Nodes
                            End If
                        End If


                        If (zNoteGroups.Count = 1) Then
                            Dim zSelectionBitsNew As New Collection(Of CNodeSelectiongBit)
                            zSelectionBitsNew.Add(New CNodeSelectiongBit(ntMom.p_index + 1, iInsertAfter - 1))

                            selr = New CSelectionRecord_Nodes(rnSelAt, zSelectionBitsNew)
                        End If
                    Else
                        ' With a caret, the after-selection records the caret at the same note key
                        ' and offset.
                        If (Me.p_nodeCaretAt IsNot Nothing) Then
                            selr = New CSelectionRecord_ExactAt(Me.p_nodeCaretAt.p_sKey, Me.p_nodeCaretAt.BeToCe(Me.p_beCaretOffset, Nothing, 0, 0))
                        End If
                    End If
                    If (selr Is Nothing) Then
                        selr = New CSelectionRecord_None
                    End If

                    ' The record carries the grandparent key (empty at the root) and the movers.
                    ' It is applied with UpdateAndSelect and then registered, so one undo reverses
                    ' the whole outdent.
                    Dim rc As New CRecord_Complex(Me, Me, sGrandparent, Nothing, zMovers, Nothing, Nothing, selrBefore, selr)
                    rc.Redo(ERecActions.UpdateAndSelect)
                    Me.m_RecordCenter.AddAction(rc)
                End If
            End If
        End If

        Me.CheckTreeIntegrity()

    End Sub

    ''' <summary>
    ''' Tests two racks in turn. If the node's own rack is solo-binding, the result is
    ''' PseudoInsertionAtSoloNode. Otherwise, if the rack holding its parent node is solo-binding,
    ''' the result is PseudoInsertionAtSoloSubList. Otherwise, or for Nothing, it is None.
    ''' </summary>
    Public Function GetPseudoInsertionSoloCharacterization(ByVal ndPI As CNode) As ESoloBindingState
        Dim sbest As ESoloBindingState = ESoloBindingState.None

        If ndPI IsNot Nothing Then
            If ndPI.p_nodesParent.p_bSoloBinding Then
                sbest = ESoloBindingState.PseudoInsertionAtSoloNode
            Else
                ndPI = ndPI.p_nodeParent
                If ndPI IsNot Nothing AndAlso ndPI.p_nodesParent.p_bSoloBinding Then
                    sbest = ESoloBindingState.PseudoInsertionAtSoloSubList
                End If
            End If
        End If

        Return sbest

    End Function

    ''' <summary>
    ''' Picks what to test by selection type: the top end's node for content and the caret node for
    ''' insertion. For node selections, the selected rack itself gives Nodes_SoloNode, and the rack
    ''' holding its parent node gives Nodes_SoloSubList. The result gates Return, Tab and Shift+Tab:
    ''' outdent runs only on None, and indent is blocked for the solo-node states.
    ''' </summary>
    Public Function GetSelectionSoloCharacterization() As ESoloBindingState
        Dim sbest As ESoloBindingState = ESoloBindingState.None
        Dim nd As CNode

        Select Case Me.GetSelectionType
            Case ESelType.Content
                nd = Me.m_Selection.m_epTop.GetNodeAt(Me)
                sbest = Me.GetPseudoInsertionSoloCharacterization(nd)
            Case ESelType.Insertion
                If (Me.m_natCaret.m_nodeAt IsNot Nothing) AndAlso (Me.m_natCaret IsNot Nothing) Then
                    sbest = Me.GetPseudoInsertionSoloCharacterization(Me.m_natCaret.m_nodeAt)
                End If
            Case ESelType.Nodes
                If Me.m_Selection.m_rnSelectParent.p_bSoloBinding Then
                    sbest = ESoloBindingState.Nodes_SoloNode
                Else
                    nd = Me.m_Selection.m_rnSelectParent.p_nodeParent
                    If nd IsNot Nothing Then
                        If nd.p_nodesParent.p_bSoloBinding Then
                            sbest = ESoloBindingState.Nodes_SoloSubList
                        End If
                    End If
                End If
        End Select

        Return sbest
    End Function

    ''' <summary>
    ''' With a selection, the groups come from the selection itself. With only a caret, one group
    ''' holds the caret's note in m_znOn and all its later siblings in m_znAfter; for a caret in the
    ''' note at index 1 of four, that is on = note 1 and after = notes 2 and 3. With neither, an
    ''' empty collection is returned, not Nothing.
    ''' </summary>
    Public Function CreateSiblingNoteGroupsFromCurrentSelection() As Collection(Of CNoteGroup)
        Dim zNoteGroups As New Collection(Of CNoteGroup)

        If Me.m_Selection IsNot Nothing Then
            zNoteGroups = Me.m_Selection.GetSiblingNoteGroups(Me)
        Else
            If Me.p_nodeCaretAt IsNot Nothing Then
                Dim ntg As New CNoteGroup
                Dim nt As CNote = Me.p_nodeCaretAt.m_noteBoundTo

                ntg.m_znOn.Add(nt)

                For jj As Integer = nt.p_index + 1 To nt.p_notesParent.Count - 1
                    ntg.m_znAfter.Add(nt.p_notesParent.Note(jj))
                Next jj

                zNoteGroups.Add(ntg)
            End If
        End If

        Return zNoteGroups
    End Function

    Public Sub TabSelectedSiblingNotesWithRecord()
        ' Same emptiness guard as outdent; an empty collection means no caret and no selection.
        Dim zNoteGroups As Collection(Of CNoteGroup) = Me.CreateSiblingNoteGroupsFromCurrentSelection
        If zNoteGroups IsNot Nothing Then
            If zNoteGroups.Count > 0 Then
                Me.TabSiblingNoteGroupsWithRecord(zNoteGroups)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Indents only when the state is not Nodes_SoloNode or PseudoInsertionAtSoloNode and the first
    ''' group's first note has a previous sibling. Each group's notes become the last children of
    ''' the note before that group's first note, appended in their existing order.
    ''' </summary>
    Public Sub TabSiblingNoteGroupsWithRecord(ByVal zNoteGroups As Collection(Of CNoteGroup))
        Dim sbest As ESoloBindingState = Me.GetSelectionSoloCharacterization()
        If (sbest <> ESoloBindingState.Nodes_SoloNode) And (sbest <> ESoloBindingState.PseudoInsertionAtSoloNode) AndAlso (zNoteGroups.Count > 0) Then
            Dim ntg As CNoteGroup = zNoteGroups(0)
            Dim ntFirst As CNote = ntg.m_znOn(0)
            Dim ntPrevious As CNote = ntFirst.p_notePrevious

            If ntPrevious IsNot Nothing Then
                RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.AmNoder

                ' The key of the common parent, empty at the root, is handed to the record.
                Dim sParent As String = ""
                If ntFirst.p_noteParent IsNot Nothing Then
                    sParent = ntFirst.p_noteParent.p_sKey
                End If

                Dim zMovers As New Collection(Of CMover)

                Dim ntGroupFirst As CNote = Nothing
                Dim ntGroupPrevious As CNote = Nothing
                Dim iInserted As Integer = 0 'increment for each note make deeper
                For Each ntgC As CNoteGroup In zNoteGroups
                    ntGroupFirst = ntgC.m_znOn(0)
                    ntGroupPrevious = ntGroupFirst.p_notePrevious
                    iInserted = 0
                    For Each ntC As CNote In ntgC.m_znOn
                        ' Notes.Count is read while building, before any move, and iInserted
                        ' restarts per group. For example, if the previous note has 2 children,
                        ' notes X and Y get indices 2 and 3.
                        zMovers.Add(New CMover(ntC, ntGroupPrevious, ntGroupPrevious.Notes.Count + iInserted, CMover.EDelayFromIndex.No))
                        iInserted += 1
                    Next ntC
                Next ntgC

                Dim selr As ISelectionRecord = Nothing
                Dim selrBefore As ISelectionRecord = Me.MakeSelRecFromCurrentSelection

                ' The new node selection lies in the rack of the previous note's node; if that
                ' node cannot be found, the rack stays Nothing.
                If m_Selection IsNot Nothing Then
                    Dim rnSelAt As CRackOfNodes = Nothing
                    Dim ndTwin As CNode = Me.FindNodeFromKey(ntPrevious.p_sKey)
                    If ndTwin IsNot Nothing Then
                        rnSelAt = ndTwin.Nodes
                    End If
                    Dim zSelectionBitsNew As New Collection(Of CNodeSelectiongBit)
                    ' The new selection covers only the first group. It uses ntPrevious's child count
                    ' from before the move, so it must be computed before Redo below.
                    zSelectionBitsNew.Add(New CNodeSelectiongBit(ntPrevious.Notes.Count, ntPrevious.Notes.Count + ntg.m_znOn.Count - 1))

                    selr = New CSelectionRecord_Nodes(rnSelAt, zSelectionBitsNew)
                Else
                    If (Me.p_nodeCaretAt IsNot Nothing) Then
                        selr = New CSelectionRecord_ExactAt(Me.p_nodeCaretAt.p_sKey, Me.p_nodeCaretAt.BeToCe(Me.p_beCaretOffset, Nothing, 0, 0))
                    End If
                End If
                If (selr Is Nothing) Then
                    selr = New CSelectionRecord_None
                End If

                ' As with outdent, the record is applied with UpdateAndSelect and registered, so a
                ' single undo reverses the indent of every group.
                Dim rc As New CRecord_Complex(Me, Me, sParent, Nothing, zMovers, Nothing, Nothing, selrBefore, selr)
                rc.Redo(ERecActions.UpdateAndSelect)
                Me.m_RecordCenter.AddAction(rc)
            End If
        End If

        Me.CheckTreeIntegrity()

    End Sub

#End Region 'CTree-Specific Handlers

#Region "Caret and Moving"

    ''' <summary>
    ''' GetBeLeftOf returns a negative value when there is no position to the left inside the node.
    ''' The caret then moves to p_beFaceLast of the node above, and at the topmost node it stays
    ''' put. ESetPermanentX.Yes resets the remembered column so later Up/Down presses use the new
    ''' position.
    ''' </summary>
    Public Sub MoveCaretLeft()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer = Me.p_nodeCaretAt.GetBeLeftOf(Me.p_beCaretOffset)
            If (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(Me.p_nodeCaretAt, bc, CTree.ESetPermanentX.Yes)
            Else
                Dim ndp As CNode = Me.p_nodeCaretAt.p_nodeAbove
                If (ndp IsNot Nothing) Then
                    Me.SetCharacterEntryLocationFromNodeAndBe(ndp, ndp.p_beFaceLast, CTree.ESetPermanentX.Yes)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Vertical moves keep m_dAtPermanentX and pass ESetPermanentX.No, so a run of Up presses holds
    ''' the same column through shorter lines. When GetCaretUp returns a negative value, line -1 of
    ''' the node above is asked for, with the column made node-relative by subtracting its
    ''' p_dFaceLeft; for example, 120 - 40 gives 80. A negative result or no node above leaves the
    ''' caret where it is.
    ''' </summary>
    Public Sub MoveCaretUp()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer

            bc = Me.p_nodeCaretAt.GetCaretUp(Me.p_beCaretOffset, Me.m_dAtPermanentX)
            Dim ndAt As CNode
            If bc >= 0 Then
                ndAt = Me.p_nodeCaretAt
            Else
                ndAt = Me.p_nodeCaretAt.p_nodeAbove
                If ndAt IsNot Nothing Then
                    bc = ndAt.GetBeFromLineAndScOffset(-1, Me.m_dAtPermanentX - ndAt.p_dFaceLeft)
                End If
            End If
            If (ndAt IsNot Nothing) And (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(ndAt, bc, CTree.ESetPermanentX.No)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stays within the caret's node; a negative result from GetEbEndOfLine leaves the caret
    ''' unchanged, and the remembered column is reset.
    ''' </summary>
    Public Sub MoveCaretToEndOfLine()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer = Me.p_nodeCaretAt.GetEbEndOfLine(Me.p_beCaretOffset)
            If (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(Me.p_nodeCaretAt, bc, CTree.ESetPermanentX.Yes)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of MoveCaretToEndOfLine using GetEbStartOfLine, with the same negative-means-no-move
    ''' rule.
    ''' </summary>
    Public Sub MoveCaretToStartOfLine()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer = Me.p_nodeCaretAt.GetEbStartOfLine(Me.p_beCaretOffset)
            If (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(Me.p_nodeCaretAt, bc, CTree.ESetPermanentX.Yes)
            End If
        End If

    End Sub

    Public Sub MoveCaretDown()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer

            bc = Me.p_nodeCaretAt.GetCaretDown(Me.p_beCaretOffset, Me.m_dAtPermanentX)
            Dim ndAt As CNode
            If bc >= 0 Then
                ndAt = Me.p_nodeCaretAt
            Else
                ndAt = Me.p_nodeCaretAt.p_nodeBelow
                If ndAt IsNot Nothing Then
                    bc = ndAt.GetBeFromLineAndScOffset(0, Me.m_dAtPermanentX - ndAt.p_dFaceLeft)
                End If
            End If
            If (ndAt IsNot Nothing) And (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(ndAt, bc, CTree.ESetPermanentX.No)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Past the node's end, the caret moves to offset 0 of the node below; at the last node it
    ''' stays put.
    ''' </summary>
    Public Sub MoveCaretRight()
        If (Me.p_nodeCaretAt IsNot Nothing) Then
            Dim bc As Integer = Me.p_nodeCaretAt.GetBeRightOf(Me.p_beCaretOffset)
            If (bc >= 0) Then
                Me.SetCharacterEntryLocationFromNodeAndBe(Me.p_nodeCaretAt, bc, CTree.ESetPermanentX.Yes)
            Else
                Dim ndp As CNode = Me.p_nodeCaretAt.p_nodeBelow
                If (ndp IsNot Nothing) Then
                    Me.SetCharacterEntryLocationFromNodeAndBe(ndp, 0, CTree.ESetPermanentX.Yes)
                End If
            End If
        End If
    End Sub

#End Region 'Caret and Moving

    ''' <summary>
    ''' Later reformats pass m_RenderDest into CRecacheInfo, so layouts after this call are computed
    ''' for the printer.
    ''' </summary>
    Public Sub SetTargetAsPrinter()
        Me.m_RenderDest = general.ERenderDest.Printer
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no note source; the reformat helpers open their streams on
    ''' this path.
    ''' </summary>
    Public ReadOnly Property p_sBoundFile() As String
        Get
            If Me.m_NoteSource IsNot Nothing Then
                Return Me.m_NoteSource.p_sMultiFile
            End If

            Return Nothing
        End Get
    End Property

#Region "Reformating"

    ''' <summary>
    ''' Re-lays out one node at its current top, using the indent derived from its depth. If its
    ''' whole-node rectangle changed, or the caller forces it, the size change is propagated to the
    ''' root and the entire control is repainted; otherwise only the node is invalidated. A Nothing
    ''' target reformats the root rack instead.
    ''' </summary>
    Public Sub ReformatOneNodeAndPropagateResizeWithInvalidation(ByVal nodeTarget As CNode, Optional ByVal AllwaysPropogate As EAllwaysPropogate = EAllwaysPropogate.No)

        If nodeTarget IsNot Nothing Then
            Dim rcOldNode As Rectangle = nodeTarget.p_scdRectWholeNode

            Dim iiLevel As Integer = nodeTarget.GetIndentSlowly
            Dim iNodeIndent As Integer = Me.GetIndentAmountFromIndent(iiLevel)

            ' The stream is opened for shared reading per call and closed only after
            ' EnsureInterfacePrecalcs, because the CRecacheInfo passed in carries it.
            Dim ms As CMultiStream_Delaid = New CMultiStream_Delaid(Me.p_sBoundFile _
                                , IO.FileMode.Open _
                                , EFileShare.Read_Shared)
            nodeTarget.EnsureInterfacePrecalcs(New CRecacheInfo(nodeTarget, Me, ms, Me.m_RenderDest), nodeTarget.p_scdTop, iiLevel, iNodeIndent)
            ms.Close()

            If (rcOldNode <> nodeTarget.p_scdRectWholeNode) Or (AllwaysPropogate = EAllwaysPropogate.Yes) Then
                nodeTarget.PropogateVirticalResizeBackToRoot()

                Me.Invalidate()
            Else
                nodeTarget.InvalidateTotal()
            End If
        Else
            Me.ReformatOneNodeListAndPropagateResizeWithInvalidation(Me.Nodes)

        End If

    End Sub

    ''' <summary>
    ''' Same scheme for a rack of nodes. If the rack's rectangle changed, the resize propagates from
    ''' its parent node, or PostRootFormat runs at the root, and the whole control repaints.
    ''' Otherwise only the rack's screen rectangle, shifted by m_ptDataOffset, is invalidated.
    ''' </summary>
    Public Sub ReformatOneNodeListAndPropagateResizeWithInvalidation(ByVal nodesTarget As CRackOfNodes)
        Dim rcOld As Rectangle = nodesTarget.p_dRect

        Dim iiLevel As Integer = nodesTarget.GetIndentSlowly
        Dim iNodeIndent As Integer = Me.GetIndentAmountFromIndent(iiLevel)

        Dim ms As CMultiStream_Delaid = New CMultiStream_Delaid(Me.p_sBoundFile _
                    , IO.FileMode.Open _
                    , EFileShare.Read_Shared)
        nodesTarget.EnsureInterfacePrecalcs(New CRecacheInfo(nodesTarget, Me, ms, Me.m_RenderDest), nodesTarget.p_dTop, iiLevel, iNodeIndent)
        ms.Close()

        If (rcOld <> nodesTarget.p_dRect) Then
            If (nodesTarget.p_nodeParent IsNot Nothing) Then
                nodesTarget.p_nodeParent.PropogateVirticalResizeBackToRoot()
            Else
                Me.PostRootFormat()
            End If
            Me.Invalidate()
        Else
            Me.Invalidate(nodesTarget.GetScsRect(Me.m_ptDataOffset))
        End If

    End Sub

#End Region 'Reformating

End Class

End Namespace
