' A stored selection that reports its ESelRecType and applies itself to a CTree.
Option Explicit On
Option Strict On
Namespace NodeView
  Interface ISelectionRecord
    ReadOnly Property p_type() As ESelRecType
    Sub Apply(ByVal tree As CTree)
  End Interface
End Namespace
