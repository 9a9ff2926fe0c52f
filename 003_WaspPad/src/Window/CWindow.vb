' A tree of rectangular windows drawn onto a NodeView tree control. Each window keeps a desired
' area (scd) that Reformat turns into a screen area (scs), top-down from the roots. AddWindow
' links a child to its parent and tree. GetWindow hit-tests and RenderAll draws, both walking
' children in collection order and skipping hidden windows with their whole subtree. Capture,
' cursor and repaint requests go through the owning tree, so a tree must be set before those are
' used. Both hit testing and drawing read the screen area, so Reformat must run after any change
' to desired areas.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Window
    Friend Class CWindow
        Implements IWindowParent

        'IWindowParent implementation
        Friend m_scsArea As Rectangle           'Window area in screen coordinates
        ''' <summary>
        ''' For a child, Location is an offset from the parent's screen location. For a root, it is
        ''' used as the screen area unchanged.
        ''' </summary>
        Friend m_scdArea As Rectangle           'Where the window wants to be in screen coordinates for the current context.
        Private m_zWindows As New Collection(Of CWindow)
        Friend m_tree As NodeView.CTree             'The tree to which this window belongs
        Friend m_parent As IWindowParent
        ''' <summary>
        ''' When false, GetWindow and RenderAll ignore this window and every window below it.
        ''' </summary>
        Friend m_bShowable As Boolean = True    'Window can turn itself off (set false). Otherwise most apply to all
        Friend m_imgBackground As Image
        ''' <summary>
        ''' Scales only the background image's alpha in RenderAll; 1.0 leaves it as is, 0.5 halves
        ''' each pixel's alpha.
        ''' </summary>
        Friend m_nOpacity As Double = 1.0
        ''' <summary>
        ''' A non-empty value makes a left click open it through the shell and mouse moves show the
        ''' hand cursor.
        ''' </summary>
        Friend m_urlLink As String = ""

        Public Property p_scdLocation() As Point
            Get
                Return m_scdArea.Location
            End Get
            Set(ByVal Value As System.Drawing.Point)
                m_scdArea.Location = Value
            End Set
        End Property
        Public Property p_size() As Size
            Get
                Return m_scdArea.Size
            End Get
            Set(ByVal Value As System.Drawing.Size)
                m_scdArea.Size = Value
            End Set
        End Property
        Friend Sub SetBackgroundImage(ByVal imgBackground As Image)
            m_imgBackground = imgBackground
        End Sub
        Public Property Showable() As Boolean
            Get
                Return m_bShowable
            End Get
            Set(ByVal Value As Boolean)
                m_bShowable = Value
            End Set
        End Property
        Public Function GetWindow(ByVal e As MouseEventArgs) As CWindow
            Dim win As CWindow = Nothing

            ' The mouse location is compared with screen coordinates. The first child reporting a
            ' hit wins, so earlier-added children take precedence where children overlap.
            If m_scsArea.Contains(e.Location) And m_bShowable Then
                'Cycle though sub windows
                For Each wSub As CWindow In m_zWindows
                    win = wSub.GetWindow(e)
                    If win IsNot Nothing Then Exit For
                Next wSub
                'If the mouse is not over any sub windows, then it is over this window
                If win Is Nothing Then
                    win = Me
                End If
            End If

            Return win
        End Function
        Public Sub SetTree(ByVal tree As NodeView.CTree)
            m_tree = tree
            ' Pushes the tree down the whole subtree, so children added before this window had a
            ' tree receive it now.
            For Each w As CWindow In m_zWindows
                w.SetTree(tree)
            Next w
        End Sub
        Public Sub SetParent(ByVal wParent As IWindowParent)
            m_parent = wParent
        End Sub
        Public Sub AddWindow(ByVal w As CWindow)
            m_zWindows.Add(w)
            w.SetParent(Me)
            ' The child's subtree takes this window's current tree; a later SetTree on this window
            ' pushes any new tree down again.
            w.SetTree(m_tree)
        End Sub
        Protected Overridable Overloads Sub Render(ByVal g As Graphics)
            'Base window does not render.
            'Override class does
        End Sub
        Public Overloads Sub RenderAll(ByVal g As Graphics)
            If m_bShowable Then
                If m_imgBackground IsNot Nothing Then
                    'Some windows can have an image background. Render it with the appropriate opacity (default 1)
                    Dim m As Imaging.ColorMatrix
                    Dim ia As Imaging.ImageAttributes
                    Dim dia As Rectangle
                    Dim mPts As Single()()

                    'Changes the opacity of the bitmap usingthe color matrix
                    mPts = New Single()() _
                        {New Single() {1, 0, 0, 0, 0}, _
                        New Single() {0, 1, 0, 0, 0}, _
                        New Single() {0, 0, 1, 0, 0}, _
                        New Single() {0, 0, 0, CSng(m_nOpacity), 0}, _
                        New Single() {0, 0, 0, 0, 1}}
                    ' Identity matrix except the alpha-to-alpha entry, which multiplies each
                    ' pixel's alpha by m_nOpacity; at 0.25 an opaque pixel (alpha 255) ends up
                    ' near 64.
                    m = New System.Drawing.Imaging.ColorMatrix(mPts)

                    ia = New System.Drawing.Imaging.ImageAttributes()
                    ia.SetColorMatrix(m, Imaging.ColorMatrixFlag.Default, Imaging.ColorAdjustType.Bitmap)
                    'Render the image
                    dia = New Rectangle(m_scsArea.Location, m_imgBackground.Size)
                    ' The image is drawn at its own pixel size from the window's top-left corner,
                    ' not scaled to the window area.
                    g.DrawImage(m_imgBackground, dia, 0, 0, dia.Width, dia.Height, GraphicsUnit.Pixel, ia)
                    ia.Dispose()
                End If

                'For windows and then sub windows (in that order)
                Render(g)
                ' A child whose screen area lies entirely outside the current clip is skipped
                ' together with all of its sub windows.
                Dim vcb As RectangleF = g.VisibleClipBounds
                For Each w As CWindow In m_zWindows
                    If vcb.IntersectsWith(w.m_scsArea) Then
                        w.RenderAll(g)
                    End If
                Next w
            End If
        End Sub
        Public Sub Reformat(ByVal wfa As CWinFormatArgs)
            Dim w As CWindow
            'Set the screen location (and size) of this window
            If m_parent IsNot Nothing Then
                'Sub windows have a relative position
                m_scsArea.Location = m_parent.p_scsArea.Location
                ' Example: parent screen location (100,50) and desired area (10,20,30,40) give
                ' screen area (110,70,30,40). The parent's area must already be current, which the
                ' top-down recursion below ensures.
                m_scsArea.Size = m_scdArea.Size
                m_scsArea.Offset(m_scdArea.Location)
            Else
                'Parent windows have desired location as screen location
                m_scsArea = m_scdArea
            End If
            'Set the screen area of sub windows
            For Each w In m_zWindows
                w.Reformat(wfa)
            Next w
        End Sub
        Public ReadOnly Property p_scsArea() As System.Drawing.Rectangle Implements IWindowParent.p_scsArea
            Get
                Return m_scsArea
            End Get
        End Property
        ''' <summary>
        ''' Only stores the desired area; the screen area changes at the next Reformat. Subclasses
        ''' override this to place their children from the new size.
        ''' </summary>
        Public Overridable Sub SetScdArea(ByVal scdArea As System.Drawing.Rectangle)
            m_scdArea = scdArea
        End Sub
        Public ReadOnly Property p_scdArea() As System.Drawing.Rectangle
            Get
                Return m_scdArea
            End Get
        End Property
        ''' <summary>
        ''' The d-prefixed properties read or write the desired area, while the s-prefixed ones only
        ''' read the screen area computed by Reformat.
        ''' </summary>
        Public Property dLeft() As Integer
            Get
                Return m_scdArea.Left
            End Get
            Set(ByVal Value As Integer)
                m_scdArea.X = Value
            End Set
        End Property
        Public ReadOnly Property dRight() As Integer
            Get
                Return m_scdArea.Right
            End Get
        End Property
        Public Property dTop() As Integer
            Get
                Return m_scdArea.Y
            End Get
            Set(ByVal Value As Integer)
                m_scdArea.Y = Value
            End Set
        End Property
        Public ReadOnly Property dBottom() As Integer
            Get
                Return m_scdArea.Bottom
            End Get
        End Property
        Public ReadOnly Property sLeft() As Integer
            Get
                Return m_scsArea.Left
            End Get
        End Property
        Public ReadOnly Property sRight() As Integer
            Get
                Return m_scsArea.Right
            End Get
        End Property

        Public ReadOnly Property [sTop]() As Integer
            Get
                Return m_scsArea.Y
            End Get
        End Property

        Public ReadOnly Property sBottom() As Integer
            Get
                Return m_scsArea.Bottom
            End Get
        End Property
        Public Property Width() As Integer
            Get
                Return m_scdArea.Width
            End Get
            Set(ByVal Value As Integer)
                m_scdArea.Width = Value
            End Set
        End Property
        Public Property Height() As Integer
            Get
                Return m_scdArea.Height
            End Get
            Set(ByVal Value As Integer)
                m_scdArea.Height = Value
            End Set
        End Property
        ''' <summary>
        ''' Both setting and clearing go through the owning tree, which is given this window in
        ''' either case.
        ''' </summary>
        Public Sub SetCapture(ByVal bCapture As Boolean)
            If bCapture Then
                m_tree.SetCaptureWindow(Me)
            Else
                m_tree.ClearCaptureWindow(Me)
            End If
        End Sub
        Public Overridable Sub OnMouseDown(ByVal e As MouseEventArgs)
            If e.Button = MouseButtons.Left And Not m_urlLink = "" Then
                ' Any exception from launching the link is swallowed, so a link that cannot be
                ' opened makes the click do nothing.
                Try
                    Diagnostics.Process.Start(m_urlLink)
                Catch ex As Exception

                End Try
            End If
        End Sub
        Public Overridable Sub OnMouseMove(ByVal e As MouseEventArgs)
            If m_urlLink <> "" Then
                ' Only ever sets the hand cursor on the tree control; nothing in this class sets
                ' it back.
                m_tree.Cursor = Cursors.Hand
            End If
        End Sub
        Public Overridable Sub OnMouseUp(ByVal e As MouseEventArgs)

        End Sub
        Public Sub Invalidate()
            ' Repaints only this window's screen area, as of the last Reformat.
            m_tree.Invalidate(m_scsArea)
        End Sub
    End Class
End Namespace
