' Records typing one character into a note at a content index, and replays it by inserting or
' deleting that object in the note found by key. Redo leaves the caret just after the character
' and Undo just before it, both through SetSelect with an offset. The tree node is reformatted
' only when the Update flag is set.
Imports WaspPad.central
Imports WaspPad.NoteTree
Imports WaspPad.general
Namespace NodeView
Friend Class CRecord_InsertChar
    Implements IRecord
    Private m_treeEdit As CTree
    Private m_NoteRoot As INodelistContainer = Nothing
    Private m_keyNoteAt As String = ""

    ''' <summary>
    ''' Held as Object because Init accepts any object, though the constructor passes a Char.
    ''' </summary>
    Private m_charInsert As Object = Nothing
    Private m_ceInsertAt As Integer = 0

    Public Sub ApplySelRecAfter() Implements IRecord.ApplySelRecAfter
        Me.SetSelect(1)
    End Sub

    Public Sub New(ByVal NoteRoot As INodelistContainer, _
                           ByVal treeEdit As CTree, _
                           ByVal skeyAt As String, _
                           ByVal ceAt As Integer, _
                           ByVal charInsert As Char)

        Me.Init(NoteRoot, treeEdit, skeyAt, ceAt, charInsert)

    End Sub 'New
    Public Sub Redo(ByVal UpdateAndSel As ERecActions) _
                Implements IRecord.Redo

        ' The note is looked up again on every call. When the key finds none, modDebuging.gStop is
        ' called and the note is left unchanged.
        Dim note As CNote = m_treeEdit.m_NoteSource.FindNoteFromKey(m_keyNoteAt)

        If note IsNot Nothing Then
            note.InsertObject(m_charInsert, m_ceInsertAt)
            If (UpdateAndSel And ERecActions.Update) Then
                Me.UpdateDisplay()
            End If
            If (UpdateAndSel And ERecActions.Select) Then
                Me.SetSelect(1)
            End If

        Else
            modDebuging.gStop()
        End If

    End Sub 'Redo
    Public Sub Undo(ByVal UpdateAndSel As ERecActions) Implements IRecord.Undo

        Dim note As CNote = m_treeEdit.m_NoteSource.FindNoteFromKey(m_keyNoteAt)
        If note IsNot Nothing Then

            ' Deletes at the same index the insert used, so Redo and Undo must alternate for the
            ' note's content to match.
            note.DeleteObject(m_ceInsertAt)
            If (UpdateAndSel And ERecActions.UpdateAndSelect) Then
                ' Either flag enters here, and each is tested on its own below, so Select alone
                ' moves the caret as in Redo.
                If (UpdateAndSel And ERecActions.Update) Then
                    Me.UpdateDisplay()
                End If
                If (UpdateAndSel And ERecActions.Select) Then
                    Me.SetSelect(0)
                End If
            End If
        Else
            modDebuging.gStop()
        End If

    End Sub 'Undo

    Public Sub Init(ByVal NoteRoot As INodelistContainer, _
                               ByVal treeEdit As CTree, _
                               ByVal skeyAt As String, _
                               ByVal ceAt As Integer, _
                               ByVal charInsert As Object)
        m_NoteRoot = NoteRoot
        m_treeEdit = treeEdit
        Me.m_keyNoteAt = skeyAt
        Me.m_ceInsertAt = ceAt

        m_charInsert = charInsert

    End Sub 'Init

    Public Sub UpdateDisplay()
        If Me.m_treeEdit IsNot Nothing Then
            Dim node As CNode = m_treeEdit.FindNodeFromKey(Me.m_keyNoteAt)
            If node IsNot Nothing Then
                node.ReformatHeader_PropogateResizes_AndInvalidate()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Example: an insert at content index 4 puts the caret at 5 after Redo (offset 1) and at 4
    ''' after Undo (offset 0). The content index is converted through node.CeToBe before the caret
    ''' is set.
    ''' </summary>
    Public Sub SetSelect(ByVal iDeltaLocation As Integer)

        ' The selection is cleared even when the node lookup below fails.
        Me.m_treeEdit.ClearSelection()
        Dim node As CNode = Me.m_treeEdit.FindNodeFromKey(Me.m_keyNoteAt)
        If node IsNot Nothing Then

            Dim beAt As Integer = node.CeToBe(Me.m_ceInsertAt + iDeltaLocation)
            m_treeEdit.SetCharacterEntryLocation(New CAt(node, beAt), _
                                                   CTree.ESetPermanentX.Yes)
        End If
    End Sub
End Class 'CRecord_InsertChar
End Namespace
