' Kinds a selection record can report: None, Content, AtExact or Nodes.
Option Explicit On
Option Strict On
Namespace NodeView
#Region "Enums"
  Enum ESelRecType
    None
    Content
    AtExact
    Nodes
  End Enum
#End Region
End Namespace
