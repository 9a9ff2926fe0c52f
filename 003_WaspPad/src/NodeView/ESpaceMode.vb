' Two spacing modes, Column and Froating, that code can choose between.
Option Explicit On
Option Strict On
Namespace NodeView
  Enum ESpaceMode
    Column
    Froating
  End Enum
End Namespace
