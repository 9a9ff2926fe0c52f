' A bare Control whose edges and gaps come straight from its own size. The top edge, left edge and
' left margin are fixed at zero, while the gaps and the right and bottom edges equal Width and
' Height. Painting runs the base OnPaint first and then the overridable Draw, which does nothing
' here, so a subclass paints by overriding Draw.
Imports WaspPad.general.modGeneral
Namespace NodeView
Friend Class CMargined
    Inherits Control


#Region " vertical edges "
    Public ReadOnly Property p_VGap() As Integer
        Get
            Return Height
        End Get
    End Property
    Public ReadOnly Property p_TopEdge() As Integer
        Get
            Return 0
        End Get
    End Property
    Friend Overridable Sub Draw(ByVal g As Graphics)

    End Sub
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Draw(e.Graphics)
    End Sub
#End Region

#Region " horizontal edges "
    Public ReadOnly Property p_LeftEdge() As Integer
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property p_HGap() As Integer
        Get
            Return Width
        End Get
    End Property
    Public ReadOnly Property p_BottomEdge() As Integer
        Get
            Return Height
        End Get
    End Property
    Public ReadOnly Property p_iLeftMargin() As Integer
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property p_RightEdge() As Integer
        Get
            Return Width
        End Get
    End Property
#End Region

End Class
End Namespace
