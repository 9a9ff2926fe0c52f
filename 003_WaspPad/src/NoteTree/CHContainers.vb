' Holds the child notes of one parent in two stores that mirror each other: a list that gives
' order and indices, and a hashtable that finds a note by its own p_sKey. Add, Insert and the
' removal methods update both stores and then report the change to the owning IRNotesParent. The
' rack also keeps an optional collection of column descriptors, each holding a width, and
' serializes them as a count followed by tagged records. CreateDelSel walks the children
' recursively with a ByRef mode that moves from Pre to During to Post as it meets the top and
' bottom notes of a selection, collecting deletions and moves as it goes. Sort returns a reordered
' copy and leaves the rack's own order unchanged.
Option Strict On
Namespace NoteTree

#Region "CHashtable_Notes CMyComparer_Up CColumnDesc CRackOfNotes"
Friend Class CHashtable_Notes
    Inherits general.CHashtable

    ''' <summary>
    ''' Keys the note by its own p_sKey, so Remove, ContainsKey and Note(String) find it under that
    ''' same key later.
    ''' </summary>
    Public Overloads Sub Add(ByVal tn As CNote)
        MyBase.Add(tn, tn.p_sKey)
    End Sub
    ''' <summary>
    ''' Casts the base lookup back to CNote; the Add above stores only CNote values.
    ''' </summary>
    Public Overloads Function Item(ByVal sNodeId As String) As CNote
        Return DirectCast(MyBase.Item(sNodeId), CNote)
    End Function
End Class
Friend Class CMyComparer_Up
    Implements System.Collections.IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
    End Function
End Class
#End Region

#Region "CColumnDesc"

''' <summary>
''' Describes one column of a note table; a descriptor built with no argument has the field default
''' width of 100.
''' </summary>
Friend Class CColumnDesc
#Region "Private General Properties"
    Friend m_iWidth As Integer = 100
#End Region

#Region "Public General Methods"
    ''' <summary>
    ''' Creates with a specified width
    ''' </summary>
    ''' <param name="iWidth">width in logical units</param>''' 
    ''' 
    Sub New()
    End Sub
    Sub New(ByVal iWidth As Integer)
        m_iWidth = iWidth
    End Sub
#End Region
#Region "Public IO Methods"
    Public Sub WriteToBw(ByVal w As general.CWriter)
        ' The tag comes before the width; InitFromBr reads the width only when it sees this same
        ' tag, so writer and reader must change together.
        w.m_bw.Write(CShort(12601))
        w.m_bw.Write(m_iWidth)
    End Sub
    Public Sub InitFromBr(ByVal r As general.CReader)
        Dim iCode As Int16 = r.m_br.ReadInt16
        ' An unrecognised tag reads nothing more and leaves m_iWidth at its current value.
        Select Case iCode

            Case 12601
                m_iWidth = r.m_br.ReadInt32
        End Select

    End Sub
#End Region
End Class
#End Region

#Region "CRackOfNotes"
Friend Class CRackOfNotes
    Implements IList
    ''' <summary>
    ''' Holds the same notes as m_ArrayList, keyed by p_sKey, for lookup by key.
    ''' </summary>
    Private m_Hashtable As New CHashtable_Notes
    ''' <summary>
    ''' Gives the order of the child notes; enumeration, Count and positional access all go through
    ''' this list.
    ''' </summary>
    Private m_ArrayList As New Generic.List(Of CNote)
    Private m_Parent As IRNotesParent
    Private m_iRelScale As Integer

#Region "Table features"
    ''' <summary>
    ''' All columns
    ''' </summary>
    ''' <remarks></remarks>
    Private m_zColDescs As ObjectModel.Collection(Of CColumnDesc)
    ''' <summary>
    ''' Stays zero until InsertColumn, SetColumnDescs or a read with a positive count creates the
    ''' collection.
    ''' </summary>
    Public ReadOnly Property p_iNumCols() As Integer
        Get
            If m_zColDescs IsNot Nothing Then
                Return m_zColDescs.Count
            End If
            Return 0
        End Get
    End Property
    ''' <summary>
    ''' A negative iAt appends. Each existing note gets EnsureCells with the count taken before the
    ''' new descriptor goes in; with 2 columns, notes receive EnsureCells(2) and then the collection
    ''' grows to 3. Returns the index that was used.
    ''' </summary>
    Public Function InsertColumn(Optional ByVal iAt As Integer = -1) As Integer
        If m_zColDescs Is Nothing Then
            m_zColDescs = New ObjectModel.Collection(Of CColumnDesc)
        End If
        If iAt < 0 Then iAt = m_zColDescs.Count
        Dim cd As New CColumnDesc
        Dim n As CNote
        For Each n In m_ArrayList
            n.EnsureCells(Me.p_iNumCols)
        Next
        m_zColDescs.Insert(iAt, cd)
        Return iAt
    End Function
#Region "IO Functions"
    Public Sub WriteInternalsToBw(ByVal w As general.CWriter)
        If m_zColDescs Is Nothing Then
            ' A missing collection is written as count 0, which ReadInternalsFromBr turns back
            ' into no collection.
            w.m_bw.Write(0)
        Else
            w.m_bw.Write(m_zColDescs.Count)
            Dim cd As CColumnDesc
            For Each cd In m_zColDescs
                cd.WriteToBw(w)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Only version 23702 is read; any other version reads no bytes and leaves the columns as they
    ''' were. A count of zero or less also leaves m_zColDescs untouched.
    ''' </summary>
    Public Sub ReadInternalsFromBr(ByVal iVersion As Integer, ByVal r As general.CReader)
        Select Case iVersion
            Case 23702
                Dim iNumColDescs As Integer = r.m_br.ReadInt32
                If iNumColDescs > 0 Then
                    m_zColDescs = New ObjectModel.Collection(Of CColumnDesc)
                    Dim cd As CColumnDesc
                    While iNumColDescs > 0
                        cd = New CColumnDesc
                        cd.InitFromBr(r)
                        m_zColDescs.Add(cd)
                        iNumColDescs -= 1
                    End While
                End If
        End Select

    End Sub
#End Region

    Public Sub SetColumnDescs(ByVal zCDs As ObjectModel.Collection(Of CColumnDesc))
        ' Keeps the caller's collection object itself, so later InsertColumn calls change the
        ' collection that the caller holds.
        m_zColDescs = zCDs
    End Sub

    ''' <summary>	
    ''' Returns the pth column or nothing
    ''' </summary>
    ''' <param name="iCol">column index in question</param>
    '''<remarks></remarks>
    Default Public ReadOnly Property p_ColDesc(ByVal iCol As Integer) As CColumnDesc
        Get
            ' Returns Nothing, not an exception, when there are no columns or iCol is at or past
            ' the count.
            If m_zColDescs IsNot Nothing AndAlso iCol < m_zColDescs.Count Then
                Return m_zColDescs.Item(iCol)
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Each child adds its own ids and recurses into its subtree, so the ids come back in tree
    ''' order.
    ''' </summary>
    Public Sub GetListOfSubStreamIds(ByVal zIds As Microsoft.VisualBasic.Collection)
        Dim n As CNote
        For Each n In m_ArrayList
            n.GetListOfSubStreamIds(zIds)
        Next
    End Sub
    Public Sub GetCollectionOfParagraphs(ByVal zParas As ObjectModel.Collection(Of String), ByVal iIndent As Integer)
        Dim n As CNote
        For Each n In m_ArrayList
            n.GetCollectionOfParagraphs(zParas, iIndent)
        Next
    End Sub
    Public Property p_iRelScale() As Integer
        Get
            Return m_iRelScale
        End Get
        Set(ByVal Value As Integer)
            m_iRelScale = Value
        End Set
    End Property
    Public Function Sort(ByVal SortDirection As ESortDirection) As CNote()
        ' Works on a copy so that m_ArrayList keeps its order.
        Dim zns(m_ArrayList.Count - 1) As CNote
        m_ArrayList.CopyTo(zns)

        Dim iDir As Int32 = 1
        ' Adjacent pairs are compared by plain text. With Up, a pair stays in place only when
        ' String.Compare returns -1; in the other direction, only when it returns 1. Any other
        ' result, including 0 for equal texts, swaps the pair on that pass. An empty rack gives an
        ' empty array.
        If SortDirection = ESortDirection.Up Then iDir = -1
        Dim iNext As Int32
        Dim n As CNote
        Dim sNote, sNextNote As String
        Dim i, i2 As Int32
        For i = 0 To zns.Length
            For i2 = 0 To zns.Length - 2
                iNext = i2 + 1
                sNote = zns(i2).GetPlainText
                sNextNote = zns(iNext).GetPlainText
                If String.Compare(sNote, sNextNote) <> iDir Then
                    n = zns(i2)
                    zns(i2) = zns(iNext)
                    zns(iNext) = n
                End If
            Next
        Next
        Return zns
    End Function

    ''' <summary>
    ''' One more than the parent's indent; the value is asked of the parent again on every call and
    ''' is never cached.
    ''' </summary>
    Public Function GetIndentSlowly() As Integer
        Return m_Parent.GetIndentSlowly + 1
    End Function
    ''' <summary>
    ''' Looks among this rack's own keys first, then asks each child in order to search beneath it,
    ''' and stops at the first non-Nothing result.
    ''' </summary>
    Public Function FindNoteFromKey(ByVal sKey As String) As CNote
        Dim ni As CNote = Me.Note(sKey)
        If ni Is Nothing Then
            Dim n As CNote
            For Each n In m_ArrayList
                ni = n.GetNoteFromKey(sKey)
                If ni IsNot Nothing Then
                    Exit For
                End If
            Next
        End If
        Return ni
    End Function

    ''' <summary>
    ''' dtm is ByRef and shared by the whole recursion, so a nested call that meets nTop or nBot
    ''' changes the mode for the rest of the caller's loop. In Pre the walk descends only toward
    ''' nTop. In During each note is recorded for deletion. In Post, children of a deleted bottom
    ''' note become movers. indexDescendantOfTopInsertion is also ByRef, so moves made under nTop
    ''' keep counting up across calls.
    ''' </summary>
    Friend Sub CreateDelSel(ByRef dtm As EDelTraverseMode, ByVal nTop As CNote, ByVal nBot As CNote, ByVal zMovers As ObjectModel.Collection(Of NodeView.CMover), ByVal zDeletions As ObjectModel.Collection(Of NodeView.CDeletion), ByVal Base As eBase, ByRef indexDescendantOfTopInsertion As Integer, ByVal bParentDeleted As Boolean)
        Dim iSrcParentIndent As Integer = -1
        Dim i1forBots As Integer = 0

        For Each n As CNote In m_ArrayList
            Select Case dtm
                Case EDelTraverseMode.Pre
                    ' When nTop is found its children are visited in During mode, unless nTop is
                    ' also the bottom note.
                    If nTop Is n Then
                        dtm = EDelTraverseMode.During
                        If nBot IsNot nTop Then
                            'the WaspPad bot has a child, if the bot has a child then the bot can't be SubOfBottom
                            n.Notes.CreateDelSel(dtm, nTop, nBot, zMovers, zDeletions, eBase.Normal, indexDescendantOfTopInsertion, False)
                        End If
                    Else
                        ' Descends only into the branch that contains nTop; other branches are
                        ' skipped while in Pre.
                        If nTop.IsDescendantOf(n) Then
                            n.Notes.CreateDelSel(dtm, nTop, nBot, zMovers, zDeletions, eBase.Normal, indexDescendantOfTopInsertion, False)
                        End If
                    End If
                Case EDelTraverseMode.During
                    ' The bottom note is recorded, the mode becomes Post, and its children are
                    ' visited with bParentDeleted True so they become moves instead of deletions.
                    If n Is nBot Then
                        If zDeletions IsNot Nothing Then
                            zDeletions.Add(New NodeView.CDeletion(n, NodeView.EDeletionType.Delete))
                        End If
                        dtm = EDelTraverseMode.Post
                        'call recursivly with SDT_passed = SDT_SubOfBottom
                        n.Notes.CreateDelSel(dtm, nTop, nBot, zMovers, Nothing, eBase.SubOfBottom, indexDescendantOfTopInsertion, True)
                    Else
                        If zDeletions IsNot Nothing Then
                            'If type = Copy then zDeletions is Nothing
                            zDeletions.Add(New NodeView.CDeletion(n, NodeView.EDeletionType.Delete))
                        End If
                        ' The descent is made only to find nBot. Because zDeletions is passed as
                        ' Nothing, no note below this one is added to the deletion list.
                        If nBot.IsDescendantOf(n) Then
                            n.Notes.CreateDelSel(dtm, nTop, nBot, zMovers, Nothing, eBase.Normal, indexDescendantOfTopInsertion, True)
                        End If
                    End If
                Case EDelTraverseMode.Post
                    ' In Post only children of a deleted note are moved; later siblings in racks
                    ' whose parent survives stay where they are.
                    If bParentDeleted = False Then Exit Sub
                    'Adjust indent.
                    Dim iDiffIndent As Integer
                    Dim iDestIndent As Integer = nTop.GetIndentSlowly
                    ' Computed once per rack, because every child here shares the same parent
                    ' indent.
                    If iSrcParentIndent = -1 Then iSrcParentIndent = GetIndentSlowly()
                    ' A positive difference puts the child under nTop. Example: rack indent 3,
                    ' nTop indent 2, so the difference is 1 and the child goes into nTop at
                    ' indexDescendantOfTopInsertion, which then counts up. A difference of 0 or
                    ' less climbs that many parents from nTop and inserts after that ancestor in
                    ' its own parent. With rack indent 2 and nTop indent 2, children land at
                    ' nTop.p_index+1, then +2, and so on through i1forBots.
                    iDiffIndent = iSrcParentIndent - iDestIndent
                    If iDiffIndent >= 1 Then
                        zMovers.Add(New NodeView.CMover(n, nTop, indexDescendantOfTopInsertion, NodeView.CMover.EDelayFromIndex.No))
                        indexDescendantOfTopInsertion += 1
                    Else
                        Dim indexNext As Integer
                        Dim parentCurrent As CNote = nTop
                        While iDiffIndent < 0
                            parentCurrent = parentCurrent.p_noteParent
                            iDiffIndent += 1
                        End While

                        indexNext = parentCurrent.p_index
                        zMovers.Add(New NodeView.CMover(n, parentCurrent.p_noteParent, indexNext + 1 + i1forBots, NodeView.CMover.EDelayFromIndex.No))
                        i1forBots += 1
                    End If
            End Select

        Next

    End Sub

    Public Function IndexOf(ByVal node As CNote) As Integer
        Return Me.m_ArrayList.IndexOf(node)
    End Function
    Sub Remove(ByVal node As CNote)
        ' Only a note whose key is present is removed. It is torn down first, then dropped from
        ' both stores. The parent hears of the removal and, once the last note is gone, of the
        ' clearing.
        If m_Hashtable.ContainsKey(node.p_sKey) Then
            node.TearDown()
            m_Hashtable.Remove(node.p_sKey)
            m_ArrayList.Remove(node)
            m_Parent.Event_NoteRemoved(node)
            If m_Hashtable.Count = 0 Then
                m_Parent.Event_SubNotesCleared()
            End If
        End If
    End Sub


    Public Function ContainsKey(ByVal sKey As String) As Boolean
        Return m_Hashtable.ContainsKey(sKey)
    End Function

    Public Sub RemoveByKey(ByVal sKey As String)
        ' Unlike Remove, this does not call TearDown and does not raise Event_SubNotesCleared when
        ' the rack empties.
        If m_Hashtable.ContainsKey(sKey) Then
            Dim ni As CNote = m_Hashtable.Item(sKey)
            m_Hashtable.Remove(sKey)
            m_ArrayList.Remove(ni)
            m_Parent.Event_NoteRemoved(ni)
        End If
    End Sub

    Public Sub New(ByVal Parent As IRNotesParent)
        m_Parent = Parent
    End Sub
    Public Overloads Function Insert(ByVal tn As CNote, ByVal index As Integer) As Boolean
        ' -1 appends. An index past Count returns False and changes nothing; with 3 notes, index 3
        ' appends and index 4 fails. Other negative values reach List.Insert, which throws
        ' ArgumentOutOfRangeException.
        If index = -1 Then
            index = m_ArrayList.Count
        End If
        If index > m_ArrayList.Count Then Return False
        If m_ArrayList.Count = index Then
            m_ArrayList.Add(tn)
        Else
            m_ArrayList.Insert(index, tn)
        End If
        m_Hashtable.Add(tn)
        m_Parent.Event_NoteAdded(tn)
        Return True
    End Function
    Public Overloads Function Add(ByVal tn As CNote) As Integer
        m_ArrayList.Add(tn)
        m_Hashtable.Add(tn)
        Me.m_Parent.Event_NoteAdded(tn)
        ' The index of the appended note.
        Return m_ArrayList.Count - 1
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_ArrayList.GetEnumerator
    End Function

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return m_ArrayList.Count
        End Get
    End Property

    Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Stop
    End Sub

    ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property

    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property

    Public Overloads Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        ' Only an object whose exact type is CNote is accepted. Other objects, including
        ' subclasses, are ignored and give -1.
        If value.GetType Is GetType(CNote) Then Return Me.Add(DirectCast(value, CNote))
        Return -1
    End Function


    Public Sub Clear() Implements System.Collections.IList.Clear
        ' An empty rack raises no event. The cleared notes are not torn down.
        If Me.Count > 0 Then
            m_Hashtable.Clear()
            m_ArrayList.Clear()
            m_Parent.Event_SubNotesCleared()
        End If
    End Sub


    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        ' Only values whose exact type is CNote are looked up, by key; any other value gives
        ' False.
        If value.GetType Is GetType(CNote) Then
            Return m_Hashtable.Contains(DirectCast(value, CNote).p_sKey)
        End If
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Stop
    End Function

    Public Overloads Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        ' Values of any other type are ignored without error; index -1 appends.
        If value.GetType Is GetType(CNote) Then
            Me.Insert(DirectCast(value, CNote), index)
        End If
    End Sub

    ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.m_ArrayList.Item(index)
        End Get
        Set(ByVal Value As Object)
            Stop
        End Set
    End Property
    Public ReadOnly Property Note(ByVal index As Integer) As CNote
        Get
            Return Me.m_ArrayList.Item(index)
        End Get
    End Property
    Public ReadOnly Property Note(ByVal sNodeId As String) As CNote
        Get
            Return m_Hashtable.Item(sNodeId)
        End Get
    End Property
    Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Stop
    End Sub

    Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        Stop
    End Sub
End Class
#End Region
End Namespace
