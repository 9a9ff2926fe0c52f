' Bundles one user action as an optional content change, lists of created, moved and deleted
' notes, an optional secondary record, and before and after selection records. Redo replays the
' parts in this order: content, creations, movers, deletions, secondary record. Undo walks them
' back in reverse, with the movers sorted by their from-index. Both finish by optionally
' reformatting the tree from the content node and restoring a selection, as the ERecActions flags
' direct. If a Redo leaves the root list empty, m_noteLastDitch is added so the list keeps at
' least one note.
Imports System.Collections.ObjectModel
Imports WaspPad.central
Imports WaspPad.NoteTree


Namespace NodeView
''' <summary>
''' an action that may involve
''' changes to content
''' movement of branches
''' creation and deletion of whole branches and their children
''' </summary>
''' <remarks></remarks>
Friend Class CRecord_Complex
    Implements IRecord

    '1. content change
    '2. Movers
    '3. deleted branches
    '4. new branches

    Friend m_NoteSource As INodelistContainer
    Friend m_treeEdit As CTree
    Friend m_ContentChange As IContentChange
    Friend m_zNew As Collection(Of CDeletion)
    Friend m_zDeletions As Collection(Of CDeletion)
    Friend m_zMovers As Collection(Of CMover)
    ''' <summary>
    ''' Passed to the tree's ReformatAndInvallidate together with the content node.
    ''' </summary>
    Friend m_skeyCommonBaseNote As String = ""
    Friend m_selrecBefore As ISelectionRecord
    Friend m_selrecAfter As ISelectionRecord
    ''' <summary>
    ''' Replayed inside this record with ERecActions.None, so only this record reformats. When set,
    ''' its after-selection replaces this record's own in ApplySelRecAfter.
    ''' </summary>
    Friend m_SecondaryRecord As IRecord
    Public Sub SetSecondaryRecord(ByVal record As IRecord)
        m_SecondaryRecord = record
    End Sub
    ''' <summary>
    ''' Created on the first Redo that empties the root list and reused on later Redos, so its key
    ''' and the after-selection pointing at it stay the same.
    ''' </summary>
    Friend m_noteLastDitch As CNote = Nothing

    Public Sub New(ByVal noteRoot As INodelistContainer, _
               ByVal treeEdit As CTree, _
               ByVal skeyCommonBaseNote As String, _
               ByVal ContentChange As IContentChange, _
               ByVal zMovers As Collection(Of CMover), _
               ByVal zNew As Collection(Of CDeletion), _
               ByVal zDeletions As Collection(Of CDeletion), _
               ByVal selrecBefore As ISelectionRecord, _
               ByVal selrecAfter As ISelectionRecord)

        m_NoteSource = noteRoot
        m_treeEdit = treeEdit
        m_ContentChange = ContentChange
        m_zNew = zNew
        m_zDeletions = zDeletions
        m_zMovers = zMovers
        m_skeyCommonBaseNote = skeyCommonBaseNote
        m_selrecBefore = selrecBefore
        m_selrecAfter = selrecAfter
    End Sub 'New

    ''' <summary>
    ''' Replaces whatever before-selection the constructor received with an exact caret at the note
    ''' key and content index.
    ''' </summary>
    Public Sub SetBeforeCaretPos(ByVal skeyNodeAt As String, _
                                 ByVal ceFocussed As Integer)
        m_selrecBefore = New CSelectionRecord_ExactAt(skeyNodeAt, ceFocussed)
    End Sub
    Public Sub SetAfterCaretPos(ByVal skeyNodeAt As String, _
                                ByVal ceFocussed As Integer)
        m_selrecAfter = New CSelectionRecord_ExactAt(skeyNodeAt, ceFocussed)
    End Sub


    ''' <summary>
    ''' UpdateAndSel is a bit set. Update reformats from the node returned by the content change,
    ''' which is Nothing when there is no content change. Select applies the after-selection.
    ''' </summary>
    Friend Sub DoAction(ByVal UpdateAndSel As ERecActions)

        Dim nodeOfContent As CNode = Nothing
        If m_ContentChange IsNot Nothing Then
            nodeOfContent = m_ContentChange.Redo(m_NoteSource, m_treeEdit)
        End If

        If m_zNew IsNot Nothing Then
            Dim del As CDeletion
            For Each del In m_zNew
                del.Redo(Me.m_NoteSource, m_treeEdit.m_NoteSource)
            Next
        End If

        If m_zMovers IsNot Nothing Then
            Dim move As CMover
            For Each move In m_zMovers
                move.Redo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        If m_zDeletions IsNot Nothing Then
            Dim del As CDeletion
            For Each del In m_zDeletions
                del.Redo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        If m_SecondaryRecord IsNot Nothing Then
            m_SecondaryRecord.Redo(ERecActions.None)
        End If

        '27may13: make sure that the content node / base of notelist
        '  has at least one sibling under it. 
        If Me.m_NoteSource.p_notesBoundSublist.Count = 0 Then
            If m_noteLastDitch Is Nothing Then
                m_noteLastDitch = New CNote(m_treeEdit.m_NoteSource)
                m_noteLastDitch.EnsureMinimumContent()
                ' The caret goes to the start of the new note, replacing the recorded
                ' after-selection.
                Me.m_selrecAfter = New CSelectionRecord_ExactAt(m_noteLastDitch.p_sKey, 0)
            End If
            Me.m_NoteSource.p_notesBoundSublist.Add(m_noteLastDitch)
        End If

        If (UpdateAndSel And ERecActions.Update) Then
            ReformatAndInvallidate(nodeOfContent)
        End If
        If (UpdateAndSel And ERecActions.Select) Then
            ApplySelRecAfter()
        End If
    End Sub 'DoAction
    Public Sub Redo(ByVal UpdateAndSel As ERecActions) _
               Implements IRecord.Redo
        DoAction(UpdateAndSel)
    End Sub 'Redo

    Public Sub ReformatAndInvallidate(ByVal nodeAffected As CNode)
        m_treeEdit.ReformatAndInvallidate(nodeAffected, m_skeyCommonBaseNote)
    End Sub 'ReformatAndInvallidate


    Public Sub Undo(ByVal UpdateAndSel As ERecActions) Implements IRecord.Undo


        ' Removed first, before anything is restored, because this note exists only in the redone
        ' state.
        If m_noteLastDitch IsNot Nothing Then
            Me.m_NoteSource.p_notesBoundSublist.Remove(m_noteLastDitch)
        End If
        If m_SecondaryRecord IsNot Nothing Then
            m_SecondaryRecord.Undo(ERecActions.None)
        End If

        If m_zDeletions IsNot Nothing Then
            Dim del As CDeletion

            For Each del In m_zDeletions
                del.Undo(Me.m_NoteSource, m_treeEdit.m_NoteSource)
            Next
        End If

        If m_zMovers IsNot Nothing AndAlso m_zMovers.Count > 0 Then
            'undo movers by order of from's, lowest to highest
            'convert to array for ease
            Dim aMovers(m_zMovers.Count - 1) As CMover
            Dim iMover As Integer = 0
            Dim move As CMover

            For Each move In m_zMovers
                aMovers(iMover) = move
                iMover += 1
            Next

            ' Sorts through CMover.CompareTo, so movers that left lower indices are reinserted
            ' first. For example, from-indices 4, 1, 2 are undone as 1, 2, 4, and each insert
            ' lands in a slot whose lower neighbours are already back.
            Array.Sort(aMovers)
            Dim moveSorted As CMover

            For Each moveSorted In aMovers
                moveSorted.Undo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        If m_zNew IsNot Nothing Then
            Dim del As CDeletion

            For Each del In m_zNew
                del.Undo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        'nodeOfContent: used as parameter for ReformatAndInvallidate
        ' (which wants a node to start at)
        Dim nodeOfContent As CNode = Nothing
        ' Content is restored last, after deletions, moves and creations have been reversed, and
        ' its node is where the reformat starts.
        If m_ContentChange IsNot Nothing Then
            nodeOfContent = m_ContentChange.Undo(m_NoteSource, m_treeEdit)
        End If


        If (UpdateAndSel And ERecActions.Update) Then
            Me.ReformatAndInvallidate(nodeOfContent)
        End If
        If (UpdateAndSel And ERecActions.Select) Then
            ' Undo restores only this record's before-selection, never the secondary record's.
            If m_selrecBefore IsNot Nothing Then
                m_selrecBefore.Apply(m_treeEdit)
            End If
        End If
    End Sub 'Undo
    ''' <summary>
    ''' Called by DoAction under the Select flag. A secondary record's after-selection takes
    ''' precedence over this record's.
    ''' </summary>
    Public Sub ApplySelRecAfter() Implements IRecord.ApplySelRecAfter
        If m_SecondaryRecord IsNot Nothing Then
            m_SecondaryRecord.ApplySelRecAfter()
        Else
            If m_selrecAfter IsNot Nothing Then
                m_selrecAfter.Apply(m_treeEdit)
            End If
        End If
    End Sub

End Class 'CRecord_Complex
End Namespace
