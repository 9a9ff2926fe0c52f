' Presents the notes of a CNoteBook as a scrollable tree of CNode lists held in a CRackOfNodes,
' and tracks a caret (m_natCaret), a selection (m_Selection), find settings and a fading sponsor
' window. GetSelectionType reduces the selection and caret state to one ESelType.
' ReviewCmdEnablings reads that value to switch the edit, insert and selection commands on or off,
' so it runs again whenever the caret moves through SetCharacterEntryLocation.
' CopySelectionToSerializableObject turns either kind of selection into a CNoteListImg, which it
' writes both as a binary clipboard buffer and as plain text. CopyEverythingButNodeTreeBinding and
' CopyNodeTreeBinding are meant to be called in that order to clone a tree: shared resources
' first, then the node binding.
Option Strict Off
Option Explicit On


Imports RegVerLib
Imports WaspPad.general
Imports WaspPad.management
Imports WaspPad.NoteTree


Namespace NodeView
Partial Friend Class CTree
	Inherits CMargined
	Implements WaspPad.Cmds.ICmdHandler
	Implements WaspPad.Window.IWindowParent
	Implements INodelistContainer

    Private Const k_iInitialScale As Integer = 0


#Region "initialization"

    Friend m_bShowExpanders As Boolean = True
    Friend m_RecordCenter As WaspPad.central.CRecordCenter
    ''' <summary>
    ''' The rack of notes this tree shows. ForceTotalExpansion points it at the whole notebook's
    ''' top-level notes, CopyNodeTreeBinding copies it from another tree, and Unbind sets it to
    ''' Nothing.
    ''' </summary>
    Private m_rackofnotesBoundTo As WaspPad.NoteTree.CRackOfNotes
    Friend m_NoteSource As WaspPad.NoteTree.CNoteBook
    Private WithEvents c_hscroll As System.Windows.Forms.HScrollBar
    Private WithEvents c_vscroll As System.Windows.Forms.VScrollBar
    Private WithEvents m_suspender As CSuspender
    Private m_sizeData As System.Drawing.Size
    Private m_imglistUser As System.Windows.Forms.ImageList
    ''' <summary>
    ''' Top-level node rack. Unbind replaces it with a fresh empty rack owned by this tree,
    ''' CopyNodeTreeBinding fills it from another tree, and p_bIsSoloBound reads its solo-binding
    ''' flag.
    ''' </summary>
    Private m_zNodes As CRackOfNodes
    Friend m_ptDataOffset As System.Drawing.Point 'amount scrolled right and down
    Private m_bHideSelection As Boolean


    Private m_rectVisible As System.Drawing.Rectangle
    Private m_bVscrollVisible As Boolean
    Private m_bHscrollVisible As Boolean

#End Region


#Region "Events"

    Public Event Event_UnusedNodeNavigation As Event_UnusedNodeNavigationEventHandler
    Public Event Event_EditNavigation As Event_EditNavigationgEventHandler
    Public Event Event_NodeDoubleClick As Event_NodeDoubleClickEventHandler
    Public Event Event_NodeAltClick As Event_NodeAltClickEventHandler
    Friend Event Event_NodeSelectionChanged As WaspPad.general.EventType_NoArgs
    Public Event Event_RequestFocus As Event_RequestFocusEventHandler
    Friend Event Event_RequestRootFocus As WaspPad.general.EventType_NoArgs


    Private Sub MyInvalidate(ByVal r As Rectangle)
        Invalidate(r)
    End Sub
    ''' <summary>
    ''' Uses VB string comparison, so a find string that is Nothing counts as "" and gives False.
    ''' ReviewCmdEnablings also requires a caret before it enables FindNext.
    ''' </summary>
    Public ReadOnly Property p_bFindNextAvailable() As Boolean
        Get
            Return m_sFind_String <> ""
        End Get
    End Property
#End Region 'Events

#Region "FocusTarget"
    ''' <summary>
    ''' Exposed through p_skeySoleReqiredNode and carried over to clones by CopyNodeTreeBinding.
    ''' </summary>
    Friend m_skeyFocussedNode As String
    Friend m_RenderDest As WaspPad.general.ERenderDest
    Friend m_sFind_String As String
    Friend m_bFind_CaseSensitive As Boolean
    Friend m_bFind_WholeWord As Boolean
    Friend m_MyInvalidateDelegate As MyInvlaidateDelegateType
    Friend m_registry As TRegAccess(Of ERegValues)
    Friend m_TempStore As WaspPad.management.CTempStore
    ''' <summary>
    ''' While this is the default empty Rectangle, p_ViewRect falls back to the client area. Any
    ''' other value redirects view-width calculations such as GetIndentAmountFromIndent to this
    ''' rectangle.
    ''' </summary>
    Friend m_rectPrint As System.Drawing.Rectangle
    Public Sub OnRequestFocus(ByVal skey As String)
        'must be called when the node who deserve to have the focus center receives focus
        '(as oppossed to another node taking focus subsequent to a mouse or keyboard motion (thence the name "requesting")
        'used only for obliterating focus when moving from node tree to note tree
        'in that case, and also in reverse of that case, the only thing that needs to persist is the position of the caret
        'so the CNode that is expomsed usually when the tree has the focus may not in one of the cases have the focus
        'so that the rendering is generic, that node will be considered the Caret Node. It should render it's highlights then
        'if a tree is bound to a primary note, it is also guaranted to be regarded as bound if the carey happens to not be rootly
        '(the selected node might be a sub node of a bound subtree, but the caret is always  held, along with the targetednode,
        'within (in its subtrewe like a caret in it's node) the primary bound root node.
        RaiseEvent Event_RequestFocus(Me, New CEventArgs_RequestFocus(skey))
    End Sub
    Public Sub OnRequestRootFocus()
        RaiseEvent Event_RequestRootFocus(Me, New System.EventArgs())
    End Sub
    Public ReadOnly Property p_skeySoleReqiredNode() As String Implements INodelistContainer.p_skeySoleReqiredNode
        Get
            Return m_skeyFocussedNode
        End Get
    End Property
    Public Sub CheckTreeIntegrity()
    End Sub
    ''' <summary>
    ''' Each call advances the sponsor fade by one step. When FadeTick reports False the reference
    ''' is dropped, so every later tick returns False without touching a window until a new sponsor
    ''' is assigned.
    ''' </summary>
    Public Function SponsorTick() As Boolean
        'called from central 
        Dim bResult As Boolean = False
        If m_wSponsor IsNot Nothing Then
            bResult = m_wSponsor.FadeTick()
            If bResult = False Then m_wSponsor = Nothing
        End If
        SponsorTick = bResult
    End Function
    ''' <summary>
    ''' The sponsor is invalidated before it is released, so the area it covered gets repainted.
    ''' </summary>
    Public Sub HideSponsor()
        If m_wSponsor IsNot Nothing Then
            m_wSponsor.Invalidate()
            m_wSponsor = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Does nothing when no sponsor window exists. Otherwise it stores the fade level and repaints
    ''' the sponsor.
    ''' </summary>
    Public Sub SetSponsorFade(ByVal nFade As Double)
        'called from central 
        If m_wSponsor IsNot Nothing Then
            m_wSponsor.p_nFade = nFade
            m_wSponsor.Invalidate()
        End If
    End Sub


    Public Property p_bShowExpanders() As Boolean
        Get
            p_bShowExpanders = m_bShowExpanders
        End Get
        Set(ByVal value As Boolean)
            m_bShowExpanders = value
        End Set
    End Property

    ''' <summary>
    ''' The new tree shares this tree's image list, record center, command repository, registry and
    ''' temp store, and the very same autoscroll timer instance. Note source and scale are copied
    ''' across. Its nodes, bound rack and focus key are left empty until CopyNodeTreeBinding is
    ''' called.
    ''' </summary>
    Public Function CopyEverythingButNodeTreeBinding() As CTree
        Dim ret As New CTree(m_imglistUser, m_RecordCenter, Me.m_CmdManager_Repository, Me.c_timerAutoScroll, m_registry, Me.m_TempStore)
        ret.m_NoteSource = m_NoteSource
        ret.m_iScale = m_iScale
        Return ret
    End Function
    ''' <summary>
    ''' Takes over the focus key and bound rack by reference, then copies the source tree's node
    ''' list into this tree's own rack.
    ''' </summary>
    Public Sub CopyNodeTreeBinding(ByVal treeSource As CTree)
        Me.m_skeyFocussedNode = treeSource.m_skeyFocussedNode
        Me.m_rackofnotesBoundTo = treeSource.m_rackofnotesBoundTo
        Me.m_zNodes.CopyFrom(treeSource.Nodes)
    End Sub
    ''' <summary>
    ''' Rebinds to the notebook's full top-level note list. Sublists are populated before the
    ''' expansion is forced, so expansion has child nodes to open.
    ''' </summary>
    Public Sub ForceTotalExpansion()
        m_rackofnotesBoundTo = m_NoteSource.Notes
        With m_zNodes
            .EnsureSubListPopulation()
            .ForceTotalExpansion()
        End With
    End Sub

    ''' <summary>
    ''' The selection and caret are cleared first, while the nodes they point into still exist.
    ''' After the old list is cleared and repainted, a new empty rack replaces it, so later code
    ''' that uses m_zNodes finds an empty rack rather than Nothing.
    ''' </summary>
    Public Sub Unbind()
        ClearSelectionAndCaret()
        Nodes.Clear()
        Invalidate()
        m_rackofnotesBoundTo = Nothing
        m_nodeDownOn = Nothing
        m_zNodes = New CRackOfNodes(Me)
        ClearEveryThing()
    End Sub
    ''' <summary>
    ''' Notes without a node in this tree are ignored. For a note that has one, only that node's
    ''' header line is invalidated, not the whole list.
    ''' </summary>
    Public Sub InvalidateNoteContents(ByVal note As WaspPad.NoteTree.CNote)
        Dim nd As CNode = FindNodeFromKey(note.p_sKey)
        If nd IsNot Nothing Then
            nd.InvalidateHeaderLine()
        End If

    End Sub

    ''' <summary>
    ''' Picks the list to reformat: the parent list of the node keyed by skeyCommonBaseNote, or the
    ''' top-level p_Nodes when the key is "" or has no node. For example, key "" reformats the top
    ''' level. The affected node's header is reformatted before the list, so the list pass sees its
    ''' new size.
    ''' </summary>
    Public Sub ReformatAndInvallidate(ByVal nodeAffected As CNode, ByVal skeyCommonBaseNote As String)
        Dim rn As CRackOfNodes = Nothing
        Dim nd As CNode
        If skeyCommonBaseNote <> "" Then
            nd = FindNodeFromKey(skeyCommonBaseNote)
            If nd IsNot Nothing Then rn = nd.p_nodesParent
        End If
        If rn Is Nothing Then rn = p_Nodes

        If nodeAffected IsNot Nothing Then
            nodeAffected.ReformatHeader_PropogateResizes_AndInvalidate()
        End If

        If rn IsNot Nothing Then
            Me.ReformatOneNodeListAndPropagateResizeWithInvalidation(rn)
        End If
    End Sub

    ''' <summary>
    ''' A selection takes precedence over the caret. A selection whose type is neither Content nor
    ''' Nodes falls through to None, and a caret alone gives Insertion.
    ''' </summary>
    Public Function GetSelectionType() As ESelType
        If m_Selection IsNot Nothing Then
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content : Return ESelType.Content
                Case ESelectionType.Nodes : Return ESelType.Nodes
            End Select
        ElseIf p_nodeCaretAt IsNot Nothing Then
            Return ESelType.Insertion
        End If
        Return ESelType.None
    End Function

    ''' <summary>
    ''' Looks up the font table entry for the top-level list's net relative scale, so the result
    ''' follows zooming.
    ''' </summary>
    Public ReadOnly Property p_iBaseFontHeight() As Integer
        Get
            Return modScale.GetFont(Nodes.p_iNetRelScale).m_scFontHeight
        End Get
    End Property

    Private m_iScale As Integer
    Private m_pixelFontSize As Integer 'Height in graphic co-ordinates of the font. size in pixels.
    Private m_rDataHeightOverhead As Double
    Friend m_scPageWidth As Integer
    Friend m_scTotalPageWidth As Integer
    Friend m_Selection As CSelection

    'graph paper to work with
    Friend m_graphicsAdhoc As Graphics


    ''' <summary>
    ''' Comparing to Nothing tests for the default all-empty Rectangle.
    ''' </summary>
    Public ReadOnly Property p_ViewRect() As Rectangle
        Get
            If m_rectPrint = Nothing Then
                Return ClientRectangle
            Else
                Return m_rectPrint
            End If
        End Get
    End Property

    ''' <summary>
    ''' The base height comes from the constant k_iFontHeight, while the cap uses the scaled
    ''' p_iBaseFontHeight. If the cap falls below that height in a narrow view, deeper indents
    ''' shrink the result instead of growing it. For example, width 300 and base font height 12 give
    ''' rMax = min(198, 240) = 198, so iIndent 20 yields height + 0.5 * (198 - height). The Double
    ''' result is implicitly rounded to Integer.
    ''' </summary>
    Public Function GetIndentAmountFromIndent(ByVal iIndent As Integer) As Integer
        Dim rHalfwayIndent, height, rMaxByFont, rFactor, rMax As Double
        height = k_iFontHeight
        ' rMax is the ceiling for indentation: two thirds of the view width, capped at 20 base
        ' font heights.
        rMax = p_ViewRect.Width * 0.66
        rMaxByFont = p_iBaseFontHeight * 20
        If rMax > rMaxByFont Then rMax = rMaxByFont
        rHalfwayIndent = 20
        ' With rHalfwayIndent = 20, rFactor = 1 - 1/(iIndent/20 + 1) rises from 0 toward 1 without reaching
        ' it. An indent of 0 gives the font height, 20 gives halfway, e.g. height + 0.5 * (rMax -
        ' height), and deeper indents approach but never exceed rMax.
        rFactor = 1 + -1 / ((iIndent / rHalfwayIndent) + 1)
        Return height + rFactor * (rMax - height)
    End Function

    Private m_natCaret As CAt
    Private m_caret As CCaret
    ''' <summary>
    ''' Horizontal caret position recorded by SetCharacterEntryLocation only when ESetPermanentX.Yes
    ''' is passed. Calls passing No keep the earlier value.
    ''' </summary>
    Private m_dAtPermanentX As Integer
    Friend m_CmdManager_Repository As WaspPad.Cmds.CCmdManager_Repository

    Friend m_wSponsor As WaspPad.Window.CWindow_Sponsor
    Friend m_wCaptured As WaspPad.Window.CWindow

#End Region 'FocusTarget

#Region "Properties"
#End Region

#Region "Operations"


    ''' <summary>
    ''' Each of the three command managers is skipped when it is Nothing. Edit commands are reviewed
    ''' only while the edit manager is enabled.
    ''' </summary>
    Public Sub ReviewCmdEnablings()

        Dim cmEdit As WaspPad.Cmds.CCmdManager = p_cmEdit
        With cmEdit

            If cmEdit IsNot Nothing AndAlso .p_bEnabled Then
                Dim bCutCopy As Boolean
                Dim bPastable As Boolean
                Dim dob As IDataObject
                Dim selType As ESelType = GetSelectionType()
                ' Cut and copy need a real selection. A bare insertion caret is not enough.
                bCutCopy = (selType = ESelType.Content Or selType = ESelType.Nodes)
                bPastable = False
                ' Paste is possible when the clipboard holds this program's CSerializableBuffer, a
                ' string or a bitmap.
                dob = Clipboard.GetDataObject()
                If dob IsNot Nothing Then
                    If dob.GetDataPresent(GetType(CSerializableBuffer)) Or _
                        dob.GetDataPresent(GetType(String)) Or _
                        dob.GetDataPresent(DataFormats.Bitmap) Then
                        bPastable = True
                    End If
                End If

                .SetCmdEnableState(ECmdsEdit.Cut, bCutCopy)
                .SetCmdEnableState(ECmdsEdit.Copy, bCutCopy)
                ' Any selection type other than None, including a bare caret, gives paste a
                ' target.
                .SetCmdEnableState(ECmdsEdit.Paste, selType <> ESelType.None And bPastable)

                Dim bFormatting As Boolean = False

                ' Properties apply only with a caret and no selection. The block under the caret's
                ' offset decides whether its content exposes properties.
                If m_natCaret IsNot Nothing And m_Selection Is Nothing Then
                    Dim block As IBlock = m_natCaret.m_nodeAt.GetBlockFromBe(m_natCaret.m_beAt)
                    If block IsNot Nothing Then
                        bFormatting = block.p_contentBound.p_bPropertiesAvailable
                    End If
                End If

                .SetCmdEnableState(ECmdsEdit.Properties, bFormatting)

                .SetCmdEnableState(ECmdsEdit.Find, True)
                ' Find is always enabled, but FindNext needs both a stored find string and a caret
                ' to start from.
                .SetCmdEnableState(ECmdsEdit.FindNext, p_bFindNextAvailable And Not p_nodeCaretAt Is Nothing)
            End If
        End With

        Dim cmInsert As WaspPad.Cmds.CCmdManager = p_cmInsert
        With cmInsert

            If cmInsert IsNot Nothing Then
                ' Inserting objects needs a caret or a content selection. A node selection
                ' disables all four insert commands.
                Dim bInsertable As Boolean = (Me.GetSelectionType() = ESelType.Insertion Or _
                                    Me.GetSelectionType() = ESelType.Content)

                .SetCmdEnableState(ECmdsInsert.Chckbox, bInsertable)
                .SetCmdEnableState(ECmdsInsert.URL, bInsertable)
                .SetCmdEnableState(ECmdsInsert.Picture, bInsertable)
                .SetCmdEnableState(ECmdsInsert.Clip, bInsertable)
            End If
        End With
        Dim cmSelection As WaspPad.Cmds.CCmdManager = p_cmSelection
        With cmSelection
            If cmSelection IsNot Nothing Then
                Dim bSelectionPresent As Boolean = GetSelectionType() <> ESelType.None
                Dim bSelectedNodes As Boolean = GetSelectionType() = ESelType.Nodes
                Dim bSoloIndicated As Boolean = False
                Dim bSoloExpandable As Boolean = False
                ' A single indicated node enables the same structural commands as a node
                ' selection.
                If GetSoloIndicatedNode() IsNot Nothing Then
                    bSoloIndicated = True
                    bSoloExpandable = GetSoloIndicatedNode().m_noteBoundTo.Notes.Count > 0

                End If
                ' Move, delete, indent and outdent accept either a node selection or a single
                ' indicated node. AddColumn needs a node selection, focus and sorting need the
                ' single node, and FocusOnRoot is enabled only while the tree is solo-bound.
                .SetCmdEnableState(ECmdsSelection.MoveNodeUp, bSelectedNodes Or bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.MoveNodeDown, bSelectedNodes Or bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.AddColumn, bSelectedNodes)
                .SetCmdEnableState(ECmdsSelection.DeleteNodes, bSelectedNodes Or bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.Indent, bSelectedNodes Or bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.Outdent, bSelectedNodes Or bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.EnlargeList, bSelectionPresent)
                .SetCmdEnableState(ECmdsSelection.ShrinkList, bSelectionPresent)
                .SetCmdEnableState(ECmdsSelection.Focus, bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.SortSublistUp, bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.SortSublistDown, bSoloIndicated)
                .SetCmdEnableState(ECmdsSelection.FocusOnRoot, p_bIsSoloBound)
            End If
        End With
    End Sub


    Public ReadOnly Property p_bIsSoloBound() As Boolean
        Get
            Return m_zNodes.p_bSoloBinding
        End Get
    End Property

    ''' <summary>
    ''' Wraps the node and offset into a CAt and applies it with the same permanent-x choice.
    ''' </summary>
    Public Sub SetCharacterEntryLocationFromNodeAndBe(ByVal nodeAt As CNode, ByVal exactOffset As Integer, Optional ByVal SetPermanentX As CTree.ESetPermanentX = CTree.ESetPermanentX.Yes)
        SetCharacterEntryLocation(New CAt(nodeAt, exactOffset), SetPermanentX)
    End Sub

    ''' <summary>
    ''' Builds a CNoteListImg from the current selection, then serializes it. Returns Nothing and
    ''' leaves sTextVersion untouched when nothing was collected, including when there is no
    ''' selection.
    ''' </summary>
    Public Function CopySelectionToSerializableObject(ByRef sTextVersion As String) As CSerializableBuffer

        Dim nlist As New CNoteListImg
        Dim ser As CSerializableBuffer = Nothing

        If m_Selection IsNot Nothing Then
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    CopySelectionToSerializableObject = Nothing
                    Dim ceStart As Integer
                    Dim ePFirst, ePLast As CEndPoint
                    Dim rn As CRackOfNodes
                    rn = Me.Nodes
                    ePFirst = m_Selection.m_epTop
                    ePLast = m_Selection.m_epBottom
                    ' Descends while both endpoints point to the same index and have deeper parts,
                    ' so rn ends as the lowest list holding both ends. For example, top 2/5/1 and
                    ' bottom 2/7 descend once into node 2's children, then stop because 5 and 7
                    ' differ.
                    While ePFirst.m_indexAt = ePLast.m_indexAt And ePFirst.p_bHasSub And ePFirst.p_bHasSub
                        rn = rn(ePFirst.m_indexAt).Nodes
                        ePFirst = ePFirst.m_epSub
                        ePLast = ePLast.m_epSub
                    End While
                    Dim ndTop As CNode
                    ndTop = m_Selection.m_epTop.GetNodeAt(Me)
                    ' The start offset is taken at the deepest link of the top endpoint and
                    ' converted on the node that endpoint leads to. Only the first note copied
                    ' receives it, and every later note starts at 0.
                    ceStart = ndTop.BeToCe(ePFirst.p_epLast.m_beOffset)
                    Dim indexCurr As Integer = ePFirst.m_indexAt
                    ' When the start lies deeper than rn, the note that contains it is skipped in
                    ' rn. Copying then works from the deepest list upward: the deepest list from
                    ' the start index on, and each shallower list from the sibling after the
                    ' containing note.
                    If ePFirst.p_bHasSub Then
                        indexCurr += 1
                        Dim zTopBits As Collections.ObjectModel.Collection(Of CTopBit) = _
                          New Collections.ObjectModel.Collection(Of CTopBit)
                        Dim rnInner As CRackOfNodes = rn
                        Dim epe As CEndPoint = ePFirst
                        While epe.p_bHasSub
                            rnInner = rnInner(epe.m_indexAt).Nodes
                            epe = epe.m_epSub
                            zTopBits.Insert(0, New CTopBit(rnInner, epe))
                        End While
                        Dim bIsFirst As Boolean = True
                        For Each bit As CTopBit In zTopBits
                            Dim indexInFirstIfDeep As Integer
                            If bIsFirst Then
                                indexInFirstIfDeep = bit.m_ep.m_indexAt
                            Else
                                indexInFirstIfDeep = bit.m_ep.m_indexAt + 1
                            End If

                            For indexInLeaf As Integer = indexInFirstIfDeep To bit.m_rn.Count - 1
                                nlist.m_zSubNotes.Add(New CNoteImg(bit.m_rn(indexInLeaf).m_noteBoundTo, ceStart))
                                ceStart = 0
                            Next
                            bIsFirst = False
                        Next
                    End If

                    For index As Integer = indexCurr To ePLast.m_indexAt - 1
                        nlist.m_zSubNotes.Add(New CNoteImg(rn.Item(index).m_noteBoundTo, ceStart))
                        ceStart = 0
                    Next

                    ' The last note is cut at the bottom endpoint, and it gets ceStart only when
                    ' it is also the first note copied.
                    nlist.m_zSubNotes.Add(New CNoteImg(rn.Item(ePLast.m_indexAt), ePLast, ceStart))
                    ceStart = 0
                    ' Only content copies are marked sticky; node copies leave the flag as it was.
                    nlist.m_bSticky = True
                Case ESelectionType.Nodes
                    Dim rn As CRackOfNodes
                    ' Each selection bit is an inclusive index range within the common parent
                    ' list, and whole notes are copied for each index.
                    rn = m_Selection.m_rnSelectParent
                    For Each NodeSelectiongBit As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
                        For index As Integer = NodeSelectiongBit.m_indexTop To NodeSelectiongBit.m_indexBottom
                            nlist.m_zSubNotes.Add(New CNoteImg(rn.Item(index).m_noteBoundTo))
                        Next
                    Next
            End Select
        End If


        ' A content selection always adds at least its last note, so only a missing or
        ' unrecognized selection reaches here empty.
        If nlist.m_zSubNotes.Count > 0 Then
            Dim sStream As New IO.MemoryStream
            Dim write As New IO.BinaryWriter(sStream)
            ' The writer targets an in-memory stream and reads the note source's multi-file,
            ' opened with FileMode.Open and shared read access.
            Dim w As New CWriter(write, Nothing, EImgDest.Stream, New SubStreams.CMultiStream_Delaid(m_NoteSource.p_sMultiFile, IO.FileMode.Open, SubStreams.EFileShare.Read_Shared), p_treeParent.m_NoteSource.p_TempStore)

            ' Keys are cleared in the image before it is written, and the writer's m_msSource is
            ' closed once writing is done.
            nlist.ClearKeys()
            nlist.WriteToBw_io(w)
            w.m_msSource.Close()

            ' The binary form is tagged "NodeImgList" and holds the whole written stream.
            ser = New CSerializableBuffer("NodeImgList", sStream.ToArray)
            Dim zsPara As New Collections.ObjectModel.Collection(Of String)
            nlist.GetCollectionOfParagraphs(zsPara, 0)

            ' Paragraphs are joined with a newline between them and none after the last. For
            ' example, "a" and "b" become "a", newline, "b"; no paragraphs give an empty string.
            Dim s(zsPara.Count - 1) As String
            Dim index As Integer = 0
            For Each sPara As String In zsPara
                If index <> zsPara.Count - 1 Then
                    sPara &= vbNewLine
                End If
                s(index) = sPara
                index += 1
            Next
            sTextVersion = String.Concat(s)
            CopySelectionToSerializableObject = ser
        End If
    End Function

    ''' <summary>
    ''' Skips invalid nodes. For a valid node with a parent list, the whole rectangle of that list
    ''' is repainted.
    ''' </summary>
    Public Sub InvalidateNodesParentSubList(ByVal nd As CNode)
        If nd.p_bIsVallid Then
            Dim rn As CRackOfNodes

            rn = nd.p_nodesParent
            If rn IsNot Nothing Then
                Invalidate(rn.p_cRect)
            End If
        End If
    End Sub
    Public Sub InvalidateCaretEntryPointList()
        If m_natCaret IsNot Nothing Then
            InvalidateNodesParentSubList(m_natCaret.m_nodeAt)
        End If
    End Sub

    ''' <summary>
    ''' The old caret list is invalidated before the caret is dropped, so its highlight gets
    ''' repainted away.
    ''' </summary>
    Public Sub ClearCharEntryPoint()
        InvalidateCaretEntryPointList()
        m_natCaret = Nothing
        ClearCaret(Nothing)
    End Sub


    ''' <summary>
    ''' Invalidates the old caret's list, stores the new position, then invalidates the new list, so
    ''' both places repaint. It then places the caret, optionally records x, scrolls the caret into
    ''' view, and re-reviews commands because the selection type may now be Insertion.
    ''' </summary>
    Public Sub SetCharacterEntryLocation(ByVal nat As CAt, Optional ByVal SetPermanentX As CTree.ESetPermanentX = CTree.ESetPermanentX.Yes)
        InvalidateCaretEntryPointList()
        m_natCaret = nat
        InvalidateCaretEntryPointList()
        EnsureCaretAt(nat)
        If SetPermanentX = CTree.ESetPermanentX.Yes Then m_dAtPermanentX = nat.m_nodeAt.GetScdFromBe(nat.m_beAt).X
        EnsureCaretVisible()
        ReviewCmdEnablings()

    End Sub

    ''' <summary>
    ''' Keeps order, first list then second, and drops empty contents. For example, one empty text
    ''' item and an empty second list give a single new empty CContent_Text with Yes, and an empty
    ''' collection with No.
    ''' </summary>
    Friend Function MergeContentLists(ByVal z1st As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent), ByVal z2nd As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent), ByVal EnsureAlleastOneBlock As CTree.EEnsureAlleastOneBlock) As Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent)
        Dim zMerged As New Collections.ObjectModel.Collection(Of WaspPad.NoteTree.IContent)
        For Each contentFirst As WaspPad.NoteTree.IContent In z1st
            If Not contentFirst.p_bIsEmpty() Then
                zMerged.Add(contentFirst)
            End If
        Next
        For Each contentSecond As WaspPad.NoteTree.IContent In z2nd
            If Not contentSecond.p_bIsEmpty() Then
                zMerged.Add(contentSecond)
            End If
        Next
        If zMerged.Count = 0 And EnsureAlleastOneBlock = CTree.EEnsureAlleastOneBlock.Yes Then
            zMerged.Add(New WaspPad.NoteTree.CContent_Text(""))
        End If
        Return zMerged
    End Function
#End Region

#Region "DragType"

    Friend m_ndPrimeStart As CNode
    Friend m_ndPrimeEnd As CNode
    Friend m_scsDragIndicator As Rectangle

#End Region 'DragType
#Region "Features"

#End Region 'features

#Region "Timers"
    ''' <summary>
    ''' The same timer instance is handed to trees made by CopyEverythingButNodeTreeBinding.
    ''' </summary>
    Friend WithEvents c_timerAutoScroll As System.Windows.Forms.Timer
#End Region 'Timers

#Region "Mouse and Keyboard"

#Region "Mouse"

    ''' <summary>
    ''' Reset to Nothing by Unbind, so no pressed node survives a rebinding.
    ''' </summary>
    Private m_nodeDownOn As CNode
    Private m_scMouseLastAt As System.Drawing.Point
#End Region 'Mouse
#Region "Carret"

#End Region 'Carret
#End Region 'Mouse and Keyboard

#Region "Scroll"


#End Region 'Scroll

#Region "Painting"

    Private Const k_miliHalfCaretFlashPeriod As Integer = 600
    Private m_brushFore_UnSelected As System.Drawing.SolidBrush
    Private m_brushFore_Selected As System.Drawing.SolidBrush
    Private m_brushFore_SelectedOff As System.Drawing.SolidBrush
    Private m_brushLabel_UnSelected As System.Drawing.SolidBrush
    Private m_brushLabel_Selected As System.Drawing.SolidBrush
    Private m_brushLabel_SelectedOff As System.Drawing.SolidBrush
    Private m_brushBack_UnSelected As System.Drawing.SolidBrush
    Private m_brushBack_Selected As System.Drawing.SolidBrush
    Private m_brushBack_SelectedOff As System.Drawing.SolidBrush
    Private m_penFore_UnSelectedOccupied As System.Drawing.Pen
    Private m_penFore_UnSelected As System.Drawing.Pen
    Private m_penFore_Selected As System.Drawing.Pen
    Private m_penFore_SelectedOff As System.Drawing.Pen
    Private m_penDarkFore_UnSelected As System.Drawing.Pen
    Private m_penDashed As System.Drawing.Pen
    Private m_zFonts As Collection

#End Region 'Painting

#Region "Clean up"
#End Region  'clean up

#Region "focus"


    Private m_ndNodeHandleSelectionStart As CNode

#End Region 'focus

#Region "Mouse & keyboard"

    Private m_MouseCaptor As IMouseCaptor


    Private m_hitresultSweepStart As CHitResult
    Private m_epSweepContentDownAt As CEndPoint
    Private m_znsbOriginal As Collections.ObjectModel.Collection(Of CNodeSelectiongBit)
    Friend m_scsLastMouseAt As Point

#End Region  'keybord & mouse


#Region "findnext"

#End Region 'findnext

#Region "repositioning nodelists"

#End Region 'Repositioning nodelists


#Region "Print support"
    Friend m_graphicsPrint As System.Drawing.Graphics
#End Region 'print support

End Class
End Namespace
