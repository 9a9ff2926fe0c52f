' Note-tree enums for which ends are open, delete traversal stage, content kind, delete result,
' sort direction and base kind. EContentType sets explicit values that skip 1, so stored numbers
' need not match member order.
Option Explicit On
Option Strict On
Imports System.Windows.Forms
Namespace NoteTree
  Enum EEndOpenness
    None
    Start
    [end]
    Both
  End Enum
  Enum EDelTraverseMode
    Pre
    During
    Post
  End Enum
#Region "enmes"
  Enum EContentType
    Text = 0
    Check = 2
    URL = 3
    Picture = 4
    Clip = 5
  End Enum
#End Region
  Enum EDeleteContent
    Yes
    No
  End Enum
#Region "Sort"
  Enum ESortDirection
    Up
    Down
  End Enum
#End Region
  Enum eBase
    Normal
    SubOfBottom
  End Enum
End Namespace
