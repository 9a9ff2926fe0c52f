' Records the removal or creation of one note by its key, parent key and index, and carries out
' either step as Redo or Undo. EDeletionType decides the direction: a Delete record removes the
' note on Redo and reinserts it on Undo, and any other type does the reverse. Delete keeps the
' removed note object in m_noteDeleted, and Create inserts that same object. So Create needs a
' Delete on this record to have run first.
Imports System.Collections.ObjectModel
Imports WaspPad.NoteTree
Namespace NodeView
Friend Class CDeletion

    Friend m_DeletionType As EDeletionType = EDeletionType.Delete

    Friend m_keyTarget As String = ""
    Friend m_indexTarget As Integer = 0
    ''' <summary>
    ''' Stays empty for a top-level note, and Create then inserts into the container's bound
    ''' sublist.
    ''' </summary>
    Friend m_keyParent As String = ""
    Friend m_zContent As Collection(Of IContent)
    Friend m_znodeimgsSub As Collection(Of CNoteImg)
    Friend m_noteDeleted As CNote

    Public Sub New(ByVal nTarget As CNote, _
                   Optional ByVal DeletionType As EDeletionType = EDeletionType.Delete)

        m_DeletionType = DeletionType
        m_indexTarget = nTarget.p_index

        If nTarget.p_noteParent IsNot Nothing Then
            Me.m_keyParent = nTarget.p_noteParent.p_sKey
        End If
        Me.m_keyTarget = nTarget.p_sKey
        m_zContent = nTarget.CopyContent()

    End Sub 'New

    Public Sub Delete(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)

        Dim rack As CRackOfNotes = NoteSource.p_notesBoundSublist
        If rack IsNot Nothing Then
            Me.m_noteDeleted = notebook.FindNoteFromKey(m_keyTarget)
            If Me.m_noteDeleted IsNot Nothing Then
                ' The note is removed from whatever rack holds it now, not from the rack under
                ' m_keyParent.
                Dim rackBoundTo As CRackOfNotes = Me.m_noteDeleted.p_notesParent
                If rackBoundTo IsNot Nothing Then
                    rackBoundTo.RemoveByKey(Me.m_keyTarget)
                End If
            End If
        End If

    End Sub 'Delete

    Public Sub Create(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)
        Dim Notes As CRackOfNotes
        Dim parent As CNote = notebook.FindNoteFromKey(Me.m_keyParent)

        If parent IsNot Nothing Then
            Notes = parent.Notes
        Else
            Notes = NoteSource.p_notesBoundSublist
        End If

        If Notes IsNot Nothing Then
            ' The note goes back at the index it had when the record was built.
            Notes.Insert(Me.m_noteDeleted, Me.m_indexTarget)
        End If
    End Sub 'Create
    Public Sub Redo(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)
        If m_DeletionType = EDeletionType.Delete Then
            Me.Delete(NoteSource, notebook)
        Else
            Me.Create(NoteSource, notebook)
        End If
    End Sub 'Redo

    Public Sub Undo(ByVal NoteSource As INodelistContainer, ByVal notebook As CNoteBook)
        If m_DeletionType = EDeletionType.Delete Then
            Me.Create(NoteSource, notebook)
        Else
            Me.Delete(NoteSource, notebook)
        End If
    End Sub 'Undo

End Class 'CDeletion
End Namespace
