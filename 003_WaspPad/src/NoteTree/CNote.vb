' Represents one note in a tree. Each note keeps a list of column cells, of which cell 0 holds the
' content items that nearly every method here reads, and a rack of child notes whose parent links
' are set through the IRNotesParent callbacks. Most position methods walk cell 0's items in order,
' subtracting each item's p_exactLen from an exact offset (ce) until the offset falls inside one
' item, and the copy methods use the same walk to slice content before or after a position.
' Navigation properties move through the tree in depth-first order via m_noteParent and the parent
' rack, while the notebook reference is pushed down the subtree and cleared on removal.
' Persistence writes a note, its cell 0 content and its children recursively to a binary stream,
' and the ISerializable members wrap that stream in a byte array.
Imports System.IO
Imports System.Runtime.Serialization
Imports WaspPad.NodeView
Imports WaspPad.general
Imports WaspPad.Picture
Imports WaspPad.Clip

Namespace NoteTree
Friend Class CNote
    Implements IRNotesParent, ISerializable
    ''' <summary>
    ''' Child notes, created by InitWithoutKey with this note as owner, so it is Nothing until one
    ''' of the Init methods has run; p_bHasChildren and TearDown dereference it directly.
    ''' </summary>
    Private m_RackOfNotes As CRackOfNotes
    ''' <summary>
    ''' Nothing for a top-level note, in which case p_rnParent falls back to the notebook's rack.
    ''' </summary>
    Private m_noteParent As CNote
    ''' <summary>
    ''' Nothing marks the note as invalid (see p_bIsValid); cleared by Invalidate and by
    ''' Event_NoteRemoved on the old parent.
    ''' </summary>
    Private m_bookParent As CNoteBook
    ''' <summary>
    ''' Set only through Init(String); Init(CNoteBook) builds it as "K" followed by the notebook's
    ''' next key.
    ''' </summary>
    Private m_sKey As String = ""
    Friend m_bIsExpanded As Boolean = False
    ''' <summary>
    ''' Grows on demand through EnsureCells and never shrinks; only cell 0 is read by the text and
    ''' position methods and written to disk.
    ''' </summary>
    Friend m_zCells As New ObjectModel.Collection(Of CCell)
    ''' <summary>
    ''' Tells the copy methods whether an empty result should become one empty text item instead of
    ''' an empty collection.
    ''' </summary>
    Public Enum EEnsureNotEmpty
        Yes
        No
    End Enum
    ''' <summary>
    ''' Copy(0, -1) is the whole-item copy used throughout this class, so the returned list holds
    ''' new item objects rather than the source's items.
    ''' </summary>
    Public Shared Function CopyListOfContent(ByVal zContent As ObjectModel.Collection(Of IContent)) As ObjectModel.Collection(Of IContent)
        Dim zC As New ObjectModel.Collection(Of IContent)
        For Each c As IContent In zContent
            zC.Add(c.Copy(0, -1))
        Next
        Return zC
    End Function
    ''' <summary>
    ''' Reading goes through p_cell, which creates missing cells, so m_zContentItems(0) always
    ''' yields a collection; a negative column gives Nothing on get and is ignored on set. The
    ''' setter stores the given collection reference itself, without copying.
    ''' </summary>
    Default Public Property m_zContentItems(ByVal iCol As Integer) As ObjectModel.Collection(Of IContent)
        Get
            Dim cell As CCell = p_cell(iCol)
            If cell IsNot Nothing Then
                Return cell.m_zContentItems
            End If
            Return Nothing
        End Get
        Set(ByVal value As ObjectModel.Collection(Of IContent))
            Dim cell As CCell = p_cell(iCol)
            If cell IsNot Nothing Then
                cell.m_zContentItems = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Adds empty cells until Count reaches iNumCols; for example, with one cell, EnsureCells(3)
    ''' adds two, and a value at or below Count does nothing.
    ''' </summary>
    Public Sub EnsureCells(ByVal iNumCols As Integer)
        While iNumCols > m_zCells.Count
            m_zCells.Add(New CCell)
        End While
    End Sub
    ''' <summary>
    ''' For a negative iCol the setter's EnsureCells call receives zero or less, so nothing is added
    ''' and the assignment is skipped.
    ''' </summary>
    Public Property p_cell(ByVal iCol As Integer) As CCell
        Get
            If iCol >= 0 Then
                EnsureCells(iCol + 1)
                Return m_zCells(iCol)
            End If
            Return Nothing
        End Get
        Set(ByVal value As CCell)
            EnsureCells(iCol + 1)
            If iCol >= 0 Then
                m_zCells(iCol) = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Collects ids from this note's cell 0 items first, then recursively from every child through
    ''' the rack.
    ''' </summary>
    Public Sub GetListOfSubStreamIds(ByVal zIds As Collection)
        For Each c As IContent In m_zContentItems(0)
            c.GetListOfSubStreamIds(zIds)
        Next
        Notes.GetListOfSubStreamIds(zIds)
    End Sub
    ''' <summary>
    ''' True when ce lands on the start, the last exact position or the end of an item. With item
    ''' lengths 4 and 3: ce 3 matches 4-1 and ce 7 becomes 3 after subtracting 4, so both are true,
    ''' while ce 5 becomes 1 in the second item and ends at -2, so it is false.
    ''' </summary>
    Public Function IsCeAtContentBoundary(ByVal ce As Integer) As Boolean
        For Each c As IContent In m_zContentItems(0)
            If ce = 0 Or ce = c.p_exactLen Or ce = c.p_exactLen - 1 Then
                Return True
            End If
            ce -= c.p_exactLen
        Next
        If ce = 0 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Builds a depth-first outline: three spaces per indent level, so iIndent 2 gives six spaces
    ''' before the text, and children follow at iIndent + 1.
    ''' </summary>
    Public Sub GetCollectionOfParagraphs(ByVal zParas As ObjectModel.Collection(Of String), ByVal iIndent As Integer)
        Dim sPara As String = ""
        sPara = sPara.PadRight(iIndent * 3)
        sPara &= GetPlainText
        zParas.Add(sPara)
        Notes.GetCollectionOfParagraphs(zParas, iIndent + 1)
    End Sub
    Public Property p_bExpanded() As Boolean
        Get
            Return m_bIsExpanded
        End Get
        Set(ByVal value As Boolean)
            m_bIsExpanded = value
        End Set
    End Property
    ''' <summary>
    ''' Guarantees at least one item in cell 0, which the walks below rely on when they need an item
    ''' to land in.
    ''' </summary>
    Friend Sub EnsureMinimumContent()
        If m_zContentItems(0).Count = 0 Then
            m_zContentItems(0).Add(New CContent_Text(""))
        End If
    End Sub
    Public Function MakeEndPoint(ByVal ce As Integer) As CEndPoint
        Dim epStack As CEndPoint = MakeEndPointStack()
        If epStack IsNot Nothing Then
            epStack.p_epLast.m_beOffset = ce
        End If
        Return epStack
    End Function
    ''' <summary>
    ''' Recursive: a top-level note yields a single endpoint holding its index, and each nested note
    ''' hangs a new m_epSub with its own index under the endpoint that p_epLast returns on the
    ''' parent's chain. The head is returned, so a note at index 2 under top-level note 1 gives the
    ''' chain 1 then 2. MakeEndPoint then sets the offset on that last endpoint.
    ''' </summary>
    Public Function MakeEndPointStack() As CEndPoint
        If Me.m_noteParent IsNot Nothing Then
            Dim epUp As CEndPoint = Me.m_noteParent.MakeEndPointStack
            Dim epThis As CEndPoint = epUp.p_epLast
            epThis.m_epSub = New CEndPoint
            epThis.m_epSub.m_indexAt = Me.p_index
            Return epUp
        End If
        Dim epS As New CEndPoint
        epS.m_indexAt = Me.p_index
        Return epS
    End Function
    ''' <summary>
    ''' Concatenates each item's plain text in order; GetPlainTextCe below does the same using
    ''' GetPlainTextVersionCE.
    ''' </summary>
    Public ReadOnly Property GetPlainText() As String
        Get
            Dim sText As String = ""
            For Each c As IContent In m_zContentItems(0)
                sText &= c.GetPlainTextVersion()
            Next
            Return sText
        End Get
    End Property
    Public ReadOnly Property GetPlainTextCe() As String
        Get
            Dim sText As String = ""
            For Each c As IContent In m_zContentItems(0)
                sText &= c.GetPlainTextVersionCE()
            Next
            Return sText
        End Get
    End Property
    ''' <summary>
    ''' Turns a note-wide ce into an offset within one item, returned with that item through cAt.
    ''' With lengths 4 and 3: ce 6 becomes 2 in the second item. ce 4 equals the first length and is
    ''' not in the last item, so it maps to 0 in the second. ce 7 reaches the end of the last item
    ''' and is clamped to 2. The final clamp reads cAt, so cell 0 needs at least one item or the
    ''' caller must pass a non-Nothing cAt.
    ''' </summary>
    Public Function AnalyseCe(ByVal ce As Integer, ByRef cAt As IContent) As Integer
        Dim i As Integer = 1
        For Each c As IContent In m_zContentItems(0)
            cAt = c
            If c.p_exactLen < ce Then
                ce -= c.p_exactLen
            Else
                If c.p_exactLen <> ce Then
                    Exit For
                End If
                If i < m_zContentItems(0).Count Then
                    ce = 0
                Else
                    ce = cAt.p_exactLen - 1
                    Exit For
                End If
            End If
            i += 1
        Next
        If ce >= cAt.p_exactLen Then
            ce = cAt.p_exactLen - 1
        End If
        Return ce
    End Function
    ''' <summary>
    ''' Sums the lengths of the items before the one that is identical to cFind; if cFind is not in
    ''' cell 0 the result is 0, the same as for the first item.
    ''' </summary>
    Public Function GetFirstCeOfContent(ByVal cFind As IContent) As Integer
        Dim ce As Integer
        Dim ceResult As Integer
        For Each c As IContent In m_zContentItems(0)
            If c Is cFind Then
                ceResult = ce
                Exit For
            End If
            ce += c.p_exactLen
        Next
        Return ceResult
    End Function
    ''' <summary>
    ''' Start of cFind plus its length minus one; with lengths 4 and 3 the second item gives 4 + 2 =
    ''' 6. If cFind is not in cell 0 the result is 0.
    ''' </summary>
    Public Function GetLastCeOfContent(ByVal cFind As IContent) As Integer
        Dim ce As Integer
        Dim ceResult As Integer
        For Each c As IContent In m_zContentItems(0)
            If c Is cFind Then
                ceResult = ce + (c.p_exactLen - 1)
                Exit For
            End If
            ce += c.p_exactLen
        Next
        Return ceResult
    End Function
    ''' <summary>
    ''' Total length minus one, so lengths 4 and 3 give 6 and an empty cell 0 gives -1.
    ''' </summary>
    Public ReadOnly Property p_ceLast() As Integer
        Get
            Dim ce As Integer = 0
            For Each c As IContent In m_zContentItems(0)
                ce += c.p_exactLen
            Next
            Return ce - 1
        End Get
    End Property
    ''' <summary>
    ''' Marks every ancestor expanded, recursing all the way to the root even past already expanded
    ''' ones, and returns True if any ancestor was collapsed before.
    ''' </summary>
    Public Function ExpandToVisibility() As Boolean
        Dim bChanged As Boolean = False
        If p_noteParent IsNot Nothing Then
            bChanged = Not p_noteParent.m_bIsExpanded
            p_noteParent.m_bIsExpanded = True
            Dim bUp As Boolean = p_noteParent.ExpandToVisibility()
            bChanged = bChanged Or bUp
        End If
        Return bChanged
    End Function
    ''' <summary>
    ''' Replaces cell 0 with the collection returned by ModNotes.CopyCollectionOfContent.
    ''' </summary>
    Public Sub SetNewContent(ByVal zC As ObjectModel.Collection(Of IContent))
        m_zContentItems(0) = ModNotes.CopyCollectionOfContent(zC)
    End Sub
    ''' <summary>
    ''' Stores the notebook before building children, because each child is built by the
    ''' CNote(CNoteImg, CNoteBook) constructor, which calls this method again for its own
    ''' sub-images, so the whole image tree is rebuilt.
    ''' </summary>
    Friend Sub AddSubListFromImages(ByVal zni As ObjectModel.Collection(Of CNoteImg), ByVal notebook As CNoteBook)
        m_bookParent = notebook
        For Each ni As CNoteImg In zni
            Notes.Add(New CNote(ni, m_bookParent))
        Next
    End Sub
    ''' <summary>
    ''' The getter hands out the live cell 0 collection, while the setter stores a copy made by
    ''' CopyListOfContent.
    ''' </summary>
    Public Property p_zContent() As ObjectModel.Collection(Of IContent)
        Get
            Return m_zContentItems(0)
        End Get
        Set(ByVal value As ObjectModel.Collection(Of IContent))
            m_zContentItems(0) = CopyListOfContent(value)
        End Set
    End Property
    Public ReadOnly Property p_exactLen() As Integer
        Get
            Dim ce As Integer = 0
            For Each c As IContent In m_zContentItems(0)
                ce += c.p_exactLen
            Next
            Return ce
        End Get
    End Property
    ''' <summary>
    ''' Each item contributes p_exactLen - 1 object positions, and an offset on an item's last exact
    ''' position or its end maps to the item's last object index. With lengths 4 and 3: ce 2 gives
    ''' 2, ce 3 and ce 4 both give 3, and ce 5 becomes 1 in the second item, giving 3 + 1 = 4.
    ''' </summary>
    Friend Function CExactToObjectIndex(ByVal ce As Integer) As Integer
        Dim oi As Integer = 0
        For Each c As IContent In m_zContentItems(0)
            If ce = c.p_exactLen - 1 Or ce = c.p_exactLen Then
                oi += c.p_exactLen - 1
                Exit For
            End If
            If ce < c.p_exactLen - 1 Then
                oi += ce
                Exit For
            End If
            ce -= c.p_exactLen
            oi += c.p_exactLen - 1
        Next
        Return oi
    End Function
    Public Function OeToCe(ByVal oe As Integer, ByVal Favour As EFavour) As Integer
        Return OeToCe(m_zContentItems(0), oe, Favour)
    End Function
    ''' <summary>
    ''' Inverse of CExactToObjectIndex. Whole items are skipped while their object count is below
    ''' oe, and a partial item adds the remaining oe. With items whose p_exactLen/p_iObjectCount are
    ''' 4/3 and 3/2, oe 4 gives 4 + 1 = 5, and oe 3 ends exactly on the first item: Start gives 4,
    ''' the next item's start, while Finish gives 3. If oe exceeds the total, every item's length is
    ''' added.
    ''' </summary>
    Public Shared Function OeToCe(ByVal zContent As ObjectModel.Collection(Of IContent), ByVal oe As Integer, ByVal Favour As EFavour) As Integer
        Dim bLast As Boolean
        Dim ce As Integer = 0
        bLast = False
        Dim i As Integer = 1
        For Each c As IContent In zContent
            bLast = (i = zContent.Count)
            If c.p_iObjectCount < oe Then
                ce += c.p_exactLen
                oe -= c.p_iObjectCount
            ElseIf c.p_iObjectCount = oe Then
                If Favour = EFavour.Start And Not bLast Then
                    ce += c.p_exactLen
                Else
                    ce += c.p_iObjectCount
                End If
                Exit For
            Else
                ce += oe
                Exit For
            End If
            i += 1
        Next
        Return ce
    End Function
    ''' <summary>
    ''' Returns Nothing when oi is beyond the last object of the last item.
    ''' </summary>
    Friend Function GetObjectAtObjectIndex(ByVal oi As Integer) As Object
        For Each c As IContent In m_zContentItems(0)
            If oi > c.p_iObjectCount - 1 Then
                oi -= c.p_iObjectCount
            Else
                Return c.GetObject(oi)
            End If
        Next
        Return Nothing
    End Function
    Friend Function GetObjectAtExact(ByVal exactAt As Integer) As Object
        Dim oi As Integer = CExactToObjectIndex(exactAt)
        Return GetObjectAtObjectIndex(oi)
    End Function
    ''' <summary>
    ''' False on each item's last exact position and past the end, true elsewhere inside an item;
    ''' with lengths 4 and 3, ce 2 is true, ce 3 is false, and ce 4 becomes 0 in the second item and
    ''' is true.
    ''' </summary>
    Friend Function IsContentExactAtObject(ByVal ce As Integer) As Boolean
        For Each c As IContent In m_zContentItems(0)
            If ce < c.p_exactLen Then
                If ce = c.p_exactLen - 1 Then
                    Return False
                End If
                If ce = 0 And c.p_exactLen = 0 Then
                    Return False
                End If
                Return True
            End If
            ce -= c.p_exactLen
        Next
        Return False
    End Function
    ''' <summary>
    ''' Finds the item that holds exactAt and lets it delete the object, then removes the whole item
    ''' if it is empty or reports EDeleteContent.Yes. Exit For runs right after the removal, so the
    ''' enumerator is never advanced over the changed collection, and an emptied cell 0 gets a new
    ''' empty text item.
    ''' </summary>
    Friend Sub DeleteObject(ByVal exactAt As Integer)
        Dim eDelete As EDeleteContent
        For Each c As IContent In m_zContentItems(0)
            If exactAt >= c.p_exactLen Then
                exactAt -= c.p_exactLen
            Else
                eDelete = c.DeleteObject(exactAt)
                If c.p_bIsEmpty() Or eDelete = EDeleteContent.Yes Then
                    m_zContentItems(0).Remove(c)
                End If
                If m_zContentItems(0).Count = 0 Then
                    m_zContentItems(0).Add(New CContent_Text(""))
                End If
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Inserts into the first item whose last exact position is at or after exactAt; with lengths 4
    ''' and 3, exactAt 3 goes to the first item and exactAt 4 goes to position 0 of the second. An
    ''' offset at or past the total length inserts nothing.
    ''' </summary>
    Friend Sub InsertObject(ByVal value As Object, ByVal exactAt As Integer)
        For Each c As IContent In m_zContentItems(0)
            If exactAt <= c.p_exactLen - 1 Then
                c.InsertObject(exactAt, value)
                Return
            End If
            exactAt -= c.p_exactLen
        Next
    End Sub
    Friend Function CopyContent() As ObjectModel.Collection(Of IContent)
        Dim zC As New ObjectModel.Collection(Of IContent)
        For Each c As IContent In m_zContentItems(0)
            zC.Add(c.Copy(0, -1))
        Next
        Return zC
    End Function
    ''' <summary>
    ''' Copies everything after ceFrom without padding, then keeps the first ceTo - ceFrom positions
    ''' of that copy; padding applies only at the end. A range where ceTo is not greater than ceFrom
    ''' gives an empty result, or one empty text item.
    ''' </summary>
    Public Function CopyContentBetweenCe(ByVal ceFrom As Integer, ByVal ceTo As Integer, ByVal EnsureNotEmpty As EEnsureNotEmpty) As ObjectModel.Collection(Of IContent)
        Dim zAfter As ObjectModel.Collection(Of IContent)
        If ceTo > ceFrom Then
            zAfter = Me.CopyContentAfterCe(ceFrom, EEnsureNotEmpty.No)
            Return CopyContentBeforeCe(zAfter, ceTo - ceFrom, EnsureNotEmpty)
        End If
        Dim zC As New ObjectModel.Collection(Of IContent)
        If zC.Count = 0 And EnsureNotEmpty = EEnsureNotEmpty.Yes Then
            zC.Add(New CContent_Text(""))
        End If
        Return zC
    End Function
    ''' <summary>
    ''' Copies whole items while ce reaches at least their last exact position, skipping empty ones,
    ''' then copies the first ce positions of the item where ce ends if ce is positive. With lengths
    ''' 4 and 3: ce 5 copies the first item whole and Copy(0, 1) of the second, while ce 3 leaves -1
    ''' and copies only the first item.
    ''' </summary>
    Public Shared Function CopyContentBeforeCe(ByVal zCsource As ObjectModel.Collection(Of IContent), ByVal ce As Integer, ByVal EnsureNotEmpty As EEnsureNotEmpty) As ObjectModel.Collection(Of IContent)
        Dim zC As New ObjectModel.Collection(Of IContent)
        For Each c As IContent In zCsource
            If ce >= c.p_exactLen - 1 Then
                ce -= c.p_exactLen
                If Not c.p_bIsEmpty() Then
                    zC.Add(c.Copy(0, -1))
                End If
            Else
                If ce > 0 Then
                    zC.Add(c.Copy(0, ce))
                End If
                Exit For
            End If
        Next
        If zC.Count = 0 And EnsureNotEmpty = EEnsureNotEmpty.Yes Then
            zC.Add(New CContent_Text(""))
        End If
        Return zC
    End Function
    Public Function CopyContentBeforeCe(ByVal ce As Integer, ByVal EnsureNotEmpty As EEnsureNotEmpty) As ObjectModel.Collection(Of IContent)
        Return CopyContentBeforeCe(m_zContentItems(0), ce, EnsureNotEmpty)
    End Function
    ''' <summary>
    ''' Skips items that end before ce. An item whose last exact position equals ce is left out
    ''' entirely, otherwise its tail is copied with Copy(ce, -1), and every later item is copied
    ''' whole. With lengths 4 and 3, ce 3 returns only the second item, and ce 5 returns Copy(1, -1)
    ''' of the second.
    ''' </summary>
    Public Shared Function CopyContentAfterCe(ByVal zCsource As ObjectModel.Collection(Of IContent), ByVal ce As Integer, ByVal EnsureNotEmpty As EEnsureNotEmpty) As ObjectModel.Collection(Of IContent)
        Dim bFound As Boolean
        Dim zC As New ObjectModel.Collection(Of IContent)
        bFound = False
        For Each c As IContent In zCsource
            If bFound Then
                zC.Add(c.Copy(0, -1))
            ElseIf ce > c.p_exactLen - 1 Then
                ce -= c.p_exactLen
            ElseIf ce = c.p_exactLen - 1 Then
                bFound = True
            Else
                zC.Add(c.Copy(ce, -1))
                bFound = True
            End If
        Next
        If zC.Count = 0 And EnsureNotEmpty = EEnsureNotEmpty.Yes Then
            zC.Add(New CContent_Text(""))
        End If
        Return zC
    End Function
    Public Function CopyContentAfterCe(ByVal ce As Integer, ByVal EnsureNotEmpty As EEnsureNotEmpty) As ObjectModel.Collection(Of IContent)
        Return CopyContentAfterCe(m_zContentItems(0), ce, EnsureNotEmpty)
    End Function
    ''' <summary>
    ''' Starts the walk at this note itself, so a note lying directly in rn counts as a descendant.
    ''' </summary>
    Public Function IsDescendantOf(ByVal rn As CRackOfNotes) As Boolean
        Dim noteUp As CNote = Me
        Do While noteUp IsNot Nothing
            If noteUp.p_notesParent Is rn Then
                Return True
            End If
            noteUp = noteUp.p_noteParent
        Loop
        Return False
    End Function
    ''' <summary>
    ''' Starts at the parent, so a note is never its own descendant.
    ''' </summary>
    Public Function IsDescendantOf(ByVal n As CNote) As Boolean
        Dim noteUp As CNote = p_noteParent
        Do While noteUp IsNot Nothing
            If noteUp Is n Then
                Return True
            End If
            noteUp = noteUp.p_noteParent
        Loop
        Return False
    End Function
    Public ReadOnly Property p_bHasChildren() As Boolean
        Get
            Return m_RackOfNotes.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' Checks this note's key first, then delegates the search to the child rack.
    ''' </summary>
    Public Function GetNoteFromKey(ByVal sKey As String) As CNote
        If p_sKey = sKey Then
            Return Me
        End If
        Return Notes.FindNoteFromKey(sKey)
    End Function
    Public ReadOnly Property p_notesParent() As CRackOfNotes
        Get
            Return p_rnParent
        End Get
    End Property
    ''' <summary>
    ''' Removes the note from whichever rack p_rnParent resolves to; a note with no parent note and
    ''' no notebook is left alone.
    ''' </summary>
    Friend Sub Remove()
        If p_rnParent IsNot Nothing Then
            p_rnParent.Remove(Me)
        End If
    End Sub
    Public Overridable Sub TearDown()
        For Each note As CNote In m_RackOfNotes
            note.TearDown()
        Next
    End Sub
    ''' <summary>
    ''' Clears the notebook on the whole subtree, so p_bIsValid becomes False for every note in it.
    ''' </summary>
    Friend Sub Invalidate()
        m_bookParent = Nothing
        For Each noteChild As CNote In Notes
            noteChild.Invalidate()
        Next
    End Sub
    Friend Overridable Function p_bIsValid() As Boolean
        Return Me.m_bookParent IsNot Nothing
    End Function
    Public Function MakeImg() As CNoteImg
        Return New CNoteImg(Me)
    End Function
    ''' <summary>
    ''' Makes one image per direct child, in rack order.
    ''' </summary>
    Public Function MakeImagesOfSublist() As CNoteListImg
        Dim nli As New CNoteListImg
        For Each note As CNote In Notes
            nli.m_zSubNotes.Add(note.MakeImg())
        Next
        Return nli
    End Function
    ''' <summary>
    ''' A separate list holding the same note objects, so later changes to the rack do not change
    ''' it.
    ''' </summary>
    Public Function MakeDuplicateListOfNotes() As IList
        Dim zNotes As New Collection
        For Each note As CNote In Notes
            zNotes.Add(note)
        Next
        Return zNotes
    End Function
    ''' <summary>
    ''' Follows the last child repeatedly, giving the note that comes last in this subtree in
    ''' depth-first order, or this note when it has no children.
    ''' </summary>
    Public ReadOnly Property GetFurthestDescendant() As CNote
        Get
            If Notes.Count > 0 Then
                Return Notes.Note(Notes.Count - 1).GetFurthestDescendant
            End If
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' Requires an attached note: p_rnParent is Nothing when there is neither a parent note nor a
    ''' notebook.
    ''' </summary>
    Public ReadOnly Property p_index() As Integer
        Get
            Return p_rnParent.IndexOf(Me)
        End Get
    End Property
    ''' <summary>
    ''' Depth-first predecessor: the previous sibling's furthest descendant, else the parent, which
    ''' is Nothing for the first top-level note.
    ''' </summary>
    Public ReadOnly Property p_noteAbove() As CNote
        Get
            Dim i As Integer = p_rnParent.IndexOf(Me)
            If i > 0 Then
                Return p_rnParent.Note(i - 1).GetFurthestDescendant
            End If
            Return m_noteParent
        End Get
    End Property
    Public ReadOnly Property p_notePrevious() As CNote
        Get
            Dim i As Integer = p_index
            If i > 0 Then
                Return p_rnParent.Note(i - 1)
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_noteNext() As CNote
        Get
            Dim i As Integer = p_index
            If i < p_rnParent.Count - 1 Then
                Return p_rnParent.Note(i + 1)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Depth-first successor that ignores expansion state: the first child, else the next sibling
    ''' of this note or of the nearest ancestor that has one, else Nothing.
    ''' </summary>
    Public ReadOnly Property p_noteBelow() As CNote
        Get
            If Notes.Count > 0 Then
                Return Notes.Note(0)
            End If
            Dim noteNext As CNote
            Dim noteUp As CNote = Me
            Do While noteUp IsNot Nothing
                noteNext = noteUp.p_noteNext
                If noteNext IsNot Nothing Then
                    Return noteNext
                End If
                noteUp = noteUp.p_noteParent
            Loop
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Adds the parent's indent plus one to the index in the rack, so index 2 under a top-level
    ''' note gives 2 + 0 + 1 = 3. A detached note, or one missing from its rack, hits a debugger
    ''' break and returns -1.
    ''' </summary>
    Friend Function GetGlobalIndexSlowly() As Integer
        Dim iGlobal As Integer
        Dim rn As CRackOfNotes = p_rnParent
        If rn IsNot Nothing Then
            Dim i As Integer = rn.IndexOf(Me)
            If i >= 0 Then
                If m_noteParent IsNot Nothing Then
                    i += m_noteParent.GetIndentSlowly() + 1
                End If
                iGlobal = i
            Else
                Debugger.Break()
                Return -1
            End If
        Else
            Debugger.Break()
            Return -1
        End If
        Return iGlobal
    End Function
    Public ReadOnly Property Notes() As CRackOfNotes
        Get
            Return m_RackOfNotes
        End Get
    End Property
    ''' <summary>
    ''' The notebook is used only to draw a fresh key; m_bookParent stays Nothing until
    ''' p_notebookParent is set.
    ''' </summary>
    Public Sub New(ByVal notebook As CNoteBook)
        Init(notebook)
    End Sub
    Public Sub Init(ByVal notebook As CNoteBook)
        Init("K" & notebook.GetNextNoteKey())
    End Sub
    ''' <summary>
    ''' Replaces any existing rack, so calling an Init method again drops the current children.
    ''' </summary>
    Public Sub InitWithoutKey()
        m_RackOfNotes = New CRackOfNotes(Me)
    End Sub
    ''' <summary>
    ''' An empty key stops the debugger through gStop, but the key is still stored.
    ''' </summary>
    Public Sub Init(ByVal sKey As String)
        If sKey = "" Then
            modDebuging.gStop()
        End If
        m_sKey = sKey
        InitWithoutKey()
    End Sub
    ''' <summary>
    ''' Keeps the image's key when it has one, stores a copy of its content through the p_zContent
    ''' setter, and rebuilds the children from its sub-images.
    ''' </summary>
    Public Sub New(ByVal ni As CNoteImg, ByVal notebook As CNoteBook)
        If ni.m_sKey = "" Then
            Init(notebook)
        Else
            Init(ni.m_sKey)
        End If
        p_zContent = ni.m_zContent
        AddSubListFromImages(ni.m_zSubNotes, notebook)
    End Sub
    Public ReadOnly Property p_sKey() As String
        Get
            Return m_sKey
        End Get
    End Property
    Public ReadOnly Property p_rnNotes() As CRackOfNotes
        Get
            Return m_RackOfNotes
        End Get
    End Property
    Friend Property p_noteParent() As CNote
        Get
            Return m_noteParent
        End Get
        Set(ByVal value As CNote)
            m_noteParent = value
        End Set
    End Property
    ''' <summary>
    ''' Pushes the value down only when it differs, so the recursion stops at any subtree that
    ''' already holds it.
    ''' </summary>
    Friend Property p_notebookParent() As CNoteBook
        Get
            Return m_bookParent
        End Get
        Set(ByVal value As CNoteBook)
            If m_bookParent IsNot value Then
                m_bookParent = value
                If Notes IsNot Nothing Then
                    For Each note As CNote In Notes
                        note.p_notebookParent = value
                    Next
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Parent note's rack first, then the notebook's top-level rack, else Nothing for a detached
    ''' note.
    ''' </summary>
    Friend ReadOnly Property p_rnParent() As CRackOfNotes
        Get
            If m_noteParent IsNot Nothing Then
                Return m_noteParent.Notes
            End If
            If m_bookParent IsNot Nothing Then
                Return m_bookParent.Notes
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_rnSubNotes() As CRackOfNotes
        Get
            Return m_RackOfNotes
        End Get
    End Property
    ''' <summary>
    ''' The added child gets this note as its parent and inherits this note's notebook, which the
    ''' setter pushes through the child's whole subtree.
    ''' </summary>
    Public Sub Event_NoteAdded(ByVal Node As CNote) Implements IRNotesParent.Event_NoteAdded
        Node.p_noteParent = Me
        Node.p_notebookParent = p_notebookParent
    End Sub
    ''' <summary>
    ''' Clears the notebook on the removed subtree but leaves its p_noteParent pointing here.
    ''' </summary>
    Public Sub Event_NoteRemoved(ByVal Node As CNote) Implements IRNotesParent.Event_NoteRemoved
        Node.p_notebookParent = Nothing
    End Sub
    ''' <summary>
    ''' Layout: an Int16 marker, p_iRelScale, the note count, each note in order, then the rack's
    ''' own internals.
    ''' </summary>
    Friend Shared Sub WriteNoteListToDisk_io(ByVal notes As CRackOfNotes, ByVal w As CWriter)
        w.m_bw.Write(CShort(23702))
        w.m_bw.Write(notes.p_iRelScale)
        w.m_bw.Write(notes.Count)
        For Each note As CNote In notes
            note.WriteToBw_io(w)
        Next
        notes.WriteInternalsToBw(w)
    End Sub
    ''' <summary>
    ''' Layout read back by InitFromBr_io: Int16 version 6, key, expanded flag, then for each cell 0
    ''' item a True flag, its Int32 type and its data, a closing False, and then the child list.
    ''' Only cell 0 is written.
    ''' </summary>
    Public Sub WriteToBw_io(ByVal w As CWriter)
        w.m_bw.Write(CShort(6))
        w.m_bw.Write(m_sKey)
        w.m_bw.Write(m_bIsExpanded)
        For Each c As IContent In m_zContentItems(0)
            w.m_bw.Write(True)
            w.m_bw.Write(CInt(c.p_ContentType))
            c.WriteToBw_io(w)
        Next
        w.m_bw.Write(False)
        WriteNoteListToDisk_io(Notes, w)
    End Sub
    ''' <summary>
    ''' Each item is preceded by True and the list ends with False; unlike the note format, each
    ''' item also carries an Int32 version 1 written by WriteContentToBw_io.
    ''' </summary>
    Public Shared Sub WriteContentListToBw_io(ByVal zContent As ObjectModel.Collection(Of IContent), ByVal w As CWriter)
        Dim bw As BinaryWriter = w.m_bw
        For Each c As IContent In zContent
            bw.Write(True)
            WriteContentToBw_io(c, w)
        Next
        bw.Write(False)
    End Sub
    Public Shared Function ReadContentListFromBr_io(ByVal r As CReader) As ObjectModel.Collection(Of IContent)
        Dim zC As New ObjectModel.Collection(Of IContent)
        While r.m_br.ReadBoolean()
            zC.Add(ReadContentFromBr_io(r))
        End While
        Return zC
    End Function
    Public Shared Sub WriteContentToBw_io(ByVal c As IContent, ByVal w As CWriter)
        w.m_bw.Write(1)
        w.m_bw.Write(CInt(c.p_ContentType))
        c.WriteToBw_io(w)
    End Sub
    ''' <summary>
    ''' Expects version 1 followed by a known content type; any other version or type raises
    ''' IOException.
    ''' </summary>
    Public Shared Function ReadContentFromBr_io(ByVal r As CReader) As IContent
        Dim iVersion As Integer = r.m_br.ReadInt32()
        If iVersion = 1 Then
            Select Case r.m_br.ReadInt32()
                Case EContentType.Text
                    Dim cText As New CContent_Text
                    cText.ReadFromBr(r)
                    Return cText
                Case EContentType.Check
                    Dim cCheck As New CContent_CheckBox
                    cCheck.ReadFromBr(r)
                    Return cCheck
                Case EContentType.URL
                    Dim cUrl As New CContent_URL
                    cUrl.ReadFromBr(r)
                    Return cUrl
                Case EContentType.Picture
                    Dim cPicture As New CContent_Picture
                    cPicture.ReadFromBr(r)
                    Return cPicture
                Case EContentType.Clip
                    Dim cClip As New CContent_Clip
                    cClip.ReadFromBr(r)
                    Return cClip
                Case Else
                    Throw New IOException("File corruption.")
            End Select
        End If
        Throw New IOException("File corruption.")
    End Function
    ''' <summary>
    ''' Only version 6 is accepted. Init(sKey) creates a fresh child rack before any content is
    ''' read, and the items are appended to cell 0 without clearing what is already there. The
    ''' notebook then reads the children into that new rack.
    ''' </summary>
    Public Sub InitFromBr_io(ByVal r As CReader, ByVal bookContext As CNoteBook)
        Dim iVersion As Short = r.m_br.ReadInt16()
        Dim c As IContent
        Dim sKey As String
        Select Case iVersion
            Case 6
                sKey = r.m_br.ReadString()
                Init(sKey)
                m_bIsExpanded = r.m_br.ReadBoolean()
                While r.m_br.ReadBoolean()
                    c = Nothing
                    Select Case CType(r.m_br.ReadInt32(), EContentType)
                        Case EContentType.Text
                            c = New CContent_Text
                        Case EContentType.Check
                            c = New CContent_CheckBox
                        Case EContentType.URL
                            c = New CContent_URL
                        Case EContentType.Picture
                            c = New CContent_Picture
                        Case EContentType.Clip
                            c = New CContent_Clip
                        Case Else
                            ' An unknown type leaves c as Nothing, which leads to the IOException
                            ' below.
                            modDebuging.gStop()
                    End Select
                    If c IsNot Nothing Then
                        c.ReadFromBr(r)
                        m_zContentItems(0).Add(c)
                    Else
                        modDebuging.gStop()
                        Throw New IOException("Error Reading Disk : content block type not recognized.")
                    End If
                End While
            Case Else
                Debugger.Break()
                Throw New IOException("Unrecognized note version.")
        End Select
        bookContext.ReadNoteListFromDisk_io(Notes, r)
    End Sub
    ''' <summary>
    ''' Reads the "binary" entry written by GetObjectData and treats context.Context as the
    ''' notebook. p_notebookParent must already be set because its p_TempStore is read first, and
    ''' any failure during reading is returned as a Desaster result instead of being thrown.
    ''' </summary>
    Friend Function Deserialize(ByVal info As SerializationInfo, ByVal context As StreamingContext) As CGeneralResult
        Dim br As BinaryReader
        Dim abData() As Byte
        Dim result As New CGeneralResult(EGeneralResult.OK, "")
        abData = CType(info.GetValue("binary", GetType(Byte())), Byte())
        br = New BinaryReader(New MemoryStream(abData))
        Dim r As New CReader(br, Nothing, p_notebookParent.p_TempStore)
        Try
            InitFromBr_io(r, CType(context.Context, CNoteBook))
        Catch ex As Exception
            result = New CGeneralResult(EGeneralResult.Desaster, "Disk Error")
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Serializes through WriteToBw_io into a memory stream and stores the buffer under "binary".
    ''' The CWriter gets a stream opened read-shared on the notebook's multi file, which is closed
    ''' once the data has been added.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim abData() As Byte
        Dim bw As BinaryWriter
        Dim ms As New MemoryStream
        bw = New BinaryWriter(ms)
        Dim w As New CWriter(bw, Nothing, EImgDest.Stream, New SubStreams.CMultiStream_Delaid(m_bookParent.p_sMultiFile, FileMode.Open, SubStreams.EFileShare.Read_Shared), m_bookParent.p_TempStore)
        WriteToBw_io(w)
        abData = ms.GetBuffer()
        info.AddValue("binary", abData)
        w.m_msSource.Close()
    End Sub
    Public Sub Event_SubNotesCleared() Implements IRNotesParent.Event_SubNotesCleared
    End Sub
    ''' <summary>
    ''' Depth in the tree: 0 for a top-level note, plus one for each ancestor note, found by walking
    ''' up the parents each time.
    ''' </summary>
    Public Function GetIndentSlowly() As Integer Implements IRNotesParent.GetIndentSlowly
        If m_noteParent Is Nothing Then
            Return 0
        End If
        Return m_noteParent.GetIndentSlowly() + 1
    End Function
    ''' <summary>
    ''' Chooses, in OeToCe, between the end of one item and the start of the next when an object
    ''' index falls on their shared boundary.
    ''' </summary>
    Public Enum EFavour
        Start
        Finish
    End Enum

End Class
End Namespace
