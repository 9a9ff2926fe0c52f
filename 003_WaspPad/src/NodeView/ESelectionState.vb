' How much of an item is selected: nothing, all or part of its content, its node, or its node as
' secondary.
Option Explicit On
Option Strict On
Namespace NodeView
#Region "Enums"
  Enum ESelectionState
    NotSelected
    SelectedAllContent
    SelectedPartialContent
    SelectedNode
    SelectedNodeSecondary
    Unkown
  End Enum
#End Region
End Namespace
