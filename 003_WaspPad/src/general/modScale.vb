' Converts between logical coordinates and scaled screen coordinates, where each scale step
' compounds a factor of 1.1 when positive or 0.9 when negative. It also caches per-scale fonts and
' expander box geometry, building each on first request for a scale and reusing it afterwards. The
' module constructor builds an unscaled font whose height becomes the logical row unit that row
' and indent sizes scale from.
Option Strict On
Option Explicit On

Imports System.Drawing
Namespace general
Friend Module modScale

    ''' <summary>
    ''' Both caches use the key "F" plus the scale, but they are separate collections, so font and
    ''' box entries never collide.
    ''' </summary>
    Private m_zFonts As New CFonts, m_zFontRects As New Collection
    ''' <summary>
    ''' Base logical font size in pixels. At scale 0 the font is 15 px, and CInt(15 * 1.18) = 18 is
    ''' passed as CFont's last argument.
    ''' </summary>
    Friend k_iFontHeight As Integer = 15
    Friend k_lcNonScaledFontLineHeight As Integer

    ''' <summary>
    ''' MakeFont is called directly rather than through GetFont, so this scale-0 font is not added
    ''' to the cache.
    ''' </summary>
    Sub New()
        ' initialize k_lcNonScaledFontLineHeight
        Dim zFont As CFont = MakeFont(0, "")
        k_lcNonScaledFontLineHeight = CInt(zFont.m_scFontHeight)
    End Sub

    Public Function MakeExpKey(ByVal iNetScale As Integer) As String
        Return "F" & iNetScale.ToString
    End Function


    Public Function GetExp(ByVal iNetScale As Integer) As CFontRect
        Dim k As String = MakeExpKey(iNetScale)
        If m_zFontRects.Contains(k) Then
            Return DirectCast(m_zFontRects(k), CFontRect)
        End If
        Dim zFR As CFontRect = MakeExp(iNetScale, k)
        m_zFontRects.Add(zFR, k)
        Return zFR
    End Function

    ''' <summary>
    ''' The square box of an expander or check box, centred in the first font-height column; m_scM is
    ''' half its side.
    ''' </summary>
    Public Function MakeExp(ByVal iNetScale As Integer, ByVal sKey As String) As CFontRect
        Dim scFontHeight As Integer = GetFont(iNetScale).m_iscFontHeight
        Dim zFR As New CFontRect
        ' Integer division keeps the box an even, whole number of pixels. For example, a font
        ' height of 18 gives m_scM = 6, a side of 12 and an inset of (18 - 12) \ 2 = 3, so the box
        ' spans 3 to 15.
        zFR.m_scM = scFontHeight \ 3
        Dim scInset As Integer = (scFontHeight - 2 * zFR.m_scM) \ 2
        zFR.m_rectangle = New Rectangle(scInset, scInset, 2 * zFR.m_scM, 2 * zFR.m_scM)
        Return zFR
    End Function

    ''' <summary>
    ''' Factors compound and are not inverses of each other. Scale 2 gives 1.21 and scale -2 gives
    ''' 0.81, while one step up and one step down gives 1.1 * 0.9 = 0.99 rather than 1.
    ''' </summary>
    Public Function ScaleToMultiplier(ByVal iScale As Integer) As Double
        If iScale > 0 Then
            Return 1.0 * (1.1 ^ iScale)
        ElseIf iScale < 0 Then
            Return 1.0 * (0.9 ^ -iScale)
        Else
            Return 1
        End If
    End Function

    Public Function DtoR(ByVal d As Integer, ByVal iScale As Integer) As Double
        Return d * ScaleToMultiplier(iScale)
    End Function

    Public Function RtoD(ByVal r As Double, ByVal iScale As Integer) As Integer
        ' CInt rounds to the nearest integer, with halves going to the even neighbour, so
        ' converting to screen and back may not return the original value.
        Return CInt(r / ScaleToMultiplier(iScale))
    End Function
    Public Function RptToDpt(ByVal rPt As PointF, ByVal iScale As Integer) As Point
        Dim pt As Point
        pt.X = RtoD(rPt.X, iScale)
        pt.Y = RtoD(rPt.Y, iScale)
        Return pt
    End Function
    Public Function LCrectToSC(ByVal lcRect As Rectangle, ByVal iNetScale As Integer) As Rectangle
        Return New Rectangle( _
                             LCptToSCpt(lcRect.Location, iNetScale), LCszToSCsz(lcRect.Size, iNetScale))
    End Function

    Public Function MakeFontKey(ByVal iNetScale As Integer) As String
        Return "F" & iNetScale.ToString
    End Function
    Public Function MakeFont(ByVal iNetScale As Integer, ByVal sKey As String) As CFont
        Dim lSCfontheight As Double = LCtoSCdbl(k_iFontHeight, iNetScale)

        ' The pixel size is rounded before the font is built. At scale 3, 15 * 1.331 = 19.965
        ' gives a 20 px font, and CInt(23.5587) = 24 is passed as the last argument.
        Return New CFont(iNetScale, New Font(New FontFamily("Arial"), CInt(lSCfontheight), FontStyle.Regular, GraphicsUnit.Pixel), sKey, CInt(lSCfontheight * 1.18))
    End Function
    Public Function GetFont(ByVal iNetScale As Integer) As CFont
        Dim sKey As String = MakeFontKey(iNetScale)
        If m_zFonts.Contains(sKey) Then Return m_zFonts(sKey)
        Dim zFont As CFont = MakeFont(iNetScale, sKey)
        m_zFonts.Add(zFont)
        Return zFont
    End Function

    ' GetScRowUnit
    ' The vertical size of a traditional text row for the given scale.
    Public Function GetScRowUnit(ByVal iNetScale As Integer) As Integer
        ' The unscaled line height is scaled here instead of reading the scaled font's own height,
        ' so the two can differ by rounding.
        Return LCtoSC(GetLCRowUnit, iNetScale)
    End Function

    Public Function GetLCRowUnit() As Integer
        Return k_lcNonScaledFontLineHeight
    End Function
    Friend Function GetSingleScIndent(ByVal iNetScale As Integer) As Integer
        Return GetScRowUnit(iNetScale)
    End Function
    Friend Function LCtoSCdbl(ByVal lc As Integer, ByVal iScale As Integer) As Double
        Return lc * ScaleToMultiplier(iScale)
    End Function
    Friend Function LCtoSC(ByVal lc As Integer, ByVal iScale As Integer) As Integer
        Return CInt(lc * ScaleToMultiplier(iScale))
    End Function
    Friend Function SCToLC(ByVal sc As Double, ByVal iScale As Integer) As Integer
        Return CInt(sc / ScaleToMultiplier(iScale))
    End Function
    Friend Function SCToLC(ByVal sc As Integer, ByVal iScale As Integer) As Integer
        Return CInt(sc / ScaleToMultiplier(iScale))
    End Function
    Friend Function LCptToSCpt(ByVal lcPt As Point, ByVal iScale As Integer) As Point
        Dim pt As New Point
        pt.X = LCtoSC(lcPt.X, iScale)
        pt.Y = LCtoSC(lcPt.Y, iScale)
        Return pt
    End Function
    Friend Function LCszToSCsz(ByVal lcSz As Size, ByVal iScale As Integer) As Size
        Return New Size(LCtoSC(lcSz.Width, iScale), LCtoSC(lcSz.Height, iScale))
    End Function
    Friend Function SCptToLCpt(ByVal scPt As Point, ByVal iScale As Integer) As Point
        Dim pt As New Point
        pt.X = SCToLC(scPt.X, iScale)
        pt.Y = SCToLC(scPt.Y, iScale)
        Return pt
    End Function
    Public Function IsSizeAreaZero(ByVal sz As Size) As Boolean
        ' A width or height of 1 or less counts as empty, not only 0. The Or operator evaluates
        ' both sides.
        Return sz.Width <= 1 Or sz.Height <= 1
    End Function
    Public Function IsPointIn(ByVal pt As Point, ByVal ptAreaTL As Point, ByVal szArea As Size) As Boolean
        ' The test is half-open: the left and top edges are inside, while the right and bottom
        ' edges are outside. An area at (0,0) of width 10 contains x values 0 to 9.
        Return (pt.X >= ptAreaTL.X _
                And pt.X < ptAreaTL.X + szArea.Width _
            And pt.Y >= ptAreaTL.Y _
                And pt.Y < ptAreaTL.Y + szArea.Height)
    End Function
    Public Function IsPointIn(ByVal x As Integer, ByVal y As Integer, ByVal ptAreaTL As Point, ByVal szArea As Size) As Boolean
        Return (x >= ptAreaTL.X _
                And x < ptAreaTL.X + szArea.Width _
            And y >= ptAreaTL.Y _
                And y < ptAreaTL.Y + szArea.Height)
    End Function

    ''' <summary>
    ''' Only the logical offset is scaled; the screen origin scTL is added unchanged.
    ''' </summary>
    Public Function ScTlPlusRcTL(ByVal scTL As Point, ByVal lcTL As Point, ByVal iNetScale As Integer) As Point
        Return New Point(scTL.X + LCtoSC(lcTL.X, iNetScale), scTL.Y + LCtoSC(lcTL.Y, iNetScale))
    End Function

End Module
End Namespace
