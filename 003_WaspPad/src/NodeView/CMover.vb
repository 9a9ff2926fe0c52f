' Records moving one note from one parent and index to another, by keys, and replays the move in
' either direction against the notebook. The from-position is either captured at construction or,
' when delayed, filled in by the first Redo from where the note actually sits. CompareTo orders
' movers by that from-index, and CRecord_Complex relies on this order when undoing several moves.
Imports WaspPad.NoteTree
Namespace NodeView
Friend Class CMover
    Implements IComparable

    Friend m_keyTarget As String = ""
    Friend m_keyFromParent As String = ""
    Friend m_indexFromAt As Integer = -1
    'only applicable for undo...may still be -1 if move encompases an actual
    ' deletion on redo. set to -1
    Friend m_keyToParent As String = ""
    Friend m_indexToAt As Integer = 0
    Enum EDelayFromIndex
        Yes
        No
    End Enum
    Public Sub New(ByVal nMover As CNote, _
                   ByVal nDestParent As CNote, _
                   ByVal indexDest As Integer, _
                   Optional ByVal DelayFromIndex As EDelayFromIndex = EDelayFromIndex.Yes)

        ' With EDelayFromIndex.Yes, the default, the from-index stays at -1 so that Redo reads it
        ' later.
        If DelayFromIndex = EDelayFromIndex.No Then
            Me.m_indexFromAt = nMover.p_index
        End If
        m_indexToAt = indexDest
        If nMover.p_noteParent IsNot Nothing Then
            m_keyFromParent = nMover.p_noteParent.p_sKey
        End If
        Me.m_keyTarget = nMover.p_sKey
        If nDestParent IsNot Nothing Then
            Me.m_keyToParent = nDestParent.p_sKey
        End If
    End Sub 'New
    Public Sub Redo(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)

        Dim rack As CRackOfNotes = NoteSource.p_notesBoundSublist
        If rack IsNot Nothing Then
            Dim Mover As CNote = notebook.FindNoteFromKey(m_keyTarget)
            If Mover IsNot Nothing Then
                'set from's, they are unset by undoing deletions.
                If m_indexFromAt = -1 Then
                    Me.m_indexFromAt = Mover.p_index
                    ' Cleared first so that a note without a parent records an empty key, which
                    ' Undo treats as the container's bound sublist.
                    Me.m_keyFromParent = ""
                    If Mover.p_noteParent IsNot Nothing Then
                        Me.m_keyFromParent = Mover.p_noteParent.p_sKey
                    End If
                End If

                'remove
                Dim rackFrom As CRackOfNotes = Mover.p_notesParent
                If rackFrom IsNot Nothing Then
                    rackFrom.RemoveByKey(Me.m_keyTarget)
                End If

                'insert
                Dim rackTo As CRackOfNotes = rack
                ' An empty m_keyToParent, or a key that finds no note, sends the note into the
                ' container's bound sublist. A found parent is also marked expanded so the moved
                ' note shows.
                If m_keyToParent <> "" Then
                    Dim NoteToNode As CNote = notebook.FindNoteFromKey(m_keyToParent)
                    If NoteToNode IsNot Nothing Then
                        rackTo = NoteToNode.Notes
                        NoteToNode.m_bIsExpanded = True
                    End If
                End If
                If rackTo IsNot Nothing Then
                    rackTo.Insert(Mover, m_indexToAt)
                End If
            End If
        End If

    End Sub 'Redo
    Public Sub Undo(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)

        Dim rack As CRackOfNotes = NoteSource.p_notesBoundSublist
        If rack IsNot Nothing Then

            Dim Mover As CNote = notebook.FindNoteFromKey(m_keyTarget)

            If Mover IsNot Nothing Then

                'remove from old
                Dim rackBoundTo As CRackOfNotes = Mover.p_notesParent
                If rackBoundTo IsNot Nothing Then
                    rackBoundTo.RemoveByKey(Me.m_keyTarget)
                End If

                'insert at old
                Dim Parent As CNote = notebook.FindNoteFromKey(Me.m_keyFromParent)

                Dim rackInsertTo As CRackOfNotes = rack
                If Parent IsNot Nothing Then
                    rackInsertTo = Parent.Notes
                    Parent.m_bIsExpanded = True
                End If
                ' Reinserting at the from-index is exact only when lower indices in that rack are
                ' already restored, which is why CRecord_Complex undoes movers in sorted order.
                rackInsertTo.Insert(Mover, m_indexFromAt)

            End If
        End If

    End Sub 'undo

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo

        ' Throws if obj is not a CMover. Example: from-indices 3 against 1 return 1, so Array.Sort
        ' puts the mover from index 1 first.
        Dim index As Integer = CType(obj, CMover).m_indexFromAt
        If Me.m_indexFromAt > index Then
            Return 1
        Else
            If Me.m_indexFromAt = index Then
                Return 0
            Else
                Return -1
            End If
        End If

    End Function 'CompareTo

End Class 'CMover

End Namespace
