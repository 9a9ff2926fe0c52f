Option Strict On
Option Explicit On

Namespace NoteTree

  ' Interface for communication with parent; the instance that created the rack agrees
  ' to keep the neccessary connection  parent -> rack -> note
  ' Notes rack has enough information to tell the note that it was erased.

  Interface IRNotesParent
    ''' <summary>
    ''' The rack reports each added or removed note, and a full clear, through these calls.
    ''' </summary>
    Sub Event_NoteAdded(ByVal Node As CNote)
    Sub Event_NoteRemoved(ByVal Node As CNote)
    Sub Event_SubNotesCleared()

    Function GetIndentSlowly() As Integer
  End Interface

End Namespace
