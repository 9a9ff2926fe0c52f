' Records a content edit of one note as its old and new content collections. On Undo or Redo it
' writes a copy of the chosen collection back into the note found by m_keyNoteTarget. Both paths
' return the tree's node for that key, so the caller can start reformatting there.
Imports System.Collections.ObjectModel
Imports WaspPad.NoteTree
Namespace NodeView
Friend Class CContentChange
    Implements IContentChange

    Friend m_keyNoteTarget As String = ""
    Friend m_zNewContent As Collection(Of IContent)
    Friend m_zOldContent As Collection(Of IContent)

    Public Function CopyStoredContentToTarget(ByVal NoteRoot As INodelistContainer, _
                                              ByVal TreeEdit As CTree, _
                                              ByVal zContent As Collection(Of IContent)) As CNode

        Dim Node As CNode = Nothing
        ' If the key finds no note, nothing is written, but the node lookup below still runs and
        ' may return Nothing.
        Dim Note As CNote = TreeEdit.m_NoteSource.FindNoteFromKey(Me.m_keyNoteTarget)
        If Note IsNot Nothing Then
            Note(0) = NoteTree.ModNotes.CopyCollectionOfContent(zContent) 'zContent C= IContent
            Note.ExpandToVisibility()
        End If

        Return TreeEdit.FindNodeFromKey(m_keyNoteTarget)

    End Function

    Public Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Redo
        Return Me.CopyStoredContentToTarget(NoteRoot, TreeEdit, m_zNewContent)
    End Function
    Public Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Undo
        Return Me.CopyStoredContentToTarget(NoteRoot, TreeEdit, m_zOldContent)
    End Function
End Class 'CContentChange
End Namespace
