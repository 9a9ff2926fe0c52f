' Wraps the Size and Rectangle value types in classes. Holders of the same CSize or CBox therefore
' see each other's changes, unlike copies of a plain Size or Rectangle.
Namespace general
Friend Class CSize
    Private m_size As Size
    Public Property Width() As Integer
        Get
            Return m_size.Width
        End Get
        Set(ByVal value As Integer)
            ' This works because m_size is a field, so the assignment changes the stored structure
            ' in place.
            m_size.Width = value
        End Set
    End Property
    Public Property Height() As Integer
        Get
            Return m_size.Height
        End Get
        Set(ByVal value As Integer)
            m_size.Height = value
        End Set
    End Property
End Class

Friend Class CBox
    Private m_Rectangle As Rectangle
    Public Property p_size() As Size
        Get
            Return m_Rectangle.Size
        End Get
        Set(ByVal value As Size)
            ' Changing the size leaves the location unchanged, and setting p_location keeps the
            ' size. p_Width and p_Height each alter one dimension of the same rectangle.
            m_Rectangle.Size = value
        End Set
    End Property
    Public Property p_location() As Point
        Get
            Return m_Rectangle.Location
        End Get
        Set(ByVal value As Point)
            m_Rectangle.Location = value
        End Set
    End Property
    Public Property p_Width() As Integer
        Get
            Return m_Rectangle.Width
        End Get
        Set(ByVal value As Integer)
            m_Rectangle.Width = value
        End Set
    End Property
    Public Property p_Height() As Integer
        Get
            Return m_Rectangle.Height
        End Get
        Set(ByVal value As Integer)
            m_Rectangle.Height = value
        End Set
    End Property

End Class
End Namespace
