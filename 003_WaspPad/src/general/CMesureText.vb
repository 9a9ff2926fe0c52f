' Measures where a span of characters ends when drawn with a given font, using GDI+ character
' ranges.
Namespace general
Module modMeasureText
    Friend m_sfMeasure As New System.Drawing.StringFormat
    Public Function SubtractPt(ByVal pt As Drawing.Point, ByVal ptSub As Drawing.Point) As Drawing.Point
        SubtractPt = New Drawing.Point(pt.X - ptSub.X, pt.Y - ptSub.Y)
    End Function

    Public Function MeasureString(ByVal g As System.Drawing.Graphics, ByVal sText As String, ByVal scAt As System.Drawing.Point, ByVal f As System.Drawing.Font, ByVal iStart As Integer, ByVal iLen As Integer, ByRef scRect As System.Drawing.RectangleF) As Integer
        ' The appended character comes after the measured range, so spaces at the end of the given
        ' text are no longer trailing spaces of the whole string.
        sText += "x"
        Dim cr(0) As CharacterRange
        cr(0).First = iStart
        cr(0).Length = iLen
        m_sfMeasure.SetMeasurableCharacterRanges(cr)
        ' The very large layout box keeps the text on one line.
        Using rg As Region = g.MeasureCharacterRanges(sText, f, New Rectangle(scAt, New Size(10000000, 10000000)), m_sfMeasure)(0)
            scRect = rg.GetBounds(g)
        End Using
        ' The result is measured from the layout origin, not from the range start. For example,
        ' with iStart 2 and iLen 1, it covers the first three characters. The Single result is
        ' rounded to an Integer.
        Return scRect.Right - scAt.X
    End Function

    Public Function MeasureString(ByVal g As System.Drawing.Graphics, ByVal sText As String, ByVal f As System.Drawing.Font) As Integer
        Return MeasureString(g, sText, New Point(0, 0), f, 0, sText.Length, Nothing)
    End Function


End Module

Friend Class CFontRect
    Friend m_rectangle As Rectangle
    Friend m_scM As Integer
End Class

End Namespace
