' Node flag values None, Open, Closed and ClosedDummy, numbered 0 to 3.
Option Explicit On
Option Strict On
Imports System.Windows.Forms
Namespace NodeView
  Enum FNodeFlags
    None
    Open
    Closed
    ClosedDummy
  End Enum
End Namespace
