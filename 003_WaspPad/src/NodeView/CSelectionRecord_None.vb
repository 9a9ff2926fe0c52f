' Selection record for no selection; applying it only clears the tree's selection and caret.
Namespace NodeView
Friend Class CSelectionRecord_None
    Implements ISelectionRecord

    Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply
        tree.ClearSelectionAndCaret()
    End Sub 'Apply

    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.None
        End Get
    End Property
End Class 'CSelectionRecord_None
End Namespace
