Partial Friend Class CPrinter

#Region " Pages "
    ''' <summary>
    ''' Draws the header rows that fit whole on the page from m_ndAt down (at least one), then
    ''' moves m_ndAt past them. Uncollated copies repeat each page; collated ones the whole run.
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
        Dim ndNext As NodeView.CNode = m_ndAt.p_nodeBelow
        While ndNext IsNot Nothing AndAlso ndNext.p_scdTop + ndNext.p_scHeadeHeght - m_ndAt.p_scdTop <= e.MarginBounds.Height
            ndNext = ndNext.p_nodeBelow
        End While
        Dim scdBottom As Integer = m_tree.Nodes.p_dBottom
        If ndNext IsNot Nothing Then scdBottom = ndNext.p_scdTop

        ' On a printer's page Mono draws text in points but lines in hundredths of an inch; in
        ' points scaled to hundredths (as Display is on a printer) both come out right.
        If Not m_PrintDocument.PrintController.IsPreview Then
            e.Graphics.PageUnit = GraphicsUnit.Point
            e.Graphics.Transform = New Drawing2D.Matrix(0.72F, 0, 0, 0.72F, 0, 0)
        End If
        m_tree.m_ptDataOffset = New Point(e.MarginBounds.Left, e.MarginBounds.Top - m_ndAt.p_scdTop)
        e.Graphics.SetClip(New Rectangle(e.MarginBounds.Left, e.MarginBounds.Top, e.MarginBounds.Width, scdBottom - m_ndAt.p_scdTop))
        m_tree.Draw(e.Graphics)

        If Not p_bColate AndAlso m_iCopiesToGo > 1 Then
            m_iCopiesToGo -= 1
            e.HasMorePages = True
        ElseIf ndNext IsNot Nothing Then
            If Not p_bColate Then m_iCopiesToGo = p_iCopies
            m_ndAt = ndNext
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
