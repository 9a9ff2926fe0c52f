' A three-way selected flag with the values None, Selected and SelectedOff.
Option Explicit On
Option Strict On
Imports System.Windows.Forms
Namespace NodeView
#Region "Enums"
  Enum ESelectedState
    None
    Selected
    SelectedOff
  End Enum
#End Region
End Namespace
