' Represents one run of characters from a text content as a block on a rendered line: the slice of
' m_iLen characters starting at m_i1stChar. Its pixel width is handed in by the creator rather
' than measured here. Render splits the slice into unselected-before, selected and
' unselected-after parts, using the selection range relative to the block. GetBeFromScOffset and
' GetScOffsetFromBe convert between pixel offsets and caret positions by measuring prefixes of the
' slice with CContent_Text.MyMeasureText. Several blocks can cover one text content, and
' p_bChopped reports whether characters follow this slice.
Imports WaspPad.general

Namespace NodeView

    ''' <summary>
    ''' CBlock_Text  20041101
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Friend Class CBlock_Text
        Implements IBlock

        ''' <summary>
        ''' CContent_Text  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_Text As WaspPad.NoteTree.CContent_Text

        ''' <summary>
        ''' Integer  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_i1stChar As Integer

        ''' <summary>
        ''' Integer  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_iLen As Integer

        ''' <summary>
        ''' Double  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_scWidth As Double

        ''' <summary>
        ''' EFirstOnLine  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_FirstOnLine As EFirstOnLine

        ''' <summary>
        ''' Assigned after construction through p_bIsLastOnLine.
        ''' </summary>
        Friend m_bLastOnLine As Boolean = False

        ''' <summary>
        ''' CFont  20041101
        ''' </summary>
        ''' <remarks>
        ''' </remarks>
        Friend m_font As CFont

        Private m_scLineHeight As Integer = 0

        ''' <summary>
        ''' Breaks into the debugger with Stop when m_i1stChar + m_iLen exceeds the text length. For
        ''' a 5-character text, a block starting at 3 with length 3 trips it.
        ''' </summary>
        Public Sub CheckIntegrity() Implements IBlock.CheckIntegrity
            If m_Text.p_sText.Length < m_i1stChar + m_iLen Then
                Stop
            End If
        End Sub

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

        Public Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As NoteTree.CMouseArgs) As IMouseCaptor Implements IBlock.OnMouseDown
            Return Nothing
        End Function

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

        Public Overridable ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As Point) As System.Windows.Forms.Cursor Implements IBlock.p_MouseOverCursor
            Get
                ' The cursor comes from the text content, so every block of the same text shows
                ' the same cursor wherever the mouse is.
                Return m_Text.p_MouseOverCursor
            End Get
        End Property

        Public ReadOnly Property p_contentBound() As NoteTree.IContent Implements IBlock.p_contentBound
            Get
                Return m_Text
            End Get
        End Property

        ''' <summary>
        ''' scWidth is taken as given, not measured. Render derives the after-part width from it,
        ''' and hit testing uses it as the right edge of the slice.
        ''' </summary>
        Public Sub New(ByVal contentBoundTo As NoteTree.CContent_Text, ByVal i1stChar As Integer, ByVal iLen As Integer, ByVal scWidth As Double, ByVal FirstOnLine As EFirstOnLine, ByVal f As CFont)
            m_Text = contentBoundTo
            m_i1stChar = i1stChar
            m_iLen = iLen
            m_scWidth = scWidth
            m_FirstOnLine = FirstOnLine
            m_font = f
        End Sub

        ''' <summary>
        ''' Describes how the current selection overlaps this block: not at all, over the whole
        ''' slice, or over only part of it.
        ''' </summary>
        Public Enum ESelectionOverlap
            None
            All
            [Partial]
        End Enum

        Public Sub Render(ByVal fri As CFaceRenderInfo, ByVal scsRectFace As System.Drawing.Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements IBlock.Render
            Dim g As Graphics = fri.m_graphics
            ' Dims
            Dim iSelectLen As Integer = 0
            Dim iBefLen As Integer = 0
            Dim iBefScLen As Integer = 0
            Dim iSelectStart As Integer = 0
            Dim iSelectEnd As Integer = 0
            Dim iSelectScLen As Integer = 0
            Dim iAftStart As Integer = 0
            Dim iAftLen As Integer = 0
            Dim iAftScLen As Integer = 0
            Dim rd As ERenderDest = fri.m_RenderDest
            ' Colors
            Dim clrFore As Color
            Dim sle As ESelectionOverlap = ESelectionOverlap.None ' Default value used in ifs below
            ' A highlighted face draws every block as fully selected and ignores the selection
            ' range.
            If fri.m_BackgroundStatus = EBackgroundStatus.Highlighted Then
                sle = ESelectionOverlap.All
            ElseIf fri.beSelectRelStart < m_iLen AndAlso fri.beSelectRelEnd > 0 Then
                ' beSelectRelStart and beSelectRelEnd are caret positions relative to the block's
                ' first character. The outer test keeps only ranges that start before the slice
                ' end and end after its start. In this branch the selection starts inside the
                ' slice, so unselected text may come before it.
                If fri.beSelectRelStart >= 0 Then
                    sle = ESelectionOverlap.Partial
                    iSelectLen = m_i1stChar
                    iBefLen = fri.beSelectRelStart
                    ' The before part is as wide as the first beSelectRelStart characters of the
                    ' slice.
                    iBefScLen = NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, Me.m_Text.p_sText, m_i1stChar, fri.beSelectRelStart, rd).Width
                    ' Example with m_iLen 10, relStart 3, relEnd 7, prefix widths 21 and 49, and
                    ' m_scWidth 70. Before is 3 characters and 21 pixels. Selected is characters 3
                    ' to 6 and 28 pixels. After starts at m_i1stChar + 7 with 3 characters and 21
                    ' pixels.
                    If fri.beSelectRelEnd < m_iLen Then
                        iSelectStart = m_i1stChar + fri.beSelectRelStart
                        iSelectLen = fri.beSelectRelEnd - fri.beSelectRelStart
                        iSelectScLen = CInt(NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, Me.m_Text.p_sText, m_i1stChar, fri.beSelectRelEnd, rd).Width) - iBefScLen
                        iAftStart = iSelectStart + iSelectLen
                        iAftLen = m_i1stChar + m_iLen - iAftStart
                        iAftScLen = CInt(m_scWidth) - (iBefScLen + iSelectScLen)
                    Else
                        ' The selection runs past the slice end, so no after part is set, and the
                        ' selected width is whatever remains of the block width.
                        iSelectStart = m_i1stChar + fri.beSelectRelStart
                        iSelectLen = m_iLen - fri.beSelectRelStart
                        iSelectScLen = CInt(m_scWidth) - iBefScLen
                    End If
                Else
                    ' The selection began before this slice. If it ends inside the slice, the
                    ' selected part is a prefix and the rest is unselected; otherwise the whole
                    ' slice is selected.
                    If fri.beSelectRelEnd < m_iLen Then
                        sle = ESelectionOverlap.Partial
                        iSelectStart = m_i1stChar
                        iSelectLen = fri.beSelectRelEnd
                        iSelectScLen = NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, Me.m_Text.p_sText, m_i1stChar, fri.beSelectRelEnd, rd).Width
                        iAftStart = iSelectStart + iSelectLen
                        iAftLen = m_i1stChar + m_iLen - iAftStart
                        iAftScLen = CInt(m_scWidth) - iSelectScLen
                    Else
                        sle = ESelectionOverlap.All
                    End If
                End If
            End If
            ' The unselected colour comes from the text content; selected text is drawn in white.
            clrFore = m_Text.p_colorUnselectedForeground
            ' Where are we selected @this level?
            Select Case sle
                Case ESelectionOverlap.All
                    ' Highlite
                    If fri.m_BackgroundStatus <> EBackgroundStatus.Highlighted Then
                        ' When the face is highlighted no fill is drawn here; otherwise the
                        ' block's full width and font height are filled blue.
                        Dim rectBak As New Rectangle(scsPtAt.X, scsPtAt.Y, m_scWidth, m_font.m_iscFontHeight)
                        g.FillRectangle(Brushes.Blue, rectBak)
                    End If
                    NoteTree.CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), Color.White, m_font.m_font, rd)
                Case ESelectionOverlap.None
                    ' Skips drawing when the slice no longer fits in the text, where Substring
                    ' would throw.
                    If m_i1stChar + m_iLen <= m_Text.p_sText.Length Then
                        NoteTree.CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), clrFore, m_font.m_font, rd)
                    End If
                Case ESelectionOverlap.Partial
                    ' Each part draws the whole slice at the same origin, clipped to its own
                    ' horizontal band. Characters therefore keep the positions they have in the
                    ' unsplit slice, and the three parts line up exactly.
                    Dim clipOld As Region = fri.m_graphics.Clip
                    ' Only X and Width change for each part; the band always spans the font height
                    ' at the current row.
                    Dim rectClip As New Rectangle(0, scsPtAt.Y, 0, m_font.m_iscFontHeight)
                    If iBefLen > 0 Then
                        rectClip.X = scsPtAt.X
                        rectClip.Width = iBefScLen
                        g.SetClip(rectClip)
                        NoteTree.CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), clrFore, m_font.m_font, rd)
                    End If
                    ' The band is filled blue first, then the white text is drawn over it within
                    ' the same clip.
                    If iSelectLen > 0 Then
                        rectClip.X = scsPtAt.X + iBefScLen
                        rectClip.Width = iSelectScLen
                        g.SetClip(rectClip)
                        Dim rectHighlighted As New Rectangle(scsPtAt.X + iBefScLen, _
                        scsPtAt.Y, _
                        iSelectScLen, _
                        m_font.m_iscFontHeight)
                        g.FillRectangle(Brushes.Blue, rectHighlighted)
                        NoteTree.CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), Color.White, m_font.m_font, rd)
                    End If
                    If iAftLen > 0 Then
                        rectClip.X = scsPtAt.X + iBefScLen + iSelectScLen
                        rectClip.Width = iAftScLen
                        g.SetClip(rectClip)
                        NoteTree.CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), clrFore, m_font.m_font, rd)
                    End If
                    ' Restores the clip saved before the parts were drawn, then disposes the saved
                    ' region.
                    If clipOld IsNot Nothing Then
                        fri.m_graphics.Clip = clipOld
                        clipOld.Dispose()
                    End If
            End Select
            ' Advance screen position
            scsPtAt.X += CInt(m_scWidth)
        End Sub

        Public ReadOnly Property p_bIsFirstOnLine() As Boolean Implements IBlock.p_bIsFirstOnLine
            Get
                ' Only EFirstOnLine.Yes counts as first on line; any other value reports False.
                Return m_FirstOnLine = EFirstOnLine.Yes
            End Get
        End Property

        Public ReadOnly Property p_scWidth() As Integer Implements IBlock.p_scWidth
            Get
                ' The Double width is converted to Integer on return, rounded to the nearest whole
                ' pixel.
                Return m_scWidth
            End Get
        End Property

        ''' <summary>
        ''' Finds the exact character position nearest to the given screen offset.
        ''' </summary>
        ''' <param name="g">
        ''' </param>
        ''' <param name="sclAt">
        ''' </param>
        ''' <param name="RenderDest">
        ''' </param>
        ''' <returns>
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function GetBeFromScOffset(ByVal g As System.Drawing.Graphics, ByVal sclAt As Integer, ByVal RenderDest As WaspPad.general.ERenderDest) As Integer Implements IBlock.GetBeFromScOffset
            ' Returns a caret position from 0 to m_iLen. Empty slices and offsets at or left of
            ' the start give 0; offsets beyond the width give m_iLen.
            If m_iLen = 0 Then Return 0
            If sclAt <= 0 Then Return 0
            If sclAt > m_scWidth Then Return m_iLen
            Dim scPosNext As Integer = 0
            Dim scPosPrev As Integer = 0
            Dim scPosThis As Integer = 0
            Dim i As Integer
            ' The boundary between character i-1 and character i lies halfway between the prefix
            ' widths for i-1 and i characters, and the first midpoint to the right of the offset
            ' decides the result. With prefix widths 0, 8 and 15 and an offset of 10, the
            ' midpoints are 4 and then 12 (11.5 rounded), so the result is 1.
            For i = 1 To m_iLen
                scPosThis = NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, i, RenderDest).Width
                scPosNext = (scPosThis + scPosPrev) / 2
                If sclAt < scPosNext Then
                    Return i - 1
                End If
                scPosPrev = scPosThis
            Next 'next 
            ' Reached when the offset lies right of the last midpoint, nearer the end of the slice
            ' than its last character's start.
            Return m_iLen
        End Function

        Public ReadOnly Property p_exactLen() As Integer Implements IBlock.p_exactLen
            Get
                ' A slice of n characters has n + 1 caret positions, 0 through n.
                Return m_iLen + 1
            End Get
        End Property

        ''' <summary>
        ''' Finds the screen offset of the given exact character position.
        ''' </summary>
        ''' <param name="g">
        ''' Graphics  20041101
        ''' </param>
        ''' <param name="exactAt">
        ''' Integer  20041101
        ''' </param>
        ''' <param name="RenderDest">
        ''' ERenderDest  20041101
        ''' </param>
        ''' <returns>
        ''' Integer  20041101
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Function GetScOffsetFromBe(ByVal g As System.Drawing.Graphics, ByVal exactAt As Integer, ByVal RenderDest As WaspPad.general.ERenderDest) As Integer Implements IBlock.GetScOffsetFromBe
            ' The offset of caret position exactAt is the measured width of the first exactAt
            ' characters of the slice.
            Return NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, Me.m_Text.p_sText, m_i1stChar, exactAt, RenderDest).Width
        End Function

        Public ReadOnly Property p_bChopped() As Boolean Implements IBlock.p_bChopped
            Get
                ' True when the text has characters beyond the end of this slice.
                Return m_i1stChar + m_iLen < m_Text.p_sText.Length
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

    End Class

End Namespace
