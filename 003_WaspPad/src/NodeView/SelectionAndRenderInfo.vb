' Models selections in a node tree and carries per-pass drawing and layout state. A content
' selection is a pair of CEndPoint chains, each a path of indexes down nested node lists that ends
' in an offset, ordered by CEndPoint.Compare. A node selection is a list of inclusive index ranges
' (CNodeSelectiongBit) inside one rack of nodes. CSelection builds and edits both shapes, and a
' CSelectionTraverse made from it lets GetHeaderSelection tell each node, as drawing walks down
' the tree, how much of its header is selected and what traverse to hand its children. CRenderInfo
' and CRecacheInfo carry drawing and re-layout settings copied from parent to child, and
' CAddBlockArgs gathers blocks into lines while summing line and paragraph heights.
Imports WaspPad.general

Namespace NodeView


''' <summary>
''' One level of a position in the tree: m_indexAt picks a node in the list at this level, and
''' m_epSub, when set, continues the path into that node's own list. GetCeAndKey and
''' GetHeaderSelection read only the m_beOffset of the last endpoint in a chain, as an offset into
''' that node's content, and Compare uses it only where both chains end.
''' </summary>
Friend Class CEndPoint
    Friend m_indexAt As Integer = -1
    Friend m_beOffset As Integer = -1
    Friend m_epSub As CEndPoint = Nothing

    ''' <summary>
    ''' Resolves the chain to its deepest node, returns that node's key and sets ceAt by passing the
    ''' last endpoint's offset through the node's BeToCe. When the path leads to no node, the result
    ''' is an empty string and ceAt keeps the caller's value.
    ''' </summary>
    Public Function GetCeAndKey( _
                        ByVal tree As CTree, _
                        ByRef ceAt As Integer _
                    ) As String
        Dim sReturn As String = ""
        Dim nodeEnd As CNode = GetNodeAt(tree)

        If Not nodeEnd Is Nothing Then
            sReturn = nodeEnd.p_sKey
            ceAt = nodeEnd.BeToCe( _
                        p_epLast.m_beOffset, _
                        Nothing, 0, 0 _
                    )
        End If
        Return sReturn
    End Function 'GetCeAndKey()

    Public ReadOnly Property p_bHasSub() As Boolean
        Get
            Return Not m_epSub Is Nothing
        End Get
    End Property

    Public ReadOnly Property p_bNoSub() As Boolean
        Get
            Return (m_epSub Is Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Copies the whole chain, making a new endpoint for every level, so the copy can be edited
    ''' without changing the source.
    ''' </summary>
    Public Function Copy() As CEndPoint
        Copy = New CEndPoint
        Copy.m_indexAt = m_indexAt
        Copy.m_beOffset = m_beOffset
        If Not m_epSub Is Nothing Then _
                    Copy.m_epSub = m_epSub.Copy

    End Function 'Copy()


    ''' <summary>
    ''' Follows the path from the given container: it takes p_Nodes(m_indexAt) at this level, then
    ''' lets the sub endpoint continue from that node. A Nothing at any level makes the result
    ''' Nothing, because the recursive call receives it and skips the lookup.
    ''' </summary>
    Public Function GetNodeAt(ByVal rnp As INodelistContainer) As CNode
        Dim node As CNode = Nothing

        If Not rnp Is Nothing Then
            node = rnp.p_Nodes(m_indexAt)
            If Not m_epSub Is Nothing Then _
                        Return m_epSub.GetNodeAt(node)
        End If
        Return node
    End Function 'GetNodeAt()



    ''' <summary>
    ''' Orders two chains level by level, returning -1, 0 or 1. Equal indexes move the comparison
    ''' one level down. Where only one chain stops, the shorter one is smaller, so a position in a
    ''' node's own content sorts before any position inside its children. Where both stop at the
    ''' same index, the offsets decide. Example: {3, offset 5} against {3, sub {0}} gives -1, and
    ''' {2, offset 9} against {3, offset 0} gives -1 from the index alone.
    ''' </summary>
    Public Function Compare(ByVal ep As CEndPoint) As Integer
        Dim bSubNull As Boolean
        Dim bEPSubNull As Boolean

        'First compare the head index...of the list of the currently demanded level.
        If m_indexAt > ep.m_indexAt Then
            Return 1
        ElseIf m_indexAt < ep.m_indexAt Then
            Return -1
        End If
        'If the head index is the same, check to see which one is less refined.
        bSubNull = m_epSub Is Nothing
        bEPSubNull = ep.m_epSub Is Nothing
        If bSubNull = bEPSubNull Then
            If bSubNull = True Then
                'Compare the content index for header cells.
                If m_beOffset > ep.m_beOffset Then
                    Return 1
                ElseIf m_beOffset < ep.m_beOffset Then
                    Return -1
                End If
                Return 0
            Else
                Return m_epSub.Compare(ep.m_epSub)
            End If
        ElseIf bSubNull = True Then
            Return -1
        Else
            Return 1
        End If
    End Function 'Compare()


    ''' <summary>
    ''' The deepest endpoint of the chain, which holds the offset that is read; for an endpoint
    ''' without a sub this is the endpoint itself.
    ''' </summary>
    Public ReadOnly Property p_epLast() As CEndPoint
        Get
            If m_epSub Is Nothing Then
                Return Me
            Else
                Return m_epSub.p_epLast
            End If
        End Get
    End Property
End Class 'CEndPoint


'Used to hold part of a selection that is made up of whole nodes.
Friend Class CNodeSelectiongBit
    ''' <summary>
    ''' Inclusive bounds within one rack. The defaults -1 and -2 make an empty range, so Invallidate
    ''' on a default bit loops zero times.
    ''' </summary>
    Friend m_indexTop As Integer = -1
    Friend m_indexBottom As Integer = -2

    Public Function Copy() As CNodeSelectiongBit
        Return New CNodeSelectiongBit(m_indexTop, m_indexBottom)
    End Function 'Copy()

    Public Sub New(ByVal indexTop As Integer, ByVal indexBottom As Integer)
        m_indexTop = indexTop
        m_indexBottom = indexBottom
    End Sub 'New

    ''' <summary>
    ''' Stores the two indexes as an inclusive range whatever order they arrive in; for example 7
    ''' and 3 give top 3 and bottom 7.
    ''' </summary>
    Public Sub SetIndexes(ByVal index1 As Integer, ByVal index2 As Integer)
        If index1 > index2 Then
            m_indexTop = index2
            m_indexBottom = index1
        Else
            m_indexTop = index1
            m_indexBottom = index2
        End If
    End Sub 'SetIndexes()

    ''' <summary>
    ''' Asks every node in the inclusive range to redraw its line, skipping indexes for which the
    ''' rack returns Nothing.
    ''' </summary>
    Public Sub Invallidate(ByVal rnParent As CRackOfNodes)
        Dim node As CNode
        Dim index As Integer

        For index = m_indexTop To m_indexBottom
            node = rnParent(index)
            If Not node Is Nothing Then _
                        node.InvalidateTotalLine()
        Next
    End Sub 'Invallidate()
End Class 'CNodeSelectiongBit


'hold content or headers(Nodes) 
Friend Class CSelection
    ''' <summary>
    ''' Chooses which fields count: the Content branches below read m_epTop and m_epBottom, and the
    ''' Nodes branches read the bits and m_rnSelectParent.
    ''' </summary>
    Friend m_selectionType As ESelectionType = ESelectionType.Nodes
    Friend m_epTop As CEndPoint
    Friend m_epBottom As CEndPoint
    ''' <summary>
    ''' Inclusive index ranges in m_rnSelectParent. CheckNodeSelectionBitIntegrity tests that they
    ''' rise strictly without overlap, and GetSiblingNoteGroups reads them in collection order.
    ''' </summary>
    Friend m_zNodeSelectiongBits _
                As System.Collections.ObjectModel.Collection(Of CNodeSelectiongBit) _
                = New ObjectModel.Collection(Of CNodeSelectiongBit)
    ''' <summary>
    ''' The rack whose indexes the bits refer to; IsNodeSelected compares it by reference with a
    ''' node's parent rack.
    ''' </summary>
    Friend m_rnSelectParent As CRackOfNodes

    'Determins if the endpoint is in the selection
    Friend Function IsInContentSelection(ByVal ep As CEndPoint) As Boolean
        Dim bIs As Boolean = False

        If m_selectionType = ESelectionType.Content Then
            Return (ep.Compare(m_epTop) >= 0) _
                        And (ep.Compare(m_epBottom) <= 0)
        End If
        Return bIs
    End Function

    ''' <summary>
    ''' Walks the bits while keeping the previous bottom, starting from -1, so each top must exceed
    ''' the bottom before it and the first top must be at least 0. For example [0,2],[4,5] passes
    ''' while [0,3],[3,5] fails. It returns False when the selection is not of the Nodes type.
    ''' </summary>
    Friend Function CheckNodeSelectionBitIntegrity() As Boolean
        Dim index As Integer = -1
        Dim nsb As CNodeSelectiongBit

        If m_selectionType = ESelectionType.Nodes Then
            For Each nsb In m_zNodeSelectiongBits
                If index >= nsb.m_indexTop Then
                    gStop()
                    Return False
                Else
                    index = nsb.m_indexBottom
                End If
            Next
            Return True
        End If
        Return False
    End Function 'CheckNodeSelectionBitIntegrity()


    'Consolodates bits of whole nodes that might have, imaybe should have
    'already been grouped together.
    Public Sub RationalizeNodeSelectionBits()
        Dim znsbOldBits As _
                    System.Collections.ObjectModel.Collection(Of CNodeSelectiongBit) = Nothing
        Dim nsbMostRecent As CNodeSelectiongBit = Nothing
        Dim nsb As CNodeSelectiongBit

        If m_selectionType = ESelectionType.Nodes Then
            If Not m_rnSelectParent Is Nothing Then
                ' Builds a fresh collection from the old one, dropping any bit with an index
                ' outside 0 to Count - 1. Kept bits are the same objects as in the old collection,
                ' so a merge changes them in place. The bits are not sorted first, so a bit that
                ' overlaps an earlier kept bit other than the last one stays separate.
                znsbOldBits = m_zNodeSelectiongBits
                m_zNodeSelectiongBits = New ObjectModel.Collection(Of CNodeSelectiongBit)
                For Each nsb In znsbOldBits
                    If (nsb.m_indexTop >= 0) And (nsb.m_indexTop < m_rnSelectParent.Count) _
                                And (nsb.m_indexBottom >= 0) And (nsb.m_indexBottom < m_rnSelectParent.Count) _
                            Then

                        If Not nsbMostRecent Is Nothing Then
                            ' A bit that overlaps or directly follows the last kept one is merged
                            ' into it; for example, [2,4] followed by [5,7] becomes [2,7], and
                            ' [2,7] followed by [3,4] stays [2,7]. Only the last kept bit is
                            ' compared, and that object is changed in place.
                            If nsb.m_indexTop <= nsbMostRecent.m_indexBottom + 1 Then
                                nsbMostRecent.m_indexBottom = Math.Max(nsbMostRecent.m_indexBottom, nsb.m_indexBottom)
                            Else
                                m_zNodeSelectiongBits.Add(nsb)
                                nsbMostRecent = nsb
                            End If
                        Else
                            m_zNodeSelectiongBits.Add(nsb)
                            nsbMostRecent = nsb
                        End If
                    End If
                Next
            Else
                ' With no rack to check indexes against, the node selection is dropped by marking
                ' the selection as None.
                m_selectionType = ESelectionType.None
            End If
        End If
    End Sub 'RationalizeNodeSelectionBits()

    ''' <summary>
    ''' Phases of EnsureIncludesNodes' walk over the original bits: Pre before the new range has
    ''' been reached, During while inside it, Post after its end.
    ''' </summary>
    Public Enum EAltState
        Pre
        During
        Post
    End Enum

    ''' <summary>
    ''' Closes nsbInProg at iBot. When it starts right after nsbPrevNew, nsbPrevNew is stretched
    ''' to iBot instead and stays the previous bit; otherwise nsbInProg is added and becomes the
    ''' previous bit. Called with nsbInProg Nothing, it sets nsbPrevNew to Nothing.
    ''' Afterwards nsbInProg is always Nothing.
    ''' </summary>
    Public Sub EndNsb( _
                    ByVal iBot As Integer, _
                    ByRef nsbPrevNew As CNodeSelectiongBit, _
                    ByRef nsbInProg As CNodeSelectiongBit _
                )
        Dim bExtendedAbove As Boolean = False

        ' Example: with nsbPrevNew [2,4], nsbInProg starting at 5 and iBot 8, nsbPrevNew becomes
        ' [2,8] and nsbInProg is dropped; with nsbInProg starting at 6 it is added as [6,8]
        ' instead.
        If Not nsbInProg Is Nothing Then
            If (Not nsbPrevNew Is Nothing) _
                            AndAlso nsbPrevNew.m_indexBottom = nsbInProg.m_indexTop - 1 _
                        Then
                nsbPrevNew.m_indexBottom = iBot
                bExtendedAbove = True
            End If
            nsbInProg.m_indexBottom = iBot
            If Not bExtendedAbove Then m_zNodeSelectiongBits.Add(nsbInProg)
        End If
        If Not bExtendedAbove Then _
                    nsbPrevNew = nsbInProg
        nsbInProg = Nothing
    End Sub

    ''' <summary>
    ''' Replaces every bit with the single range between the two indexes, given in either order. It
    ''' does not look at the selection type, m_rnSelectParent or the old bits.
    ''' </summary>
    Public Sub EnsureIncludesNodes(ByVal i1 As Integer, ByVal i2 As Integer)

        If i2 < i1 Then
            Dim i As Integer = i1
            i1 = i2
            i2 = i
        End If
        m_zNodeSelectiongBits = New ObjectModel.Collection(Of CNodeSelectiongBit)
        m_zNodeSelectiongBits.Add( _
                    New CNodeSelectiongBit(i1, i2) _
                )
    End Sub

    ''' <summary>
    ''' Rebuilds the bits so they cover the indexes found in exactly one of znsbOriginal and the
    ''' range i1 to i2: selected indexes inside the range drop out and unselected ones come in.
    ''' Traced with the original in rising, separate order: [2,4],[8,9] with range 6 to 7 gives
    ''' [2,4],[6,9], and with range 3 to 8 gives [2,2],[5,7],[9,9]. Only new bit objects are created
    ''' or stretched, so znsbOriginal is left untouched and can be passed again with another range.
    ''' </summary>
    Public Sub EnsureIncludesNodes( _
                ByVal i1 As Integer, _
                ByVal i2 As Integer, _
                ByVal znsbOriginal As System.Collections.ObjectModel.Collection(Of CNodeSelectiongBit) _
            )
        Dim nsb As CNodeSelectiongBit
        Dim state As EAltState
        Dim bIsFirstLoop As Boolean
        Dim nsbPrevNew As CNodeSelectiongBit
        Dim nsbInProg As CNodeSelectiongBit

        ' Nothing changes unless this is a node selection with a rack to check indexes against.
        If (m_selectionType = ESelectionType.Nodes) _
                    And (Not m_rnSelectParent Is Nothing) _
                Then

            If i2 < i1 Then
                Dim i As Integer = i1
                i1 = i2
                i2 = i
            End If
            ' The new collection is assigned before the walk, so znsbOriginal may be the
            ' collection that was held here until now.
            m_zNodeSelectiongBits = New ObjectModel.Collection(Of CNodeSelectiongBit)
            bIsFirstLoop = True
            state = EAltState.Pre
            nsbPrevNew = Nothing
            nsbInProg = Nothing
            For Each nsb In znsbOriginal
                ' Original bits with an index outside the rack are skipped, as in
                ' RationalizeNodeSelectionBits.
                If (nsb.m_indexTop >= 0) And (nsb.m_indexTop < m_rnSelectParent.Count) _
                            And (nsb.m_indexBottom >= 0) And (nsb.m_indexBottom < m_rnSelectParent.Count) _
                        Then

                    ' Each original bit is handled in two halves. This first half works at the
                    ' bit's top: it opens a run at i1 where the range begins before the bit and
                    ' closes that run just above the bit if the range also ends before it. In Pre
                    ' or Post it then starts a copy of the bit, and in During it closes the
                    ' range's run just above the bit.
                    If state = EAltState.Pre AndAlso i1 < nsb.m_indexTop Then
                        nsbInProg = New CNodeSelectiongBit(i1, -1)
                        state = EAltState.During
                    End If
                    If state = EAltState.During _
                                        AndAlso i2 < nsb.m_indexTop _
                                    Then

                        If Not nsbInProg Is Nothing Then
                            EndNsb( _
                                        i2, nsbPrevNew, _
                                        nsbInProg _
                                    )
                        Else
                            gStop()
                        End If

                        state = EAltState.Post
                    End If

                    Select Case state
                        Case EAltState.Pre, EAltState.Post
                            nsbInProg = New CNodeSelectiongBit( _
                                                nsb.m_indexTop, _
                                                -1 _
                                            )
                        Case EAltState.During
                            EndNsb( _
                                        nsb.m_indexTop - 1, _
                                        nsbPrevNew, _
                                        nsbInProg _
                                    )
                    End Select

                    ' Second half, at the bit's bottom. If the range starts inside this bit, the
                    ' copied part above i1 is closed at i1 - 1, and if the range ends inside it, a
                    ' copy resumes at i2 + 1. Then in Pre or Post the copy in progress is closed
                    ' at the bit's bottom, and in During a range run restarts just below the bit.
                    If state = EAltState.Pre _
                                        AndAlso i1 <= nsb.m_indexBottom _
                                    Then

                        EndNsb( _
                                    i1 - 1, nsbPrevNew, _
                                    nsbInProg _
                                )
                        state = EAltState.During
                    End If
                    If state = EAltState.During AndAlso i2 <= nsb.m_indexBottom Then
                        nsbInProg = New CNodeSelectiongBit( _
                                            i2 + 1, _
                                            -1 _
                                        )
                        state = EAltState.Post
                    End If

                    Select Case state
                        Case EAltState.Pre, EAltState.Post
                            EndNsb( _
                                        nsb.m_indexBottom, nsbPrevNew, _
                                        nsbInProg _
                                    )
                        Case EAltState.During
                            nsbInProg = New CNodeSelectiongBit( _
                                                nsb.m_indexBottom + 1, _
                                                -1 _
                                            )
                    End Select


                End If

            Next

            ' After the last original bit, a range that was never reached is added whole from i1
            ' to i2, and a range run still open is closed at i2. In Post the last copy was already
            ' closed inside the loop.
            Select Case state
                Case EAltState.Pre
                    nsbInProg = New CNodeSelectiongBit(i1, -1)
                    EndNsb(i2, nsbPrevNew, nsbInProg)

                Case EAltState.During
                    EndNsb(i2, _
                                nsbPrevNew, nsbInProg _
                            )

            End Select


        End If
    End Sub 'EnsureIncludes()


    ''' <summary>
    ''' True only when the node sits in the same rack object as the selection and its index falls
    ''' inside a bit, both ends included. Other selection types and a Nothing node give False.
    ''' </summary>
    Public Function IsNodeSelected(ByVal node As CNode) As Boolean
        Dim nsb As CNodeSelectiongBit
        Dim iNode As Integer

        IsNodeSelected = False
        If ((Not node Is Nothing) _
                    AndAlso (m_selectionType = ESelectionType.Nodes) _
                    AndAlso (node.p_nodesParent Is m_rnSelectParent)) Then

            iNode = node.p_index
            For Each nsb In m_zNodeSelectiongBits
                If (iNode >= nsb.m_indexTop) And (iNode <= nsb.m_indexBottom) Then
                    IsNodeSelected = True
                    Exit For
                End If
            Next
        End If
    End Function 'IsNodeSelected ()


    'Swap the end points poitns if neccessary so that epBot ends up at the Bottom.
    Public Shared Sub EnsureEndPointOrder( _
                ByRef epTop As CEndPoint, _
                ByRef epBot As CEndPoint _
            )
        Dim epx As CEndPoint

        ' Equal endpoints stay as they are. The swap happens only when Compare puts the bottom
        ' strictly before the top, and it goes through the ByRef arguments, so the caller's
        ' variables change.
        If epBot.Compare(epTop) < 0 Then
            epx = epBot
            epBot = epTop
            epTop = epx
        End If
    End Sub

    ''' <summary>
    ''' Puts the selection's own endpoints in order; node selections are left alone.
    ''' </summary>
    Public Sub EnsureEndPointOrder()
        If m_selectionType = ESelectionType.Content Then _
                    EnsureEndPointOrder( _
                            m_epTop, _
                            m_epBottom _
                        )

    End Sub


    '''<summary>
    ''' Return a collection of NoteGroups, One for each sibling list of nodes
    ''' involved in the selection.
    ''' This is used to make notes for selection that is being packed.
    '''</summary>
    Public Function GetSiblingNoteGroups( _
                ByVal tree As CTree _
            ) As System.Collections.ObjectModel.Collection(Of NoteTree.CNoteGroup)
        Dim ret As New System.Collections.ObjectModel.Collection(Of NoteTree.CNoteGroup)
        Dim ep1 As CEndPoint
        Dim ep2 As CEndPoint
        Dim nSibOn As CNode
        Dim noteSib As NoteTree.CNote
        Dim ngSib As NoteTree.CNoteGroup
        Dim index1 As Integer
        Dim index2 As Integer
        Dim nsb As CNodeSelectiongBit
        Dim nsbNext As CNodeSelectiongBit
        Dim nSib As CNode
        Dim iTopOfNext As Integer

        Select Case m_selectionType
            Case ESelectionType.Content
                ' The deepest node of the top endpoint supplies the note list used below.
                nSibOn = m_epTop.GetNodeAt(tree)

                'Create a noteGroup for the partial selection content in the sub feilds.
                '  bu even if there is no sub cells, the selection memeber in the noteGroup
                '  will still be ok for the partial selected content.
                'Goto end of EndPoints where the sub selection end, at the shalowest.
                ep1 = m_epTop
                ep2 = m_epBottom
                ' Walks both chains down together while they share an index and both go deeper,
                ' stopping at the level where they part or where one of them ends.
                Do While Not ep1.m_epSub Is Nothing
                    If ep2.m_epSub Is Nothing Then Exit Do
                    If ep1.m_indexAt <> ep2.m_indexAt _
                                Then Exit Do
                    ep1 = ep1.m_epSub
                    ep2 = ep2.m_epSub
                Loop

                ' A group is built only when the top chain ends at that level; if it still goes
                ' deeper, the Content case returns an empty collection. m_znOn takes the notes
                ' from the top index to the bottom index in the list holding the top node's note,
                ' and m_znAfter takes every later note in that list. Example: stopping at indexes
                ' 2 and 4 in a list of 7 notes gives on 2 to 4 and after 5 to 6.
                If ep1.m_epSub Is Nothing Then
                    noteSib = nSibOn.m_noteBoundTo
                    ngSib = New NoteTree.CNoteGroup

                    For index1 = ep1.m_indexAt To ep2.m_indexAt
                        ngSib.m_znOn.Add( _
                                    noteSib.p_notesParent.Note(index1) _
                                )
                    Next

                    'Do not care of the subs have been selected or not.
                    ret.Add(ngSib)

                    'for the notes after...
                    For index1 = ep2.m_indexAt + 1 _
                                To noteSib.p_notesParent.Count - 1

                        ngSib.m_znAfter.Add( _
                                    noteSib.p_notesParent.Note(index1) _
                                )
                    Next

                End If


            Case ESelectionType.Nodes
                ' index2 is the zero-based position of the following bit, as Collection.Item
                ' expects. Each group's m_znAfter takes the unselected nodes from just below its
                ' bit to just above the next bit, or to the end of the rack for the last bit.
                ' Example: bits [1,2] and [5,6] in a rack of 8 nodes give on 1,2 after 3,4, then
                ' on 5,6 after 7.
                index2 = 1
                For Each nsb In m_zNodeSelectiongBits
                    iTopOfNext = m_rnSelectParent.Count - 1
                    If m_zNodeSelectiongBits.Count > index2 Then
                        nsbNext = m_zNodeSelectiongBits.Item(index2)
                        iTopOfNext = nsbNext.m_indexTop - 1
                    End If

                    ngSib = New NoteTree.CNoteGroup
                    For index1 = nsb.m_indexTop To nsb.m_indexBottom
                        nSib = m_rnSelectParent(index1)
                        If Not nSib Is Nothing Then
                            ngSib.m_znOn.Add(nSib.m_noteBoundTo)
                        End If
                    Next
                    For index1 = nsb.m_indexBottom + 1 To iTopOfNext
                        nSib = m_rnSelectParent(index1)
                        If Not nSib Is Nothing Then
                            ngSib.m_znAfter.Add(nSib.m_noteBoundTo)
                        End If
                    Next

                    ' A bit whose indexes all map to Nothing yields no group, but index2 still
                    ' advances, so the next lookup stays aligned.
                    If ngSib.m_znOn.Count > 0 Then _
                                ret.Add(ngSib)
                    index2 += 1
                Next

        End Select
        Return ret
    End Function


    ''' <summary>
    ''' A node selection redraws only the lines of its selected nodes, while a content selection
    ''' invalidates the whole tree.
    ''' </summary>
    Public Sub Invallidate(ByVal t As CTree)
        Dim nsbBit As CNodeSelectiongBit

        Select Case m_selectionType
            Case ESelectionType.Nodes
                For Each nsbBit In m_zNodeSelectiongBits
                    nsbBit.Invallidate(m_rnSelectParent)

                Next
            Case ESelectionType.Content
                t.Invalidate()

        End Select
    End Sub 'Invallidate()

End Class 'CSelection


'Contails fields to do with what to draw at the time.
Friend Class CRenderInfo
    Friend m_graphics As System.Drawing.Graphics
    ''' <summary>
    ''' Clip rectangle taken from the Graphics at construction, rounded to whole pixels by
    ''' Rectangle.Round, and handed unchanged to child render infos.
    ''' </summary>
    Friend m_scsClip As System.Drawing.Rectangle
    Friend m_bAllContentHeighlighted As Boolean
    Friend m_iNetScale As Integer = 0
    Friend m_PostSelection As EPostSelection = EPostSelection.No
    Friend m_BackgroundStatus As EBackgroundStatus = EBackgroundStatus.Empty
    Friend m_SelectionTraverse As CSelectionTraverse
    Friend m_bShowExpanders As Boolean
    Friend m_RenderDest As ERenderDest
    ''' <summary>
    ''' This is the one field the copy constructor does not carry over, so each child starts with
    ''' No.
    ''' </summary>
    Friend m_SubListOccupied As EOccupiedList = EOccupiedList.No

    Public Sub NullInit()

    End Sub

    Public Sub New(ByVal g As System.Drawing.Graphics, ByVal SelectionTraverse As CSelectionTraverse, ByVal RenderDest As ERenderDest)
        m_graphics = g
        m_scsClip = System.Drawing.Rectangle.Round(g.ClipBounds)
        m_SelectionTraverse = SelectionTraverse
        m_RenderDest = RenderDest
    End Sub

    'This is for when a cell is coming into being, and has inherited this 
    'from its parent.
    Public Sub New(ByVal ri As CRenderInfo)
        m_graphics = ri.m_graphics
        m_BackgroundStatus = ri.m_BackgroundStatus
        m_scsClip = ri.m_scsClip
        m_bAllContentHeighlighted = ri.m_bAllContentHeighlighted
        m_SelectionTraverse = ri.m_SelectionTraverse
        m_iNetScale = ri.m_iNetScale
        m_PostSelection = ri.m_PostSelection
        m_bShowExpanders = ri.m_bShowExpanders
        m_RenderDest = ri.m_RenderDest
    End Sub
End Class 'CRenderInfo


'Contails fields needed to recache something...RePack!
Friend Class CRecacheInfo
    ''' <summary>
    ''' Scale, indent and the page's right edge used for re-layout. Only the two-argument copy
    ''' constructor changes scale and indent from what it copies.
    ''' </summary>
    Friend m_iNetScale As Integer
    Friend m_iIndent As Integer
    Friend m_scdTreeRight As Integer
    Friend m_g As System.Drawing.Graphics
    Friend m_RenderDest As ERenderDest
    Friend m_msdStore As SubStreams.CMultiStream_Delaid
    Friend m_tempStore As management.CTempStore

    'Useful for creating one from a header cell.
    Public Sub New( _
                ByVal rnFor As CRackOfNodes, _
                ByVal tree As CTree, _
                ByVal msdStore As SubStreams.CMultiStream_Delaid, _
                ByVal RenderDest As ERenderDest _
            )
        ' Scale and indent come from the rack itself, while the page width, the ad hoc Graphics
        ' and the temp store come from the tree.
        m_iNetScale = rnFor.p_iNetRelScale
        m_iIndent = rnFor.GetIndentSlowly
        m_scdTreeRight = tree.m_scPageWidth
        m_g = tree.m_graphicsAdhoc
        m_RenderDest = RenderDest
        m_msdStore = msdStore
        m_tempStore = tree.m_TempStore
    End Sub

    Public Sub New( _
                ByVal nodeFor As CNode, _
                ByVal tree As CTree, _
                ByVal msdStore As SubStreams.CMultiStream_Delaid, _
                ByVal RenderDest As ERenderDest _
            )
        ' Same as the rack overload, but reads scale and indent from the node.
        m_iNetScale = nodeFor.p_iNetRelScale
        m_iIndent = nodeFor.GetIndentSlowly
        m_scdTreeRight = tree.m_scPageWidth
        m_g = tree.m_graphicsAdhoc
        m_RenderDest = RenderDest
        m_tempStore = tree.m_TempStore
        m_msdStore = msdStore
    End Sub

    Public Sub New( _
                ByVal g As System.Drawing.Graphics, _
                ByVal iNetScale As Integer, _
                ByVal iIndent As Integer, _
                ByVal scdTreeRight As Integer, _
                ByVal RenderDest As ERenderDest, _
                ByVal msdStore As SubStreams.CMultiStream_Delaid, _
                ByVal tempStore As management.CTempStore _
            )
        m_iNetScale = iNetScale
        m_iIndent = iIndent
        m_scdTreeRight = scdTreeRight
        m_g = g
        m_RenderDest = RenderDest
        m_msdStore = msdStore
        m_tempStore = tempStore
    End Sub

    ''' <summary>
    ''' Builds the info for one level down: it copies everything, replaces the scale and adds 1 to
    ''' the indent, so a parent at indent 2 gives a child at indent 3.
    ''' </summary>
    Public Sub New(ByVal ri As CRecacheInfo, _
                ByVal iNetScale As Integer _
            )
        Me.New(ri)
        m_iNetScale = iNetScale
        m_iIndent += 1
    End Sub

    Public Sub New(ByVal ri As CRecacheInfo)
        m_iNetScale = ri.m_iNetScale
        m_iIndent = ri.m_iIndent
        m_scdTreeRight = ri.m_scdTreeRight
        m_g = ri.m_g
        m_RenderDest = ri.m_RenderDest
        m_msdStore = ri.m_msdStore
        m_tempStore = ri.m_tempStore
    End Sub 'New

End Class 'CRecacheInfo


''' <summary>
''' Gathers blocks into lines for one paragraph. AddBlock tracks the tallest block of the current
''' line and closes the previous line when a block marked first on its line arrives.
''' SetLastBlockInListAsLastBlockOnLine writes the line height back to the blocks and adds it to
''' m_scParagraphHeight. The last line stays open until the caller calls that method itself.
''' </summary>
Friend Class CAddBlockArgs
    Friend m_nodeTarget As CNode
    Friend m_fNetScaledDefault As general.CFont
    Friend m_NextBlockIsFirstOnLine As EFirstOnLine
    Friend m_scWidth As Double
    Friend m_scLineHeight As Integer
    Friend m_fontDefault As general.CFont
    Friend m_iNumLines As Integer
    Friend m_bLastContent As Boolean = False
    Friend m_zBlocks As New System.Collections.ObjectModel.Collection(Of IBlock)
    Friend m_exactFaceLen As Integer = 0
    Friend m_blockFirstOnCurrentLine As IBlock
    Friend m_scParagraphHeight As Integer = 0

    ''' <summary>
    ''' Example: blocks of height 12 and 16, then a block of height 10 that is first on a new line.
    ''' The first line closes with height 16 on its first and last blocks, the paragraph height
    ''' grows by 16, and the new line starts at 10. With no blocks yet, a first-on-line block closes
    ''' nothing, so no empty line is counted.
    ''' </summary>
    Public Sub AddBlock(ByVal blockNew As IBlock)
        m_exactFaceLen += blockNew.p_exactLen

        If blockNew.p_bIsFirstOnLine Then
            If m_zBlocks.Count > 0 Then _
                        SetLastBlockInListAsLastBlockOnLine()
            m_blockFirstOnCurrentLine = blockNew
        End If
        With blockNew
            Dim scH As Integer

            scH = .p_scHeight

            If m_scLineHeight < scH Then _
                        m_scLineHeight = scH

            m_zBlocks.Add(blockNew)
        End With
    End Sub 'AddBlock()

    ''' <summary>
    ''' The height is written to the block that opened the line and to the last block added, not to
    ''' the blocks between them. The running height is then reset to 0 for the next line and the
    ''' line count advanced.
    ''' </summary>
    Public Sub SetLastBlockInListAsLastBlockOnLine()
        If Not m_blockFirstOnCurrentLine Is Nothing Then _
                m_blockFirstOnCurrentLine.p_scLineHeight = m_scLineHeight

        If m_zBlocks.Count > 0 Then
            'Set last block as so.
            m_zBlocks(m_zBlocks.Count - 1).p_bIsLastOnLine = True
            m_zBlocks(m_zBlocks.Count - 1).p_scLineHeight = m_scLineHeight
        End If
        m_scParagraphHeight += m_scLineHeight
        m_scLineHeight = 0


        m_iNumLines += 1
    End Sub 'SetLastBlockInListAsLastBlockOnLine()

End Class 'CAddBlockArgs


''' <summary>
''' Marks which edges of a header's content are partly selected. GetHeaderSelection fills m_exactTop
''' for ContentStart, m_exactBottom for ContentEnd and both for ContentBoth, leaving any other field
''' at its initial value.
''' </summary>
Friend Class CSelectionPart
    Friend m_SelectionPart As ESelectionPart = ESelectionPart.None
    Friend m_exactTop As Integer = -2147383648
    Friend m_exactBottom As Integer = -2147383648
End Class


''' <summary>
''' A view of a selection for one level of the tree while drawing. GetHeaderSelection answers for
''' one node at that level and may hand back the traverse for its children.
''' </summary>
Friend Class CSelectionTraverse
    Friend m_SelectionType As ESelectionType = ESelectionType.None
    Friend m_endpointAtTop As CEndPoint
    Friend m_endpointAtBottom As CEndPoint
    Friend m_zNodeSelectiongBits As Collections.ObjectModel.Collection(Of CNodeSelectiongBit)
    Friend m_rnSelectParent As CRackOfNodes

    ''' <summary>
    ''' Content traverse over a pair of chains. Either endpoint may be Nothing, which
    ''' GetHeaderSelection treats as open on that side, so (Nothing, Nothing) selects everything at
    ''' the level.
    ''' </summary>
    Public Sub New(ByVal epTop As CEndPoint, ByVal epBottom As CEndPoint)
        m_SelectionType = ESelectionType.Content
        m_endpointAtTop = epTop
        m_endpointAtBottom = epBottom
    End Sub

    ''' <summary>
    ''' Takes the endpoints for a content selection and otherwise the bit collection and rack. These
    ''' are references to the selection's own objects, not copies.
    ''' </summary>
    Public Sub New(ByVal selection As CSelection)
        m_SelectionType = selection.m_selectionType
        If m_SelectionType = ESelectionType.Content Then
            m_endpointAtTop = selection.m_epTop
            m_endpointAtBottom = selection.m_epBottom
        Else
            m_zNodeSelectiongBits = selection.m_zNodeSelectiongBits
            m_rnSelectParent = selection.m_rnSelectParent
        End If
    End Sub 'New

    Public Enum ERelIndexPos
        Before
        AtHeader
        AtNode
        After
    End Enum

    ''' <summary>
    ''' Places a node index against one endpoint at this level: Before or After by index. On a match
    ''' it gives AtHeader when the endpoint ends in that node's own content, or AtNode when it
    ''' continues into the node's children.
    ''' </summary>
    Private Function GetRelIndexPos( _
                    ByVal indexAt As Integer, _
                    ByVal ep As CEndPoint _
                ) As ERelIndexPos

        If indexAt < ep.m_indexAt Then
            Return ERelIndexPos.Before
        ElseIf indexAt > ep.m_indexAt Then
            Return ERelIndexPos.After
        ElseIf ep.m_epSub Is Nothing Then
            Return ERelIndexPos.AtHeader
        Else
            Return ERelIndexPos.AtNode
        End If
    End Function

    Public Function GetWhole() As EHeaderSelectionType
        If m_SelectionType = ESelectionType.Content Then
            Return EHeaderSelectionType.WholeContent
        Else
            Return EHeaderSelectionType.WholeNode
        End If
    End Function

    ''' <summary>
    ''' Classifies one node's header against the traverse. Through the ByRef arguments it may set
    ''' spRet to the selected part of the header content and stSub to the traverse for the node's
    ''' children; paths that do not assign them leave the caller's values. Example with top {3, sub
    ''' {0, offset 5}} and bottom {6, offset 2}: node 3 gives Before with stSub over the sub chain,
    ''' node 4 gives WholeContent with an open stSub, and node 6 gives PartialContent ending at
    ''' offset 2 with no stSub.
    ''' </summary>
    Friend Function GetHeaderSelection( _
                    ByVal nodeAt As CNode, _
                    ByRef stSub As CSelectionTraverse, _
                    ByRef spRet As CSelectionPart _
                ) As EHeaderSelectionType
        Dim index As Integer = nodeAt.p_index
        Dim ehst As EHeaderSelectionType = EHeaderSelectionType.NotSelected
        Dim relIndexTop As ERelIndexPos
        Dim relIndexBot As ERelIndexPos
        Dim nsb As CNodeSelectiongBit
        Dim epTop As CEndPoint
        Dim epBot As CEndPoint

        If m_SelectionType = ESelectionType.Content Then
            ' A missing top endpoint counts as already passed (After) and a missing bottom one as
            ' not yet reached (Before), so a traverse handed down by a parent selects from or up
            ' to the ends of this level.
            If m_endpointAtTop Is Nothing And m_endpointAtBottom Is Nothing Then
                relIndexTop = ERelIndexPos.After
                relIndexBot = ERelIndexPos.Before
            ElseIf m_endpointAtTop Is Nothing Then
                relIndexTop = ERelIndexPos.After
                relIndexBot = GetRelIndexPos( _
                                    index, _
                                    m_endpointAtBottom _
                                )
            ElseIf m_endpointAtBottom Is Nothing Then
                relIndexBot = ERelIndexPos.Before
                relIndexTop = GetRelIndexPos( _
                                    index, _
                                    m_endpointAtTop _
                                )
            Else
                relIndexTop = GetRelIndexPos( _
                                    index, _
                                    m_endpointAtTop _
                                )
                relIndexBot = GetRelIndexPos( _
                                    index, _
                                    m_endpointAtBottom _
                                )
            End If

            ' A node before the top endpoint or after the bottom one is reported as such at once.
            If relIndexTop = ERelIndexPos.Before Then
                Return EHeaderSelectionType.Before

            ElseIf relIndexBot = ERelIndexPos.After Then
                Return EHeaderSelectionType.After

            ElseIf relIndexTop = ERelIndexPos.After Then
                If (relIndexBot = ERelIndexPos.Before) Then
                    ehst = EHeaderSelectionType.WholeContent

                ElseIf relIndexBot = ERelIndexPos.AtHeader Then
                    If m_SelectionType = ESelectionType.Content Then
                        spRet = New CSelectionPart
                        spRet.m_SelectionPart = ESelectionPart.ContentEnd
                        spRet.m_exactBottom = m_endpointAtBottom.m_beOffset
                        ehst = EHeaderSelectionType.PartialContent

                    Else
                        ehst = EHeaderSelectionType.WholeContent

                    End If

                ElseIf relIndexBot = ERelIndexPos.AtNode Then
                    ehst = EHeaderSelectionType.WholeContent

                End If
            ElseIf relIndexTop = ERelIndexPos.AtNode Then
                ' The selection starts inside this node's children, so the header counts as before
                ' the selection while stSub below carries the top sub chain down.
                ehst = EHeaderSelectionType.Before

            Else
                If relIndexBot = ERelIndexPos.Before Then
                    If (relIndexTop = ERelIndexPos.After) Then
                        ehst = EHeaderSelectionType.WholeContent

                    ElseIf relIndexTop = ERelIndexPos.AtHeader Then
                        If m_SelectionType = ESelectionType.Content Then
                            spRet = New CSelectionPart
                            spRet.m_SelectionPart = ESelectionPart.ContentStart
                            spRet.m_exactTop = m_endpointAtTop.m_beOffset
                            ehst = EHeaderSelectionType.PartialContent

                        Else
                            ehst = EHeaderSelectionType.WholeContent
                        End If

                    ElseIf relIndexTop = ERelIndexPos.AtNode Then
                        ehst = EHeaderSelectionType.WholeContent

                    End If
                ElseIf relIndexTop = ERelIndexPos.AtNode Then
                    ehst = EHeaderSelectionType.Before

                ElseIf relIndexBot = ERelIndexPos.AtHeader Then
                    If m_SelectionType = ESelectionType.Content Then
                        spRet = New CSelectionPart
                        spRet.m_SelectionPart = ESelectionPart.ContentBoth
                        spRet.m_exactTop = m_endpointAtTop.m_beOffset
                        spRet.m_exactBottom = m_endpointAtBottom.m_beOffset
                        ehst = EHeaderSelectionType.PartialContent

                    Else
                        ehst = EHeaderSelectionType.WholeContent
                    End If

                ElseIf m_SelectionType = ESelectionType.Content Then
                    spRet = New CSelectionPart
                    spRet.m_SelectionPart = ESelectionPart.ContentStart
                    spRet.m_exactTop = m_endpointAtTop.m_beOffset
                    ehst = EHeaderSelectionType.PartialContent

                Else
                    ehst = EHeaderSelectionType.WholeContent
                End If
            End If
            epTop = Nothing
            epBot = Nothing

            ' Where an endpoint continues into this node's children, its sub chain becomes that
            ' side of the child traverse, and the other side stays Nothing and so open. When the
            ' node lies after the bottom, holds the bottom in its header or lies before the top,
            ' stSub is not set. A node inside the selection that neither end enters gives its
            ' children a fully open traverse.
            If relIndexTop = ERelIndexPos.AtNode Then
                epTop = m_endpointAtTop.m_epSub
            End If
            If relIndexBot = ERelIndexPos.AtNode Then
                epBot = m_endpointAtBottom.m_epSub
            End If
            If Not epTop Is Nothing _
                            Or Not epBot Is Nothing _
                        Then

                stSub = New CSelectionTraverse(epTop, epBot)

            ElseIf (relIndexBot = ERelIndexPos.After) Or (relIndexBot = ERelIndexPos.AtHeader) Then
            ElseIf relIndexTop = ERelIndexPos.Before Then
            Else
                stSub = New CSelectionTraverse( _
                                    Nothing, _
                                    Nothing _
                                )
            End If
        ElseIf (m_rnSelectParent Is nodeAt.p_nodesParent) _
                    And (Not m_zNodeSelectiongBits Is Nothing) _
                Then

            ehst = EHeaderSelectionType.NotSelected
            For Each nsb In m_zNodeSelectiongBits
                If (index >= nsb.m_indexTop) _
                                And (index <= nsb.m_indexBottom) _
                            Then

                    Return EHeaderSelectionType.WholeNode


                End If
            Next
        Else

            ' In any other rack the node is reported NotSelected and this same traverse is handed
            ' down, so deeper racks are tested against it.
            stSub = Me
        End If

        Return ehst
    End Function 'GetHeaderSelection()

End Class


''' <summary>
''' Settings for drawing one node's face. beSelectRelStart and beSelectRelEnd start at the same
''' initial value as the offsets in CSelectionPart.
''' </summary>
Friend Class CFaceRenderInfo
    Friend m_iNetScale As Integer = 0
    Friend beSelectRelStart As Integer = -2147383648
    Friend beSelectRelEnd As Integer = -2147383648
    Friend m_BackgroundStatus As EBackgroundStatus = EBackgroundStatus.Empty
    Friend m_graphics As System.Drawing.Graphics
    Friend m_RenderDest As ERenderDest
    Friend m_tree As CTree
    Friend m_nodeRendering As CNode

End Class


''' <summary>
''' Wraps a list of blocks. The parameterless constructor starts an empty list, while the other
''' keeps the caller's collection object itself.
''' </summary>
Friend Class CCellBlock
    Friend m_zBlocks As Collections.ObjectModel.Collection(Of IBlock)

    Public Sub New()
        m_zBlocks = New Collections.ObjectModel.Collection(Of IBlock)
    End Sub 'New

    Public Sub New(ByVal zBlocks As Collections.ObjectModel.Collection(Of IBlock))
        m_zBlocks = zBlocks
    End Sub 'New

End Class


End Namespace
