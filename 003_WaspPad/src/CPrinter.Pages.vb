Partial Friend Class CPrinter

#Region " Pages "
    ''' <summary>
    ''' Draws the lines that fit whole on the page from line m_iLineAt of m_ndAt down (at least
    ''' one), then moves m_ndAt and m_iLineAt past them, so a note taller than the page goes on
    ''' on the next. Uncollated copies repeat each page; collated ones the whole run.
    ''' </summary>
    Private Sub m_PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles m_PrintDocument.PrintPage
        ' The tree is laid out once, for the page inside the margins, measured for the printer.
        If m_tree.m_graphicsPrint Is Nothing Then
            m_tree.m_rectPrint = e.MarginBounds
            m_tree.m_scPageWidth = e.MarginBounds.Width
            m_tree.m_scTotalPageWidth = e.MarginBounds.Width
            m_tree.m_graphicsPrint = m_graphicsPrintMeasurement
            m_tree.LoadAdHocGraphics()
            m_tree.Reformat(m_graphicsPrintMeasurement)
        End If
        Dim scdTop As Integer = m_ndAt.GetScdLineTop(m_iLineAt)
        Dim ndNext As NodeView.CNode = m_ndAt
        Dim iLineNext As Integer = m_iLineAt
        Do
            ndNext.GetNextNodeLine(iLineNext, ndNext, iLineNext)
        Loop While ndNext IsNot Nothing AndAlso ndNext.GetScdLineBot(iLineNext) - scdTop <= e.MarginBounds.Height
        Dim scdBottom As Integer = m_tree.Nodes.p_dBottom
        If ndNext IsNot Nothing Then scdBottom = ndNext.GetScdLineTop(iLineNext)

        ' On a printer's page Mono draws text in points but lines in hundredths of an inch; in
        ' points scaled to hundredths (as Display is on a printer) both come out right.
        If Not m_PrintDocument.PrintController.IsPreview Then
            e.Graphics.PageUnit = GraphicsUnit.Point
            e.Graphics.Transform = New Drawing2D.Matrix(0.72F, 0, 0, 0.72F, 0, 0)
        End If
        m_tree.m_ptDataOffset = New Point(e.MarginBounds.Left, e.MarginBounds.Top - scdTop)
        ' The clip ends one short of the next page's first line: the printer keeps text whose top
        ' touches the clip's bottom (invisible, but in the page's text).
        e.Graphics.SetClip(New Rectangle(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, scdBottom - scdTop - 1))
        m_tree.Draw(e.Graphics)

        If Not p_bCollate AndAlso m_iCopiesToGo > 1 Then
            m_iCopiesToGo -= 1
            e.HasMorePages = True
        ElseIf ndNext IsNot Nothing Then
            If Not p_bCollate Then m_iCopiesToGo = p_iCopies
            m_ndAt = ndNext
            m_iLineAt = iLineNext
            m_iPageAt += 1
            e.HasMorePages = True
        ElseIf m_iCopiesToGo > 1 Then
            m_iCopiesToGo -= 1
            SetTo1stPage()
            e.HasMorePages = True
        End If
    End Sub

#End Region

End Class
