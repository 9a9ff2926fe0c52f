' A reversible edit: Undo and Redo take the note root and the edited tree, and each returns a
' CNode.
Option Explicit On
Option Strict On
Namespace NodeView
  Interface IContentChange
    Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode
    Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode
  End Interface
End Namespace
