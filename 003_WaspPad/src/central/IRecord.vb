' An undo record: Undo and Redo take an ERecActions choosing no action, update, select or both,
' and ApplySelRecAfter has no arguments.
Option Strict On
Option Explicit On

Namespace central
  Enum ERecActions
    None
    Update
    [Select]
    UpdateAndSelect
  End Enum
  Interface IRecord
    Sub Undo(ByVal UpdateAndSel As ERecActions)
    Sub Redo(ByVal UpdateAndSel As ERecActions)
    Sub ApplySelRecAfter()
  End Interface
End Namespace
