' Character code constants for the handler: 13 for carriage return and 32 for space.
Imports WaspPad.NoteTree
Imports System.Windows.Forms

Namespace NodeView
Partial Class CDrawingTreeHandler

	Private Const RETURNED As Integer = 13
	Private Const SPACE As Integer = 32

End Class
End Namespace
