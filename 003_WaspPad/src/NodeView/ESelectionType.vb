' Selection enums: what a selection holds, where a traversal stands relative to it, which part is
' selected, and vertical move direction and step.
Option Explicit On
Option Strict On
Namespace NodeView
#Region "Enums"
  Enum ESelectionType
    None
    Nodes
    Content
  End Enum
  Enum ESelTravState
    Pre
    Inside
    Post
  End Enum
  Enum ESelectionPart
    None
    ContentStart
    ContentEnd
    ContentBoth
    ContentAll
    Node
  End Enum
  Enum EVDirection
    Up
    Down
  End Enum
  Enum EVAmount
    Line
    Page
  End Enum
#End Region
End Namespace
