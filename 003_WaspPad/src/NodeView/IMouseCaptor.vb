' The type that IBlock.OnMouseDown returns. It handles mouse move and button-up events and draws a
' cursor onto a Graphics.
Option Strict On
Option Explicit On

Imports WaspPad.NoteTree

Namespace NodeView
  Interface IMouseCaptor
    Sub OnMouseMove(ByVal e As MouseEventArgs, ByVal MouseArgs As CMouseArgs)
    Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal MouseArgs As CMouseArgs)
    Sub RenderCursor(ByVal g As Graphics)
  End Interface
End Namespace
