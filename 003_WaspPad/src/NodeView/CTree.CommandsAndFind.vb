' Routes menu and keyboard commands to the tree view's edit, insert and selection actions, and
' implements text search across notes. Find stores the search string and options in member fields.
' FindFrom then walks notes downward from a starting note and offset, and selects the first match
' while leaving the caret at its end, which is where FindNext resumes. Focus commands are applied
' as undoable records that rebind the view to a note's parent list. The file also declares nested
' helper types and the enums used as option flags by other parts of the class.
Imports WaspPad.NoteTree
Imports WaspPad.central
Imports WaspPad.Cmds
Imports WaspPad.Window
Imports WaspPad.general


Namespace NodeView
Partial Friend Class CTree
    Inherits NodeView.CMargined
    Implements INodelistContainer
    Implements ICmdHandler
    Implements IWindowParent 'allows margined to talk to its parent Margin

    'Management - Core stuff

    'encapsulated data

#Region "Commands"
    ''' <summary>
    ''' Dispatches first on the command group name and then on the enum value within that group.
    ''' Unknown groups or ids fall through without action.
    ''' </summary>
    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Int32, ByVal context As Object) Implements WaspPad.Cmds.ICmdHandler.DoCommand_Val
        Select Case sID
            Case "Edit"
                Select Case CmdId
                    Case ECmdsEdit.Copy
                        Cmd_Copy()
                    Case ECmdsEdit.Cut
                        Cmd_Cut()
                    Case ECmdsEdit.Paste
                        Cmd_Paste()
                    Case ECmdsEdit.Properties
                        Cmd_Properties()
                    Case ECmdsEdit.Find
                        Cmd_Find()
                    Case ECmdsEdit.FindNext
                        Cmd_FindNext()
                End Select
            Case "Insert"
                Select Case CmdId
                    Case ECmdsInsert.Chckbox
                        Cmd_InsertCheckBox()
                    Case ECmdsInsert.URL
                        Cmd_InsertURL()
                    Case ECmdsInsert.Picture
                        Cmd_InsertPicture()
                    Case ECmdsInsert.Clip
                        Cmd_InsertClip()
                End Select
            Case "Selection"
                Select Case CmdId
                    Case ECmdsSelection.SortSublistUp
                        Cmd_Sort(ESortDirection.Up)
                    Case ECmdsSelection.SortSublistDown
                        Cmd_Sort(ESortDirection.Down)
                    Case ECmdsSelection.DeleteNodes
                        Cmd_DeleteSelectedNodes()
                    Case ECmdsSelection.ShrinkList
                        Cmd_Resize(-1)
                    Case ECmdsSelection.EnlargeList
                        Cmd_Resize(1)
                    Case ECmdsSelection.Indent
                        Cmd_Indent()
                    Case ECmdsSelection.Outdent
                        Cmd_Outdent()
                    Case ECmdsSelection.MoveNodeUp
                        Cmd_MoveNode(-1)
                    Case ECmdsSelection.MoveNodeDown
                        Cmd_MoveNode(1)
                    Case ECmdsSelection.Focus
                        Cmd_Focus()
                    Case ECmdsSelection.FocusOnRoot
                        Cmd_FocusOnRoot()
                    Case ECmdsSelection.AddColumn
                        Cmd_AddColumn()
                End Select
        End Select
        ' Runs after every dispatch, including unmatched ones, so that command enabled states
        ' follow the new view state.
        ReviewCmdEnablings()
    End Sub

#Region "Find"
    ''' <summary>
    ''' The dialog is pre-filled with the previous search options. State is updated and the search
    ''' run only when the user confirms with OK and a non-empty string.
    ''' </summary>
    Public Sub Cmd_Find()
        Dim frm As New WFind

        frm.p_bWholeWord = m_bFind_WholeWord
        frm.p_bCaseSensitive = m_bFind_CaseSensitive
        frm.p_sText = m_sFind_String


        If frm.ShowDialog(FindForm()) = Windows.Forms.DialogResult.OK And frm.p_sText <> "" Then
            ' Records in a global bit set that the find feature was used, by OR-ing in its flag.
            RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = _
             RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.Find
            m_sFind_String = frm.p_sText
            If Not frm.p_bCaseSensitive Then
                ' The string is stored lower-cased for a case-insensitive search, because FindFrom
                ' lower-cases each note's text before calling IndexOf.
                m_sFind_String = m_sFind_String.ToLower
            End If
            m_bFind_CaseSensitive = frm.p_bCaseSensitive
            m_bFind_WholeWord = frm.p_bWholeWord
            ' A new search always starts at offset 0 of the first note in the source list.
            FindFrom(m_NoteSource.Notes.Note(0), 0)
        End If
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Resumes from the caret's note. The caret offset is converted to an index into the note's
    ''' plain text, and because a successful match leaves the caret at its end, the next search
    ''' begins after that match.
    ''' </summary>
    Public Sub Cmd_FindNext()
        If p_bFindNextAvailable And p_nodeCaretAt IsNot Nothing Then
            FindFrom(p_nodeCaretAt.m_noteBoundTo, p_nodeCaretAt.m_noteBoundTo.CExactToObjectIndex(p_ceCaretOffset))
        End If
    End Sub


    ''' <summary>
    ''' Scans notes in p_noteBelow order. oiAt applies only to the first note and is reset to 0 for
    ''' each later note. A message is shown if no note below the start contains a match.
    ''' </summary>
    Public Sub FindFrom(ByVal ntAt As CNote, ByVal oiAt As Int32)
        Dim bFound As Boolean = False
        Do While ntAt IsNot Nothing
            Dim sContent As String = ntAt.GetPlainTextCe
            ' Skips empty notes and notes whose starting offset is already at or past the end of
            ' their text.
            If sContent <> "" And oiAt < sContent.Length Then
                If Not m_bFind_CaseSensitive Then
                    sContent = sContent.ToLower
                End If
                Dim iObjAt As Int32
                Dim iOEAt As Int32 = 0
                Dim iEndOEAt As Int32 = 0
                iObjAt = -1

                Do
                    Dim ceContentBegin As Int32 = 0
                    Dim ceContentFinish As Int32 = 0

                    iObjAt = sContent.IndexOf(m_sFind_String, oiAt)
                    If iObjAt <> -1 Then
                        iOEAt = iObjAt
                        ' iEndOEAt is the index of the last matched character, so the end is
                        ' converted with iEndOEAt + 1. For example, a 3-character match at index 4
                        ' gives iEndOEAt 6 and converts index 7.
                        iEndOEAt = iOEAt + m_sFind_String.Length - 1
                        ceContentBegin = ntAt.OeToCe(iOEAt, CNote.EFavour.Start)
                        ceContentFinish = ntAt.OeToCe(iEndOEAt + 1, CNote.EFavour.Finish)
                        ' A whole-word match needs a clean edge on each side. An edge is clean
                        ' when it is at the text's edge, next to a space, or at a content boundary
                        ' that the note reports.
                        If m_bFind_WholeWord Then
                            Dim bLeftOK As Boolean = False
                            If iOEAt = 0 Then
                                bLeftOK = True
                            ElseIf sContent.Chars(iOEAt - 1) = " "c Then
                                bLeftOK = True
                            Else
                                bLeftOK = ntAt.IsCeAtContentBoundary(ceContentBegin)
                            End If
                            Dim bRightOK As Boolean = False
                            ' True when the match ends on the final character of the text.
                            If iEndOEAt >= sContent.Length - 1 Then
                                bRightOK = True
                            ElseIf sContent.Chars(iEndOEAt + 1) = " "c Then
                                bRightOK = True
                            Else
                                bRightOK = ntAt.IsCeAtContentBoundary(ceContentFinish)
                            End If

                            bFound = bLeftOK And bRightOK
                        Else
                            bFound = True
                        End If

                        If bFound Then
                            ' The note is expanded and the view reformatted so that a node exists
                            ' for it before the lookup by key.
                            ntAt.ExpandToVisibility()
                            Reformat()
                            Dim node As CNode = FindNodeFromKey(ntAt.p_sKey)
                            If node IsNot Nothing Then
                                Dim epStart As CEndPoint = node.MakeEndPoint(node.CeToBe(ceContentBegin))
                                Dim epFin As CEndPoint = node.MakeEndPoint(node.CeToBe(ceContentFinish))

                                InvalidateSelectionAndCaret()
                                SetContentSelection(epStart, epFin)
                                ' The caret is placed at the match's end, which gives Cmd_FindNext
                                ' its restart point.
                                SetCharacterEntryLocationFromKeyAndCe(ntAt.p_sKey, ceContentFinish)
                                InvalidateSelectionAndCaret()
                            End If
                            Exit Do
                        Else
                            oiAt += m_sFind_String.Length
                            ' When a match fails the whole-word test, scanning of this note stops
                            ' once the offset reaches the last character.
                            If oiAt >= sContent.Length - 1 Then
                                Exit Do
                            End If
                        End If
                    Else
                        Exit Do

                    End If

                Loop

                If bFound Then Exit Do
            End If
            ntAt = ntAt.p_noteBelow
            oiAt = 0
        Loop

        If Not bFound Then
            MsgBox("'" + m_sFind_String + "' not found.", , "Not found.")
        End If
        ReviewCmdEnablings()
    End Sub
#End Region
#End Region 'Commands

#Region "Focus"
    ''' <summary>
    ''' A note is focused by binding the view to its parent list under the note's key. Nothing
    ''' focuses the root list with an empty key.
    ''' </summary>
    Public Sub FocusOn(ByVal ntFocus As CNote)
        ClearSelectionAndCaret()
        If ntFocus IsNot Nothing Then
            BindTo(ntFocus.p_notesParent, ntFocus.p_sKey)
        Else
            BindTo(m_NoteSource.Notes, "")
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' The focus change is built as a record holding the old key, the new key and the current
    ''' selection. It is applied with Redo and then handed to the record center so that it can be
    ''' undone.
    ''' </summary>
    Public Sub Cmd_Focus()
        Dim nodeFocus As CNode
        nodeFocus = GetSoloIndicatedNode()
        If nodeFocus IsNot Nothing Then
            ' Sets the change-focus bit in the global feature flags.
            RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.ChangeFocus
            Dim recFocus As New CRecord_Focus(Me, p_skeySoleReqiredNode, nodeFocus.p_sKey, MakeSelRecFromCurrentSelection, New CSelectionRecord_None)
            recFocus.Redo(WaspPad.central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(recFocus)
        End If
    End Sub
    Public Sub Cmd_FocusOnRoot()
        ' An empty key stands for focusing on the root list, matching the Nothing case in FocusOn.
        Dim recFocus As New CRecord_Focus(Me, p_skeySoleReqiredNode, "", MakeSelRecFromCurrentSelection, New CSelectionRecord_None)
        recFocus.Redo(WaspPad.central.ERecActions.UpdateAndSelect)
        m_RecordCenter.AddAction(recFocus)
    End Sub

#Region "WindowParent container stuff"
    Public ReadOnly Property p_scsArea() As Rectangle Implements IWindowParent.p_scsArea
        Get
            Return p_ViewRect
        End Get
    End Property

    ''' <summary>
    ''' Always reports true, and the setter discards the value it is given.
    ''' </summary>
    Public Property p_bIsVallid() As Boolean Implements INodelistContainer.p_bIsVallid
        Get
            Return True
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property
#End Region
#End Region

#Region "Top bitty stuff"

    ''' <summary>
    ''' Pairs a rack of nodes with an end point so the two can be passed around as one value.
    ''' </summary>
    Public Class CTopBit
        Friend m_rn As CRackOfNodes
        Friend m_ep As CEndPoint

        Public Sub New(ByVal rn As CRackOfNodes, ByVal ep As CEndPoint)
            m_rn = rn
            m_ep = ep
        End Sub
    End Class


#End Region

    Public Class CTimerScroll
    End Class

    Public Enum EAllwaysPropogate
        Yes = 0
        No = 1
    End Enum

    Public Enum EDelType
        Del = 0
        BckSpace = 1
    End Enum

    Public Enum EEnsureAlleastOneBlock
        Yes = 0
        no = 1
    End Enum

    Public Enum EMoveChildrenToNew
        Yes = 0
        No = 1
    End Enum

    Public Enum ESelType
        None = 0
        Content = 1
        Nodes = 2
        Insertion = 3
    End Enum

    Public Enum ESetPermanentX
        Yes = 0
        No = 1
    End Enum

    Public Enum ESoloBindingState
        None = 0
        Nodes_SoloNode = 1
        Nodes_SoloSubList = 2
        PseudoInsertionAtSoloNode = 3
        PseudoInsertionAtSoloSubList = 4
    End Enum

    Public Enum ESweepMode
        None = 0
        SelectingNodeHandles = 1
        AltNodeHandles = 2
        SelectingContent = 3
        Captor = 4
    End Enum

    Public Delegate Sub Event_EditNavigationgEventHandler(ByVal sender As Object, ByVal e As WaspPad.Navigate.CEventArgs_Navigate)
    Public Delegate Sub Event_NodeAltClickEventHandler(ByVal sender As Object, ByVal e As CEventArgs_Node)
    Public Delegate Sub Event_NodeDoubleClickEventHandler(ByVal sender As Object, ByVal e As CEventArgs_Node)
    Public Delegate Sub Event_RequestFocusEventHandler(ByVal sender As Object, ByVal e As CEventArgs_RequestFocus)
    Public Delegate Sub Event_UnusedNodeNavigationEventHandler(ByVal sender As Object, ByVal e As WaspPad.Navigate.CEventArgs_Navigate)
    ''' <summary>
    ''' Signature for a callback that receives a single rectangle.
    ''' </summary>
    Public Delegate Sub MyInvlaidateDelegateType(ByVal r As Rectangle)

End Class
End Namespace
