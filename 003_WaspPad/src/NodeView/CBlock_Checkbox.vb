' Lays out and draws one checkbox content as a square block inside a line of node text, through
' the IBlock contract used for sizing, caret mapping and rendering. The square's side is the font
' height, and the block spans two caret positions: 0 before the box and 1 after it. Render draws
' white on a highlighted face, white on blue when the selection covers the block, and black
' otherwise. It then draws an empty box or a box with a doubled cross, depending on the checkbox
' state.
Imports WaspPad.general

Namespace NodeView

    ''' <summary>
    ''' CBlock_Checkbox  20041101
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Friend Class CBlock_Checkbox
        Implements IBlock

        ''' <summary>
        ''' CContent_CheckBox  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private m_CheckBox As NoteTree.CContent_CheckBox

        ''' <summary>
        ''' CFont  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Private m_font As general.CFont
        ''' <summary>
        ''' Fixed at construction, whereas the last-on-line flag below is assigned later through
        ''' p_bIsLastOnLine.
        ''' </summary>
        Private m_bFirstOnLine As Boolean = False

        Private m_bLastOnLine As Boolean = False
        ''' <summary>
        ''' Stored only for whoever reads p_scLineHeight; this block's own measuring and drawing
        ''' never use it.
        ''' </summary>
        Private m_scLineHeight As Integer = 0

        ''' <summary>
        ''' Boolean  20041101
        ''' </summary>
        ''' <param name="MouseArgs">
        ''' CMouseArgs  20041101
        ''' </param>
        ''' <returns></returns>
        ''' <remarks>
        ''' </remarks>
        Public Function OnDblClick(ByVal MouseArgs As NoteTree.CMouseArgs) As Boolean Implements IBlock.OnDblClick
            Return False
        End Function

        ''' <summary>
        ''' Height and width both return the font height, which makes the block square.
        ''' </summary>
        Public ReadOnly Property p_scHeight() As Integer Implements IBlock.p_scHeight
            Get
                Return m_font.m_scFontHeight
            End Get
        End Property

        Public Property p_scLineHeight() As Integer Implements IBlock.p_scLineHeight
            Get
                Return m_scLineHeight
            End Get
            Set(ByVal value As Integer)
                m_scLineHeight = value
            End Set
        End Property

        Public Sub New(ByVal cb As NoteTree.CContent_CheckBox, ByVal font As CFont, ByVal bFirstOnLine As Boolean)
            m_CheckBox = cb
            m_font = font
            m_bFirstOnLine = bFirstOnLine
        End Sub

        ''' <summary>
        ''' Splits the block at its horizontal midpoint. With a font height of 16, offsets 0 to 7
        ''' give position 0 and offsets of 8 or more give position 1.
        ''' </summary>
        Public Function GetBeFromScOffset(ByVal g As System.Drawing.Graphics, ByVal scAt As Integer, ByVal RenderDest As general.ERenderDest) As Integer Implements IBlock.GetBeFromScOffset
            If scAt < CInt(m_font.m_scFontHeight / 2) Then
                Return 0
            Else
                Return 1
            End If
        End Function

        ''' <summary>
        ''' The inverse mapping: any position after the start maps to the full width, and position 0
        ''' or below maps to offset 0.
        ''' </summary>
        Public Function GetScOffsetFromBe(ByVal g As System.Drawing.Graphics, ByVal beAt As Integer, ByVal RenderDest As general.ERenderDest) As Integer Implements IBlock.GetScOffsetFromBe
            If beAt > 0 Then
                Return m_font.m_scFontHeight
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' A checkbox is never split across lines.
        ''' </summary>
        Public ReadOnly Property p_bChopped() As Boolean Implements IBlock.p_bChopped
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property p_bIsFirstOnLine() As Boolean Implements IBlock.p_bIsFirstOnLine
            Get
                Return m_bFirstOnLine
            End Get
        End Property

        Public Property p_bIsLastOnLine() As Boolean Implements IBlock.p_bIsLastOnLine
            Get
                Return m_bLastOnLine
            End Get
            Set(ByVal value As Boolean)
                m_bLastOnLine = value
            End Set
        End Property

        ''' <summary>
        ''' Two caret positions, 0 and 1, bracket the single checkbox.
        ''' </summary>
        Public ReadOnly Property p_exactLen() As Integer Implements IBlock.p_exactLen
            Get
                Return 2
            End Get
        End Property

        Public ReadOnly Property p_scWidth() As Integer Implements IBlock.p_scWidth
            Get
                Return m_font.m_scFontHeight
            End Get
        End Property

        ''' <summary>
        ''' Draws at scsPtAt and then advances it by the box width, so the next block on the line
        ''' starts after the box.
        ''' </summary>
        Public Sub Render(ByVal friFace As CFaceRenderInfo, ByVal scsRectFace As System.Drawing.Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements IBlock.Render
            Dim rectCheck As New Rectangle(scsPtAt.X, scsPtAt.Y, m_font.m_iscFontHeight, m_font.m_iscFontHeight)
            Dim brushForeground As Brush = Brushes.Black
            Dim penForeground As Pen = Pens.Black
            Dim brushBg As Brush = Nothing

            ' On a highlighted face only the pen and brush turn white; no fill is drawn here.
            If friFace.m_BackgroundStatus = EBackgroundStatus.Highlighted Then
                penForeground = Pens.White
                brushForeground = Brushes.White
            Else
                ' Selection offsets are relative to this block, so a range that starts at or
                ' before 0 and ends at or after 1 covers the whole checkbox. Any narrower overlap
                ' leaves the box drawn unselected.
                If friFace.beSelectRelStart <= 0 And friFace.beSelectRelEnd >= 1 Then
                    penForeground = Pens.White
                    brushForeground = Brushes.White
                    brushBg = Brushes.Blue
                End If
            End If

            If brushBg IsNot Nothing Then
                friFace.m_graphics.FillRectangle(brushBg, rectCheck)
            End If

            ' The box geometry comes from a scale-dependent template rectangle shifted to the
            ' current draw point. fcr.m_scM is later added to the box corner to find the centre of
            ' the cross.
            Dim fcr As CFontRect = modScale.GetExp(m_font.m_iScale)
            Dim rectBox As Rectangle = fcr.m_rectangle
            rectBox.Offset(scsPtAt.X, scsPtAt.Y)
            ' Takes one pixel off the height only when at least 3 pixels are there, so very small
            ' boxes keep their size.
            If rectBox.Height >= 3 Then
                rectBox.Height -= 1
            End If

            If m_CheckBox.m_bState Then
                friFace.m_graphics.DrawRectangle(penForeground, rectBox)
                ' Half-length of each cross arm: the font height divided by 9 and rounded to an
                ' Integer. A font height of 18 gives arms running from 2 pixels up-left of the
                ' centre to 2 pixels down-right.
                Dim iThirds As Integer = m_font.m_iscFontHeight / 9
                Dim iMidX As Integer = rectBox.X + fcr.m_scM
                Dim iMidY As Integer = rectBox.Y + fcr.m_scM
                Dim iLeft As Integer = iMidX - iThirds
                Dim iRight As Integer = iMidX + iThirds
                Dim iTop As Integer = iMidY - iThirds
                Dim iBottom As Integer = iMidY + iThirds
                friFace.m_graphics.DrawLine(penForeground, iLeft, iTop, iRight, iBottom)
                friFace.m_graphics.DrawLine(penForeground, iLeft, iBottom, iRight, iTop)
                ' Drawing both diagonals again one pixel to the right makes the cross two pixels
                ' thick.
                iLeft += 1
                iRight += 1
                friFace.m_graphics.DrawLine(penForeground, iLeft, iTop, iRight, iBottom)
                friFace.m_graphics.DrawLine(penForeground, iLeft, iBottom, iRight, iTop)
            Else
                friFace.m_graphics.DrawRectangle(penForeground, rectBox)
            End If
            ' Advances by m_iscFontHeight, the same width as the selection fill rectangle drawn
            ' above.
            scsPtAt.X += m_font.m_iscFontHeight
        End Sub

        Public ReadOnly Property p_contentBound() As NoteTree.IContent Implements IBlock.p_contentBound
            Get
                Return m_CheckBox
            End Get
        End Property

        Public ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As System.Drawing.Rectangle, ByVal scAt As System.Drawing.Point) As System.Windows.Forms.Cursor Implements IBlock.p_MouseOverCursor
            Get
                ' Shows the hand cursor over the whole checkbox, whatever the mouse position.
                Return Cursors.Hand
            End Get
        End Property

        Public Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As WaspPad.NoteTree.CMouseArgs) As IMouseCaptor Implements IBlock.OnMouseDown
            Return Nothing
        End Function

        Public Sub CheckIntegrity() Implements IBlock.CheckIntegrity

        End Sub
    End Class

End Namespace
