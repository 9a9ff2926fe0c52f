' A user control that paints an assigned image from its top-left corner, with transparent back
' colours allowed.
Imports System.Drawing.Drawing2D
Public Class TransImage
    Inherits UserControl

    Public Sub New()
        Me.InitializeComponent()
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub
    Private Sub TransImage_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        

    End Sub
    Private m_img As Image
    Public Property Image() As Image
        Get
            Return m_img
        End Get
        Set(ByVal value As Image)
            ' Setting the image does not invalidate the control, so the new image appears only at
            ' the next repaint.
            m_img = value
        End Set
    End Property

    Protected Overloads Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If Me.m_img IsNot Nothing Then
            e.Graphics.CompositingMode = CompositingMode.SourceOver
            e.Graphics.CompositingQuality = CompositingQuality.HighQuality
            e.Graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
            ' Drawn at the image's own size, so a larger image is clipped rather than scaled.
            e.Graphics.DrawImage(Me.m_img, 0, 0, Me.m_img.Width, Me.m_img.Height)
        End If
    End Sub
End Class
