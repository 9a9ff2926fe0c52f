#Region "Imports"

Imports WaspPad.general
Imports WaspPad.central
Imports WaspPad.NoteTree
Imports WaspPad.Window
Imports WaspPad.Picture
Imports WaspPad.Cmds
Imports RegVerLib
Imports RegVerLib.Questionaire
Imports WaspPad.Clip
Imports System.Collections.ObjectModel
Imports System.IO
Imports WaspPad.management

#End Region

Namespace NodeView
Partial Friend Class CTree
    Inherits CMargined
    Implements INodelistContainer
    Implements ICmdHandler
    Implements IWindowParent

#Region "Member Vars"
#Disable Warning IDE1006 ' Naming Styles

#Enable Warning IDE1006 ' Naming Styles

#End Region


#Region "Selection Related"
    ''' <summary>
    ''' Collects the notes a command should act on. A bare caret yields only the caret's note. A
    ''' content or node selection yields every note in its sibling groups. Any other selection type
    ''' yields an empty list.
    ''' </summary>
    Public Function GetListOfIndicatedSiblingNotes() As Collection(Of CNote)
        Dim zNoteList = New Collection(Of CNote)

        Select Case GetSelectionType()
            Case ESelType.Insertion
                zNoteList.Add(Me.p_nodeCaretAt.m_noteBoundTo)
            Case ESelType.Content, ESelType.Nodes
                Dim zGroups As Collection(Of CNoteGroup) = Me.m_Selection.GetSiblingNoteGroups(Me)
                For Each ntg As CNoteGroup In zGroups
                    For Each noteSelected As CNote In ntg.m_znOn
                        zNoteList.Add(noteSelected)
                    Next
                Next
        End Select
        Return zNoteList
    End Function
#End Region


#Region "Paste & listImgs"
    Public Function PasteNodeListImgAtSelection(ByVal nli As CNoteListImg) As CRecord_Complex
        Dim crec As CRecord_Complex = Nothing
        ' A null list pastes nothing and returns Nothing, so callers must check before recording.
        If nli IsNot Nothing Then

            Dim ndCaret As CNode = Me.p_nodeCaretAt
            crec = PasteNodeListImgAt(nli, ndCaret.m_noteBoundTo, Me.p_ceCaretOffset)
        End If
        Return crec
    End Function


    Public Function PasteNodeListImgAfterNote(ByVal nli As CNoteListImg, ByVal ntTarget As CNote) As CRecord_Complex
        Dim record As CRecord_Complex = Nothing
        If nli IsNot Nothing Then
            Dim skeyParentOrig As String = "" '/// default to (root)
            If ntTarget.p_noteParent IsNot Nothing Then
                skeyParentOrig = ntTarget.p_noteParent.p_sKey
            End If

            ' The selection is captured before anything changes, so undo can restore what the user
            ' had selected.
            Dim selr As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
            ' target selection after paste
            Dim selrec As ISelectionRecord = Nothing
            Dim iIndexTarget As Integer = 0
            Dim skeyParentPasted As String = "" '/// default to root
            Dim ndTarget As CNode = Me.FindNodeFromKey(ntTarget.p_sKey)
            If ndTarget IsNot Nothing Then
                If ndTarget.p_nodeParent IsNot Nothing Then
                    skeyParentPasted = ndTarget.p_nodeParent.p_sKey
                End If
                ' iIndexTarget starts at the target's node index and grows by one per inserted
                ' note. It ends on the last pasted note: a target at 2 with 3 pasted notes (at 3,
                ' 4 and 5) is selected at 5.
                iIndexTarget = ndTarget.p_index
            End If

            Dim zDeletions = New Collection(Of CDeletion)

            ' Each image note is inserted just after the target in the same parent, one slot
            ' further on each time, so the pasted notes keep their order.
            Dim iIndex = ntTarget.p_index + 1
            For Each noteinsert As CNoteImg In nli.m_zSubNotes
                Debug.Assert(ntTarget.p_notesParent IsNot Nothing)
                Dim noteNew As New CNote(noteinsert, Me.m_NoteSource)
                ntTarget.p_notesParent.Insert(noteNew, iIndex)
                iIndex += 1
                iIndexTarget += 1
                ' Recording each new note as a Create deletion lets undo remove it again.
                zDeletions.Add(New CDeletion(noteNew, EDeletionType.Create))
            Next

            Dim zSelBits As New Collection(Of CNodeSelectiongBit)
            zSelBits.Add(New CNodeSelectiongBit(iIndexTarget, iIndexTarget))
            selrec = New CSelectionRecord_Nodes(skeyParentPasted, zSelBits)

            ' Reformatting must come before Apply, because the selection record names nodes that
            ' must already exist in the view.
            Me.ReformatAndInvallidate(Nothing, skeyParentOrig)
            selrec.Apply(Me)

            ' The tree is already changed at this point; the record is only for undo and redo, so
            ' callers add it without running DoAction.
            record = New CRecord_Complex(Me, Me, skeyParentOrig, Nothing, Nothing, zDeletions, Nothing, selr, selrec)

        End If
        Return record
    End Function

    ''' <summary>
    ''' Pastes at character position ceAt by splitting the target note. Text before ceAt stays in
    ''' ntTarget, the pasted notes follow as siblings, and the text from ceAt on moves to a new note
    ''' after them. Sticky ends are then merged back into their neighbours. The main changes are
    ''' made directly and the returned record only serves undo, while the merge records are run here
    ''' with DoAction and chained as secondary records.
    ''' </summary>
    Public Function PasteNodeListImgAt(ByVal nli As CNoteListImg, ByVal ntTarget As CNote, ByVal ceAt As Integer) As CRecord_Complex
        Dim record As CRecord_Complex = Nothing

        If nli IsNot Nothing Then

            Dim selr As ISelectionRecord = Nothing

            ' does the insertion iAt
            Dim bAtLast As Boolean = ceAt = ntTarget.p_ceLast
            Dim recComplex As CRecord_Complex

            Dim skeyParentOrig As String = "" '/// default to (root)

            If ntTarget.p_noteParent IsNot Nothing Then
                skeyParentOrig = ntTarget.p_noteParent.p_sKey
            End If

            ' content record
            Dim ceSplit As Integer = ceAt
            ' Both halves are made non-empty, so each note left by the split still holds at least
            ' one block.
            Dim zContentBefore As Collection(Of IContent) = ntTarget.CopyContentBeforeCe(ceSplit, CNote.EEnsureNotEmpty.Yes)
            Dim zContentAfter As Collection(Of IContent) = ntTarget.CopyContentAfterCe(ceSplit, CNote.EEnsureNotEmpty.Yes) ' inclusive

            Dim skeyParentPasted As String = "" ' default (root)

            Dim notelast As CNote = ntTarget
            Dim noteSecondPart As CNote = Nothing

            Dim contentchange As New CContentChange
            contentchange.m_keyNoteTarget = ntTarget.p_sKey
            contentchange.m_zNewContent = ModNotes.CopyContentList(zContentBefore)
            ' The old content must be copied before SetNewContent below replaces it, or undo would
            ' restore the truncated text.
            contentchange.m_zOldContent = ntTarget.CopyContent()
            ntTarget.SetNewContent(zContentBefore)

            '/// INSERT non sticky notes, and the second part of current note
            Dim zDeletions As New Collection(Of CDeletion)

            ' Pasted notes start just after the target, so the first pasted note becomes
            ' ntTarget.p_noteNext.
            Dim iIndex = ntTarget.p_index + 1
            ' insert sub nodes
            Dim iSub As Integer = 0
            For Each noteinsert As CNoteImg In nli.m_zSubNotes
                Debug.Assert(ntTarget.p_notesParent IsNot Nothing)
                Dim noteNew As New CNote(noteinsert, Me.m_NoteSource)
                ntTarget.p_notesParent.Insert(noteNew, iIndex)
                iIndex += 1
                zDeletions.Add(New CDeletion(noteNew, EDeletionType.Create))
                If iSub = nli.m_zSubNotes.Count - 1 Then
                    ' notelast is the deepest last descendant of the last pasted note; text after
                    ' the caret is joined to it when the list is bottom sticky.
                    notelast = noteNew.GetFurthestDescendant
                End If
                iSub += 1
            Next

            ' insert second part of last note
            noteSecondPart = New CNote(Me.m_NoteSource)
            noteSecondPart.SetNewContent(zContentAfter)
            ' iIndex now points past every pasted note, so the second part always follows the
            ' whole paste.
            ntTarget.p_notesParent.Insert(noteSecondPart, iIndex)
            iIndex += 1
            zDeletions.Add(New CDeletion(noteSecondPart, EDeletionType.Create))

            ' move subnotes of targeted note, to second part
            Dim zMovers As New Collection(Of CMover)

            ' The children are copied to a separate list first, because the loop below removes
            ' them from ntTarget.Notes while moving them. Their movers are made there too, before
            ' any child is removed, so each keeps the child's original index for undo. The target's
            ' children move under the second part, so they stay with the text that followed the
            ' caret.
            Dim zCopy As Collection(Of CNote) = New Collection(Of CNote)
            Dim iNewIndex As Integer = 0
            For Each noteSub As CNote In ntTarget.Notes
                zCopy.Add(noteSub)
                zMovers.Add(New CMover(noteSub, noteSecondPart, iNewIndex, CMover.EDelayFromIndex.No))
                iNewIndex += 1
            Next
            For Each noteSub As CNote In zCopy
                noteSub.p_notesParent.Remove(noteSub)
                noteSecondPart.Notes.Add(noteSub)
            Next

            Dim selrecCur As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
            ' Without sticky merges the caret ends at the start of the second part.
            selr = New CSelectionRecord_ExactAt(noteSecondPart.p_sKey, 0)
            record = New CRecord_Complex(Me, Me, skeyParentOrig, contentchange, zMovers, zDeletions, Nothing, selrecCur, selr)

            recComplex = Nothing
            ' now add notes, for all the sticky image top sticky notes, to the end of the ntTarget note
            If (nli.p_bIsTopSticky) Then
                ' merge top sticky note with note before the inserted note
                Dim ntStickyPrev As CNote = ntTarget.p_noteNext
                ' past can only be over text, and can not span hierarchies

                If ntStickyPrev IsNot Nothing Then
                    ' Top sticky: the first pasted note's text is appended to the text before the
                    ' caret, its children move under ntTarget, and the note is deleted. This note
                    ' is ntTarget.p_noteNext, which is the first pasted note by construction.
                    Dim zMovers2 As New Collection(Of CMover)
                    Dim zDeletions2 As New Collection(Of CDeletion)

                    Dim iMergeIndex = 0
                    For Each noteSub As CNote In ntStickyPrev.Notes
                        zMovers2.Add(New CMover(noteSub, ntTarget, iMergeIndex, CMover.EDelayFromIndex.Yes))
                        iMergeIndex += 1
                    Next
                    Dim contentMergeChange = New CContentChange
                    contentMergeChange.m_keyNoteTarget = ntTarget.p_sKey
                    contentMergeChange.m_zOldContent = ntTarget.CopyContent
                    contentMergeChange.m_zNewContent = MergeContentLists(ntTarget(0), ntStickyPrev(0), EEnsureAlleastOneBlock.Yes)

                    skeyParentPasted = ntStickyPrev.p_sKey ' change target selection (where the content initialy went)
                    zDeletions2.Add(New CDeletion(ntStickyPrev, EDeletionType.Delete))
                    ' If the first pasted note was also notelast, it is about to be deleted, so
                    ' the bottom merge must target ntTarget instead.
                    If (notelast Is ntStickyPrev) Then notelast = ntTarget
                    recComplex = New CRecord_Complex(Me, Me, skeyParentOrig, contentMergeChange, zMovers2, Nothing, zDeletions2, Nothing, selr)
                    ' The merge record is run immediately, since the tree must already be merged
                    ' before the bottom sticky step reads notelast.
                    recComplex.DoAction(ERecActions.None) 'default action
                    record.SetSecondaryRecord(recComplex)
                End If
            End If

            ' merge bottom sticky (copy) note with note after the inserted note
            If (nli.p_bIsBottomSticky) Then
                ' Bottom sticky: the second part's text and children are joined onto notelast, and
                ' the second part is deleted. For "HelloWorld" split at 5 with a sticky "XY", the
                ' result is one note "HelloXYWorld".
                If notelast IsNot Nothing Then
                    Dim zMovers3 = New Collection(Of CMover)
                    Dim zDeletions2 = New Collection(Of CDeletion)

                    Dim iMergeIndex = 0
                    For Each noteSub As CNote In noteSecondPart.Notes
                        zMovers3.Add(New CMover(noteSub, notelast, iMergeIndex, CMover.EDelayFromIndex.Yes))
                        iMergeIndex += 1
                    Next

                    ' change the target note
                    Dim contentMergeChange = New CContentChange
                    contentMergeChange.m_keyNoteTarget = notelast.p_sKey
                    contentMergeChange.m_zOldContent = notelast.CopyContent
                    contentMergeChange.m_zNewContent = MergeContentLists(notelast(0), noteSecondPart(0), EEnsureAlleastOneBlock.Yes)

                    zDeletions2.Add(New CDeletion(noteSecondPart, EDeletionType.Delete))
                    ' p_ceLast is read before recBottom runs, so the caret lands at the old end of
                    ' notelast, where the pasted text meets the text that followed the caret.
                    selr = New CSelectionRecord_ExactAt(notelast.p_sKey, notelast.p_ceLast)
                    Dim recBottom As CRecord_Complex = New CRecord_Complex(Me, Me, skeyParentOrig, contentMergeChange, zMovers3, Nothing, zDeletions2, Nothing, selr)
                    recBottom.DoAction(ERecActions.None) ' default action

                    ' The bottom record is chained after the top record when one exists, so replay
                    ' follows the order in which the merges were done.
                    If recComplex IsNot Nothing Then
                        recComplex.SetSecondaryRecord(recBottom)
                    Else
                        record.SetSecondaryRecord(recBottom)
                    End If
                End If
            End If
            ReformatAndInvallidate(Nothing, skeyParentOrig)
            ' Applies whichever caret position was set last: the start of the second part, or the
            ' join made by the bottom merge.
            selr.Apply(Me)
        End If
        Return record
    End Function

    Public Sub PasteNodeListImgAtSelectionWithRecord(ByVal nli As CNoteListImg)
        Dim cr As CRecord_Complex = PasteNodeListImgAtSelection(nli)
        If cr IsNot Nothing Then
            m_RecordCenter.AddAction(cr)
        End If
    End Sub

    '' make a notelistKey for a line of plain text, whith iLead spaces before the text, iprevLead spaces before the last line
    '' and keep track of the list level (of the text) using iIndent, and zIndents
    Public Shared Sub AddTextLineToNli(ByVal nli As CNoteListImg, ByVal sLine As String, ByVal iLead As Integer, ByVal iPrevLead As Integer, ByRef iIndent As Integer, ByVal zIndents As Microsoft.VisualBasic.Collection)
        '// if non blank line
        If sLine <> "" Then
            ' Each distinct lead-space count is fixed to the level it first got, so later lines
            ' with the same indent return to that level.
            If zIndents.Contains(iLead.ToString) Then
                iIndent = CInt(zIndents.Item(iLead.ToString))
            Else
                ' For a new lead count: 0 means top level, deeper than the previous non-blank line
                ' means one level down, shallower means one level up, and equal keeps the level.
                ' For leads 0, 3, 6, 3 the levels are 0, 1, 2, 1.
                If (iLead = 0) Then iIndent = 0 Else If (iLead > iPrevLead) Then iIndent += 1 Else If (iLead < iPrevLead) Then iIndent -= 1
                zIndents.Add(iIndent, iLead.ToString, Nothing, Nothing)
            End If


        End If ' if non blank line
        '/// find/create the correct iNoteIndent; does it by find the last note, in the last note of the last...(iIndent-1) notes, and adding a child to that last note
        Dim zNotes As Collection(Of CNoteImg) = nli.m_zSubNotes
        ' Blank lines skip the level update but still add an empty note at the current level.
        Dim iStringIndent As Integer = 0
        Dim i As Integer = iIndent
        ' Descends through the last note of each level. It stops early when a level has no notes,
        ' so a line can never sit more than one level below the existing chain.
        While i > 0
            If (zNotes.Count <= 0) Then
                Exit While
            End If
            zNotes = zNotes.Item(zNotes.Count - 1).m_zSubNotes
            iStringIndent += 1
            i -= 1
        End While
        ' iIndent is clamped to the depth actually reached, so the next line measures from where
        ' this one really went.
        iIndent = iStringIndent
        zNotes.Add(New CNoteImg(sLine))
    End Sub

    ''' <summary>
    ''' Turns plain text into a sticky note list, one note per line, nested by leading whitespace.
    ''' </summary>
    Public Shared Function MakeNoteListImgFromText(ByVal sText As String) As CNoteListImg
        Dim nli As CNoteListImg = New CNoteListImg ' return value
        Dim bStart As Boolean
        Dim zIndents As Microsoft.VisualBasic.Collection
        Dim iIndent As Integer
        '// keep track of the number of spaces at the start of the line; ie at the start of each line the number of lead spaces is set to zero;
        '// each subsequent space increments the number of lead spaces. The lead spaces are removed with a tab.
        Dim iLead As Integer ' total lead spaces for the current line that is being built
        Dim iStartLead As Integer
        Dim sLine As String ' current line being built
        Dim c As Char

        zIndents = New Microsoft.VisualBasic.Collection
        bStart = True
        sLine = ""
        iIndent = 0
        iLead = 0
        iStartLead = 0

        For Each c In sText
            Select Case c
                ' Only CR ends a line; LF and NUL are dropped, so CRLF text gives one note per
                ' line.
                Case vbCr
                    AddTextLineToNli(nli, sLine, iLead, iStartLead, iIndent, zIndents)
                    ' save the number of iLead spaces at the start of the line
                    If (sLine <> "") Then iStartLead = iLead
                    ' reset state for new line
                    sLine = ""
                    bStart = True
                    iLead = 0
                Case vbLf ' msdos control characters (line feeds)
                Case Chr(0)
                ' Spaces count as lead only until the first printable character; after that they
                ' are kept as text.
                Case " "c ' space
                    If (bStart) Then iLead += 1 Else sLine += c
                ' A leading tab counts as 3 lead spaces. A tab inside the text becomes 3 literal
                ' spaces.
                Case vbTab ' tab - convert to 3 lead spaces
                    If (bStart) Then
                        iLead += 3
                    Else
                        sLine += "   "
                    End If
                Case Else
                    ' Control characters are dropped and do not end the leading-whitespace run.
                    If (Char.IsControl(c)) Then
                        ' ignore control characters
                    Else
                        sLine += c
                        bStart = False
                    End If
            End Select
        Next c


        ' add in last line if there is any
        If (sLine <> "") Then
            ' A trailing line without CR is added here. A final CR does not add an empty note,
            ' because the line buffer is then empty.
            AddTextLineToNli(nli, sLine, iLead, iStartLead, iIndent, zIndents)
        End If
        ' Text pastes are sticky, so a single line merges into the text around the caret.
        nli.m_bSticky = True
        Return nli
    End Function

    Public Sub Cmd_Paste()
        Dim ssel As ESoloBindingState = GetSelectionSoloCharacterization()
        ' Nothing is pasted when the selection is a single child node.
        If (ssel <> ESoloBindingState.Nodes_SoloNode) Then ' dont paste into a child node
            ' expand out nlis to lists of notes
            Dim nli_Dropped As CNoteListImg = Nothing

            ' first check if there are any non text objects on the clipboard, bitmap or serialised nlis
            Dim dataobject As IDataObject = Clipboard.GetDataObject
            If Not (dataobject Is Nothing) Then
                dataobject.GetFormats()

                ' Sources are tried in order: bitmap, then a serialized note list, then plain
                ' text. Text is used only when nothing earlier produced a list.
                If (dataobject.GetDataPresent(DataFormats.Bitmap) = True) Then
                    ' if bitmap on the clipboard
                    Dim node As CNode = Me.p_nodeCaretAt
                    If Not (node Is Nothing) Then
                        Dim img As Image = dataobject.GetData(DataFormats.Bitmap)
                        Dim identry As Integer = Me.m_TempStore.WriteImg(img)
                        Dim imgPreferredSize As Size = Me.GetAppropriateImgSize(img, node.p_iNetScale)
                        ' A store id of 0 means the image was not stored, so the bitmap is treated
                        ' as absent and text is tried next.
                        If (identry <> 0) Then
                            nli_Dropped = New CNoteListImg
                            nli_Dropped.m_bSticky = True
                            nli_Dropped.m_zSubNotes.Add(New CNoteImg(New CContent_Picture(imgPreferredSize, identry), EEndOpenness.Both))
                        End If
                    End If
                ElseIf (dataobject.GetDataPresent(GetType(CSerializableBuffer))) Then
                    ' if there is a serialised note on the clipboard
                    Dim serbuf As CSerializableBuffer = dataobject.GetData(GetType(CSerializableBuffer))
                    If Not (serbuf Is Nothing) Then
                        ' Only the "NodeImgList" buffer type is read. A read that fails with
                        ' IOException drops the list, so text is tried next.
                        Select Case serbuf.m_sType
                            Case "NodeImgList"
                                nli_Dropped = New CNoteListImg
                                Dim stream As IO.MemoryStream = New IO.MemoryStream(serbuf.m_buffer)
                                Dim ioreader As IO.BinaryReader = New IO.BinaryReader(stream)
                                Dim reader As CReader = New CReader(ioreader, Nothing, Me.m_TempStore)
                                Try
                                    nli_Dropped.ReadFromBr_io(reader)
                                Catch ioe As IOException
                                    nli_Dropped = Nothing
                                End Try
                        End Select

                    End If
                End If
            End If

            ' next check if there is any text on the clipboard
            If (nli_Dropped Is Nothing) Then
                ' if text on the clipboard
                Dim sClip As String = Clipboard.GetText
                If (sClip <> "") Then
                    ' make a (list) nlist from the text
                    nli_Dropped = MakeNoteListImgFromText(sClip)
                End If
            End If

            If nli_Dropped IsNot Nothing Then
                ' A non-sticky list counts as multi-line even with one note. Only a single sticky
                ' line counts as single-line.
                Dim bIsMultiLine As Boolean = Not (nli_Dropped.m_bSticky) Or (nli_Dropped.m_zSubNotes.Count > 1) '/// if (multi line img (list)), or a single sticky (text) line
                Dim bIsSingleLine As Boolean = Not (bIsMultiLine) '// same thing, but this is a more readable interpretation
                ' A multi-line paste is refused at a pseudo insertion on a solo node.
                If (bIsSingleLine) Or (ssel <> ESoloBindingState.PseudoInsertionAtSoloNode) Then
                    ' (ie paste over a multiline selection away from the start 
                    ' if we have a multiline selection, only paste into it at its start
                    Select Case GetSelectionType()
                        Case ESelType.Content  '// if we have a selection
                            ' Pasting over a content selection always merges with the surrounding
                            ' text.
                            nli_Dropped.m_bSticky = True
                            Dim strTarget As String = ""
                            Dim ce As Integer = 0
                            ' The selection is deleted first and the paste goes to the point where
                            ' it was. The insertion record is chained as secondary, so one undo
                            ' reverses both.
                            Dim crec_Deletion As CRecord_Complex = MakeDeletionRecordWithCurrentSelection(strTarget, ce)
                            If strTarget <> "" Then
                                Dim note As CNote = Me.m_NoteSource.GetNoteFromKey(strTarget)
                                If note IsNot Nothing Then
                                    crec_Deletion.DoAction(ERecActions.UpdateAndSelect)
                                    Dim rec_Insertion As IRecord = PasteNodeListImgAt(nli_Dropped, note, ce)
                                    If (rec_Insertion IsNot Nothing) Then
                                        crec_Deletion.SetSecondaryRecord(rec_Insertion)
                                        m_RecordCenter.AddAction(crec_Deletion)
                                    End If
                                End If
                            End If
                        Case ESelType.Insertion '// if we only have an insertion point
                            PasteNodeListImgAtSelectionWithRecord(nli_Dropped)

                        Case ESelType.Nodes

                            Dim node As CNode = Me.GetSoloIndicatedNode
                            ' from here on we are certian there is just one paste destination, 
                            '  or that this destination is a node type selection
                            If node IsNot Nothing Then
                                ' Pasting onto a node selection inserts whole sibling notes, with
                                ' no merging into text.
                                nli_Dropped.m_bSticky = False
                                Dim rec As IRecord = PasteNodeListImgAfterNote(nli_Dropped, node.m_noteBoundTo)
                                If (rec IsNot Nothing) Then
                                    m_RecordCenter.AddAction(rec)
                                End If
                            End If
                    End Select
                End If
            End If
        End If
    End Sub

#End Region

#Region "Content insertion magic"
    '/// <summary>
    '/// used to insert a block into the content of a note (previously inserted as part of another block collection)
    '/// the function relys on the property of locality of insertion operations, ie that content inserted at some
    '/// place do not effect content inserted before it
    '/// </summary>
    '/// <param name="ceStartOfInsertedContent">on return contains the character element (in list of columns terminology) just before the start of the icNew block</param>
    Public Function InsertContentIntoListRecord(ByVal ntAT As CNote, ByVal ceAt As Integer,
                          ByVal cInsert As IContent, ByRef ceStartOfInsertedContent As Integer) As Collection(Of IContent)
        ' get insert point
        Dim cklContentBefore As Collection(Of IContent)
        Dim cklContentNext As Collection(Of IContent)

        ' Only copies are taken here; the note itself is not changed until the returned list is
        ' applied.
        cklContentBefore = ntAT.CopyContentBeforeCe(ceAt, CNote.EEnsureNotEmpty.Yes)
        cklContentNext = ntAT.CopyContentAfterCe(ceAt, CNote.EEnsureNotEmpty.Yes)

        ' find the total number of objects in the First note list
        Dim oeEnd1 As Integer
        oeEnd1 = 0
        Dim ic As IContent
        ' oeEnd1 counts the objects before the insertion point. This relies on merging leaving
        ' everything before that point in place.
        For Each ic In cklContentBefore
            oeEnd1 += ic.p_iObjectCount
        Next ic

        '/// assemble the complete note (First list + new block + second list)
        cklContentBefore.Add(cInsert)

        ' The object count is converted back to a character position in the merged list, favouring
        ' the start, which gives where the inserted block begins.
        Dim cklCombinedContent As Collection(Of IContent) = MergeContentLists(cklContentBefore, cklContentNext,
                                                                         EEnsureAlleastOneBlock.Yes)

        '/// find ceStartOfInsertedContent
        ceStartOfInsertedContent = CNote.OeToCe(cklCombinedContent, oeEnd1, CNote.EFavour.Start) ' ths should be at the start of that terminator
        Return cklCombinedContent
    End Function

    '/// <summary>
    '/// make the record that inserts content at a point of a note
    '/// </summary>
    Public Function MakeInsertContentRecord(ByVal cInsert As IContent, ByVal ntAt As CNote, ByVal ceAt As Integer) As CRecord_Complex
        Dim ceStart As Integer = 0
        Dim contentchange As New CContentChange
        contentchange.m_keyNoteTarget = ntAt.p_sKey
        contentchange.m_zNewContent = InsertContentIntoListRecord(ntAt, ceAt, cInsert, ceStart)
        contentchange.m_zOldContent = ntAt.CopyContent()
        Dim selrecTarget As CSelectionRecord_ExactAt
        Dim selrecCur As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
        ' The caret goes to the last element of the inserted block. With ceStart 10 and a block of
        ' length 3, it goes to 12.
        selrecTarget = New CSelectionRecord_ExactAt(ntAt.p_sKey, ceStart + cInsert.p_exactLen - 1)
        Return New CRecord_Complex(Me, Me, "", contentchange, Nothing, Nothing, Nothing, selrecCur, selrecTarget)
    End Function

    '/// <summary>
    '/// append content at a point to a note
    '/// </summary>
    Public Sub InsertContentWithRecord(ByVal cInsert As IContent, ByVal ntAt As CNote, ByVal ceAt As Integer)
        Dim crec As CRecord_Complex = MakeInsertContentRecord(cInsert, ntAt, ceAt)
        ' Unlike the paste path, this record is run before it is added to the record center.
        crec.DoAction(ERecActions.UpdateAndSelect)
        Me.m_RecordCenter.AddAction(crec)
    End Sub

    '/// <summary>
    '/// appends content at the end of the selection, if the selection (typically a mark point) defines that as a point
    '/// </summary>
    '/// <param name="cInsert"></param>
    Public Sub InsertContentAtSelectionWithRecord(ByVal cInsert As IContent)
        ' if there is a selection, teminate insertion
        If m_Selection IsNot Nothing Then

        ElseIf p_nodeCaretAt IsNot Nothing Then
            ' Reached only when there is no selection at all; with any selection the insert is
            ' silently skipped.
            Dim ceAt As Integer
            Dim ntAT As CNote = p_nodeCaretAt.m_noteBoundTo
            ceAt = p_ceCaretOffset
            InsertContentWithRecord(cInsert, ntAT, ceAt)
        End If
    End Sub

    '/// add a url insertion item to the current selection
    Public Sub Cmd_InsertURL()
        ' The feature flag is set before the dialog opens, so it is set even if the user cancels.
        modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Insert_link
        Dim WLinkProperties As New WLinkProperties
        Dim res As System.Windows.Forms.DialogResult = WLinkProperties.ShowDialog(Me)
        If (res = System.Windows.Forms.DialogResult.OK) Then
            InsertContentAtSelectionWithRecord(New CContent_URL(WLinkProperties.p_sText, WLinkProperties.p_sURL))
        End If
        WLinkProperties.Dispose()
    End Sub


    '/// add a clip insertion item to the current selection
    Public Sub Cmd_InsertClip()
        modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Insert_clip
        Dim WClipProperties As New WClipProperties
        Dim sClip As String = Clipboard.GetText
        ' The dialog is prefilled from the clipboard only when the clipboard holds text.
        If sClip <> "" Then
            WClipProperties.p_sClip = sClip
            WClipProperties.p_sText = "Copy"
        End If
        Dim res As System.Windows.Forms.DialogResult = WClipProperties.ShowDialog(Me)
        If (res = System.Windows.Forms.DialogResult.OK) Then
            InsertContentAtSelectionWithRecord(New CContent_Clip(WClipProperties.p_sText, WClipProperties.p_sClip))
        End If
        WClipProperties.Dispose()
    End Sub

    '/// add a pic to the current selection
    Public Sub Cmd_InsertPicture()
        ' Pictures are inserted only at a bare caret and only when an image store exists.
        If m_TempStore IsNot Nothing And GetSelectionType() = ESelType.Insertion Then
            Dim ndCaret As CNode = p_nodeCaretAt
            If (ndCaret IsNot Nothing) Then
                modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Insert_picture
                Dim szLastFilePos As String = m_registry.ReadSetting_str(ERegValues.LastLoadPicturePath, "")
                If (szLastFilePos = "") Then
                    szLastFilePos = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                End If
                Dim openFileDialogPic As New OpenFileDialog
                With openFileDialogPic
                    .FileName = szLastFilePos
                    .Title = "Insert Picture "
                    .CheckFileExists = True
                    .DefaultExt = "ntp"
                    .ValidateNames = True
                    .Filter = "Jpg(*.jpg)|*.jpg|Bmp(*.bmp)|*.bmp|All(*.*)|*.*"
                End With
                Dim result As DialogResult = openFileDialogPic.ShowDialog(Me)
                If result = DialogResult.OK Then
                    Dim szFileName As String = openFileDialogPic.FileName
                    Dim img As Image
                    Try
                        ' Any load failure leaves img as Nothing, and then nothing is inserted.
                        img = Image.FromFile(szFileName)
                    Catch exception As Exception
                        '/// load failed
                        img = Nothing
                    End Try
                    If img IsNot Nothing Then
                        Dim identry As Integer = m_TempStore.WriteImg(img)
                        Dim imgPreferredSize As Size = Me.GetAppropriateImgSize(img, ndCaret.p_iNetScale)
                        ' The last path is remembered only after the image has been stored.
                        If (identry <> 0) Then
                            InsertContentAtSelectionWithRecord(New CContent_Picture(imgPreferredSize, identry))
                            ' remember last file opened
                            m_registry.WriteSetting(ERegValues.LastLoadPicturePath, szFileName)
                        End If
                        ' The picture is kept in the temp store, so the loaded file is let go.
                        img.Dispose()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The width is fixed at 15 font heights of font 0, and the height keeps the image's aspect
    ''' ratio. With a font height of 20, a 400x200 image becomes 300x150.
    ''' </summary>
    Public Function GetAppropriateImgSize(ByVal img As Image, ByVal iNetScale As Integer) As Size
        Dim rHeight As Double = img.Size.Height
        Dim rAspect As Double = rHeight / img.Size.Width
        Dim iWidth As Integer = CInt(modScale.GetFont(0).m_scFontHeight * 15.0)
        Dim iHeight As Integer = CInt(iWidth * rAspect)
        Return New Size(iWidth, iHeight)
    End Function

    '/// insert a tickbox at the current selection point
    Public Sub Cmd_InsertCheckBox()
        modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Insert_checkbox
        InsertContentAtSelectionWithRecord(New CContent_CheckBox)

    End Sub


#End Region

    Public Sub Cmd_AddColumn()
        Dim nodeSolo As CNode = Me.GetSoloIndicatedNode()
        If Not (nodeSolo Is Nothing) Then
            Dim noteSolo As CNote = nodeSolo.m_noteBoundTo
            Dim parent As CRackOfNotes = noteSolo.p_notesParent() ' get parent note
            If Not (parent Is Nothing) Then
                parent.InsertColumn(-1)
            End If
        End If
    End Sub


    '/// <summary>
    '/// implements sort functionality wraper
    '/// </summary>
    '/// <param name="SortDirection"> the sorting direction, sort directions are defined in CRackOfNotes.Sort</param>
    Public Sub Cmd_Sort(ByVal SortDirection As ESortDirection)
        Dim nodeSolo As CNode = GetSoloIndicatedNode()
        If (nodeSolo IsNot Nothing) Then
            modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Sort

            '///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
            ' Make selection record
            ' Sort() Transformation on Notes
            '///////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

            Dim noteSolo As CNote = nodeSolo.m_noteBoundTo

            ' The sorted array gives the new order; each note is recorded as moving to its
            ' position in that array.
            Dim aNote() As CNote = noteSolo.p_notesParent.Sort(SortDirection)

            Dim skeyParentOrig As String = "" '/// default to root
            If noteSolo.p_noteParent IsNot Nothing Then
                skeyParentOrig = noteSolo.p_noteParent.p_sKey
            End If
            ' moves
            Dim zMovers As New Collection(Of CMover)

            For i As Integer = 0 To aNote.Length - 1
                zMovers.Add(New CMover(aNote(i), noteSolo.p_noteParent, i, CMover.EDelayFromIndex.No))
            Next

            Dim selrecCur As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
            ' The target selection is None, so sorting leaves nothing selected.
            Dim rec As New CRecord_Complex(Me, Me, skeyParentOrig, Nothing,
                                           zMovers, Nothing, Nothing,
                                           selrecCur, New CSelectionRecord_None)
            rec.DoAction(ERecActions.UpdateAndSelect)

            m_RecordCenter.AddAction(rec)
        End If

    End Sub

#Region "Properties"
    Public Sub Cmd_Properties()
        ' Tree Element properties dialog
        If m_natCaret IsNot Nothing And m_Selection Is Nothing Then

            Dim blockcur As IBlock = m_natCaret.m_nodeAt.GetBlockFromBe(m_natCaret.m_beAt)
            If blockcur IsNot Nothing Then
                blockcur.p_contentBound.ServiceUserPropertyEditRequest(Me)
                ' The caret node is reformatted after the dialog closes, even when nothing was
                ' changed.
                ReformatOneNodeAndPropagateResizeWithInvalidation(m_natCaret.m_nodeAt, EAllwaysPropogate.No)
            End If
        End If
    End Sub
#End Region


    '/// <summary>
    '/// move a node by iDelta left or right 
    '/// if the node is at index  0 then it cannot move to the left by one (or more)
    '/// if the node is at the last index then the same applies for the right
    '/// 
    '/// the new location of the node is also selected
    '/// </summary>
    '/// <param name="iDelta"></param>
    Public Sub Cmd_MoveNode(ByVal iDelta As Integer)
        modQuestionaire.g_FeatureFlags = modQuestionaire.g_FeatureFlags Or FWaspPadFeatureFlags.Move_node
        Dim ssel As ESoloBindingState = GetSelectionSoloCharacterization()
        If (ssel <> ESoloBindingState.Nodes_SoloNode) And (ssel <> ESoloBindingState.PseudoInsertionAtSoloNode) Then ' dont move a child node
            Dim nodeSolo As CNode = GetSoloIndicatedNode()

            If (nodeSolo IsNot Nothing) Then
                Dim iIndexTarget As Integer
                Dim iIndexCur As Integer
                Dim noteNodesDesignated As CNote = nodeSolo.m_noteBoundTo
                iIndexCur = noteNodesDesignated.p_index
                iIndexTarget = iIndexCur + iDelta
                ' Moves that would leave the range 0 to Count-1 are ignored. A node at index 0
                ' with iDelta -1 stays put.
                If (iIndexTarget >= 0 And iIndexTarget < noteNodesDesignated.p_notesParent.Count) Then
                    Dim skeyParentOrig As String = "" '/// default to root
                    If nodeSolo.p_nodeParent IsNot Nothing Then
                        skeyParentOrig = nodeSolo.p_nodeParent.p_sKey
                    End If
                    Dim zMovers As New Collection(Of CMover)
                    zMovers.Add(New CMover(noteNodesDesignated, noteNodesDesignated.p_noteParent, iIndexTarget, CMover.EDelayFromIndex.Yes))

                    Dim selrecCur As ISelectionRecord = Me.MakeSelRecFromCurrentSelection()
                    ' After the move, the node at its new index in the same parent is selected.
                    Dim selrecTarget As CSelectionRecord_Nodes = New CSelectionRecord_Nodes(skeyParentOrig, iIndexTarget)
                    Dim rec As New CRecord_Complex(Me, Me, skeyParentOrig, Nothing,
                                                   zMovers, Nothing, Nothing,
                                                   selrecCur, selrecTarget)
                    rec.DoAction(ERecActions.UpdateAndSelect)
                    m_RecordCenter.AddAction(rec)
                End If
            End If
        End If
        ' The integrity check runs even when no move was made.
        Me.CheckTreeIntegrity()
    End Sub

End Class
End Namespace
