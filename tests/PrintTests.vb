Imports System.Drawing
Imports System.Drawing.Printing
Imports WaspPad

''' <summary>
''' Page setup, print preview and printing. The printer is CUPS' PDF printer (cups-pdf), which
''' writes each job as a PDF into ~/PDF of the job's user: its home in /etc/passwd, not $HOME.
''' </summary>
Public Class PrintTests
    ''' <summary>
    ''' 50 notes, every tenth with two sub notes (collapsed): 60 rows expanded, 50 as shown.
    ''' </summary>
    Private Shared ReadOnly s_zLines As String() = Enumerable.Range(1, 50).SelectMany(
        Function(i) If(i Mod 10 = 0, {"note " & i, "   sub " & i & ".1", "   sub " & i & ".2"}, {"note " & i.ToString("00")})).ToArray()

    ''' <summary>Starts Main on the long document, or on sText, with the default page settings.</summary>
    Private Function StartWithLongDocument(Optional ByVal sText As String = Nothing) As Main
        ' GetTempFileName creates an empty file. Adding .txt gives a new path, and that is the
        ' file written and opened as text.
        Dim sDoc As String = Path.GetTempFileName() & ".txt"
        ' The long-note test passes one line of words, which gives a single note. Without sText
        ' the 60 lines of s_zLines are written, ending in CRLF.
        File.WriteAllText(sDoc, If(sText, String.Join(vbCrLf, s_zLines) & vbCrLf))
        ' The stored top margin is blanked before each start. The page settings test shows a print
        ' writes this key, so blanking it keeps an earlier test's print from carrying over.
        SaveSetting("Promopad", "General", "Print_Margin_Top", "")
        Return Ui.StartMain(sDoc)
    End Function

    ''' <summary>
    ''' Answers the Print Options dialog with the two options, then the next dialog with answerNext.
    ''' </summary>
    Private Sub AnswerPrintOptions(ByVal bOnlyVisible As Boolean, ByVal bShowExpanders As Boolean, ByVal answerNext As Action(Of Form))
        Ui.Answer(Sub(f)
                      ' Single throws unless exactly one box has that text, so a missing or
                      ' doubled option fails the test.
                      Ui.FindControls(Of CheckBox)(f).Single(Function(c) c.Text = "Print Only the Visible Nodes").Checked = bOnlyVisible
                      Ui.FindControls(Of CheckBox)(f).Single(Function(c) c.Text = "Show Expanders").Checked = bShowExpanders
                      ' The next answer is queued before OK, since OK opens the next modal dialog
                      ' straight away.
                      Ui.Answer(answerNext)
                      Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
                  End Sub)
    End Sub

    ''' <summary>
    ''' Runs File > Print preview and gives the rows of ink on each page the preview renders.
    ''' </summary>
    Private Function Preview(ByVal main As Main, ByVal bOnlyVisible As Boolean, ByVal bShowExpanders As Boolean) As List(Of List(Of Rectangle))
        ' The preview answer fills this list while the File command runs, and it is returned once
        ' the command is done.
        Dim zPages As New List(Of List(Of Rectangle))
        AnswerPrintOptions(bOnlyVisible, bShowExpanders,
                           Sub(f)
                               ' The dialog's document is printed again through a
                               ' PreviewPrintController, which renders each page into an in-memory
                               ' image. Each image is then reduced to its ink rows.
                               Dim pc As New PreviewPrintController()
                               Dim doc As PrintDocument = CType(f, PrintPreviewDialog).Document
                               doc.PrintController = pc
                               doc.Print()
                               For Each pi As PreviewPageInfo In pc.GetPreviewPageInfo()
                                   zPages.Add(InkRows(pi.Image))
                               Next
                               ' Closing the dialog ends the modal wait so the command can return.
                               f.Close()
                           End Sub)
        main.DoCommand_Val("File", CInt(ECmdsFile.PrintPreview), Nothing)
        Return zPages
    End Function

    ''' <summary>
    ''' Runs File > Print with the print options kept and the copies given, and waits for the PDF
    ''' the PDF printer writes.
    ''' </summary>
    Private Function Print(ByVal main As Main, ByVal iCopies As Integer, ByVal bCollate As Boolean) As String
        ' The home folder is the sixth colon-separated field of the passwd line whose first field
        ' is the user name. The printer writes into the PDF folder inside it.
        Dim sDir As String = Path.Combine(File.ReadAllLines("/etc/passwd").Select(Function(l) l.Split(":"c)).First(Function(a) a(0) = Environment.UserName)(5), "PDF")
        ' Files already there are recorded, so the job's PDF is the first file not among them.
        Dim zBefore As String() = If(Directory.Exists(sDir), Directory.GetFiles(sDir), {})
        ' The options dialog gets the options Main already holds. Show Expanders is the inverse of
        ' m_bHideExpanders.
        AnswerPrintOptions(main.GetPrintOptions().m_bOnlyVisibleNodes, Not main.GetPrintOptions().m_bHideExpanders,
                           Sub(f)
                               Ui.FindControls(Of NumericUpDown)(f).Single().Value = iCopies
                               Ui.FindControls(Of CheckBox)(f).Single(Function(c) c.Text = "C&ollate").Checked = bCollate
                               Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
                           End Sub)
        main.DoCommand_Val("File", CInt(ECmdsFile.Print), Nothing)
        ' Polls every 300 ms for up to 60 seconds, then throws.
        Dim tEnd As Date = Now.AddSeconds(60)
        Do
            Threading.Thread.Sleep(300)
            Dim sPdf As String = If(Directory.Exists(sDir), Directory.GetFiles(sDir).Except(zBefore).FirstOrDefault(), Nothing)
            ' A new file counts only once pdfinfo reports a page count for it. A file the printer
            ' is still writing is passed over until then.
            If sPdf IsNot Nothing AndAlso RunTool("pdfinfo """ & sPdf & """").Contains("Pages:") Then Return sPdf
        Loop While Now < tEnd
        Throw New Exception("The PDF printer wrote nothing into " & sDir)
    End Function

    Private Function RunTool(ByVal sCommand As String) As String
        ' The command is wrapped in single quotes for sh -c, which is why callers put paths in
        ' double quotes.
        Dim p As Process = Process.Start(New ProcessStartInfo("sh", "-c '" & sCommand & "'") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' All output is read before waiting, so a full pipe cannot stall the tool.
        Dim sOut As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return sOut
    End Function

    ''' <summary>
    ''' The text of each page of the PDF.
    ''' </summary>
    Private Function PdfTexts(ByVal sPdf As String) As String()
        ' With "-" pdftotext writes to standard output and ends each page with a form feed (char
        ' 12). Splitting on it gives one string per page, and blank pieces, such as after the last
        ' feed, are dropped.
        Return RunTool("pdftotext """ & sPdf & """ -").Split(ChrW(12)).Where(Function(s) s.Trim() <> "").ToArray()
    End Function

    ''' <summary>
    ''' The rows of ink on each page of the PDF, drawn at 100 dpi as the preview draws its pages.
    ''' </summary>
    Private Function PdfRows(ByVal sPdf As String) As List(Of List(Of Rectangle))
        ' Each call uses a fresh folder, so only this PDF's page images are in it.
        Dim sDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        ' At 100 dpi one pixel is a hundredth of an inch, the unit of PageSettings margins and
        ' paper sizes. So rows compare directly with the preview and the margins.
        RunTool("pdftoppm -r 100 -png """ & sPdf & """ " & sDir & "/page")
        ' Files are ordered by name to put the pages in order.
        Return Directory.GetFiles(sDir).OrderBy(Function(s) s).Select(Function(s) InkRows(Image.FromFile(s))).ToList()
    End Function

    ''' <summary>
    ''' Each row of ink on a page (a note's header line): top and height of the row, left and
    ''' width of its first mark (the note's handle: a small square, or the larger expander).
    ''' </summary>
    Private Function InkRows(ByVal img As Image) As List(Of Rectangle)
        Dim bmp As New Bitmap(img)
        ' The bitmap is locked as 32-bit ARGB whatever its source format, so each integer in px is
        ' one pixel, row after row.
        Dim data As Imaging.BitmapData = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
        Dim px(bmp.Width * bmp.Height - 1) As Integer
        Runtime.InteropServices.Marshal.Copy(data.Scan0, px, 0, px.Length)
        bmp.UnlockBits(data)
        ' Ink is true if any pixel in column x, rows y0 to y1 - 1, has a red channel below 160 out
        ' of 255. Dark marks count as ink, while white and light tints do not.
        Dim Ink = Function(x As Integer, y0 As Integer, y1 As Integer) Enumerable.Range(y0, y1 - y0).Any(Function(y) ((px(y * bmp.Width + x) >> 16) And &HFF) < 160)
        Dim zRows As New List(Of Rectangle)
        Dim yAt As Integer = 0
        While yAt < bmp.Height
            Dim y0 As Integer = yAt
            ' The band grows while each next row has ink anywhere, so a run of consecutive inked
            ' rows makes one row of text.
            While yAt < bmp.Height AndAlso Enumerable.Range(0, bmp.Width).Any(Function(x) Ink(x, yAt, yAt + 1))
                yAt += 1
            End While
            ' A row without ink leaves yAt equal to y0 and adds nothing.
            If yAt > y0 Then
                ' The band's first mark starts at its leftmost inked column and runs right while
                ' the next column still has ink. Its width tells the handle: under 8 pixels for
                ' the square, 8 or more for an expander.
                Dim x0 As Integer = Enumerable.Range(0, bmp.Width).First(Function(x) Ink(x, y0, yAt))
                Dim x1 As Integer = x0
                While Ink(x1 + 1, y0, yAt) : x1 += 1 : End While
                ' For example, ink in rows 100 to 111 and columns 40 to 44 gives Rectangle(40,
                ' 100, 5, 12).
                zRows.Add(New Rectangle(x0, y0, x1 - x0 + 1, yAt - y0))
            End If
            ' Steps past the row that ended the band, which has no ink.
            yAt += 1
        End While
        Return zRows
    End Function

    <Fact>
    Public Sub PageSetupKeepsTheOptionsOnOkAndThePreviousOnCancel()
        Ui.Run(Sub()
                   Dim main As Main = StartWithLongDocument()
                   Ui.Answer(Sub(f)
                                 ' The options dialog has exactly these two check boxes, compared
                                 ' in sorted order.
                                 Assert.Equal({"Print Only the Visible Nodes", "Show Expanders"}, Ui.FindControls(Of CheckBox)(f).Select(Function(c) c.Text).OrderBy(Function(s) s))
                                 Ui.FindControls(Of CheckBox)(f).Single(Function(c) c.Text = "Print Only the Visible Nodes").Checked = True
                                 ' The answer for the page settings dialog is queued before the
                                 ' Page Settings button opens it.
                                 Ui.Answer(Sub(fPage)
                                               Ui.FindControls(Of RadioButton)(fPage).Single(Function(r) r.Text = "L&andscape").Checked = True
                                               Ui.FindControls(Of Button)(fPage).Single(Function(b) b.Text = "OK").PerformClick()
                                           End Sub)
                                 Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "Page Settings").PerformClick()
                                 Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
                             End Sub)
                   main.DoCommand_Val("File", CInt(ECmdsFile.PrintOption_PageSetup), Nothing)
                   Assert.True(main.GetPrintOptions().m_bOnlyVisibleNodes)
                   ' Show Expanders was left unchecked, which is kept as m_bHideExpanders being
                   ' True.
                   Assert.True(main.GetPrintOptions().m_bHideExpanders)
                   Assert.True(main.m_PageSettings.Landscape)

                   ' The next preview shows the kept choice; a change there cancelled is dropped.
                   Ui.Answer(Sub(f)
                                 Dim zBoxes = Ui.FindControls(Of CheckBox)(f)
                                 Assert.True(zBoxes.Single(Function(c) c.Text = "Print Only the Visible Nodes").Checked)
                                 Assert.False(zBoxes.Single(Function(c) c.Text = "Show Expanders").Checked)
                                 zBoxes.Single(Function(c) c.Text = "Print Only the Visible Nodes").Checked = False
                                 zBoxes.Single(Function(c) c.Text = "Show Expanders").Checked = True
                                 Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "Cancel").PerformClick()
                             End Sub)
                   main.DoCommand_Val("File", CInt(ECmdsFile.PrintPreview), Nothing)
                   Assert.True(main.GetPrintOptions().m_bOnlyVisibleNodes)
                   Assert.True(main.GetPrintOptions().m_bHideExpanders)
               End Sub)
    End Sub

    <Fact>
    Public Sub PreviewShowsEveryNoteOnItsPagesNoneCut()
        Ui.Run(Sub()
                   Dim main As Main = StartWithLongDocument()
                   Dim zPages = Preview(main, False, False)
                   ' With collapsed branches printed too, all 60 rows fill two pages, more than 45
                   ' of them on the first.
                   Assert.Equal(2, zPages.Count)
                   ' Every row whole on one page: a row cut between pages would add one.
                   Assert.Equal(s_zLines.Length, zPages.Sum(Function(z) z.Count))
                   Assert.True(zPages(0).Count > 45)
                   ' Without expanders every handle is the small square, narrower than 8 pixels.
                   Assert.All(zPages.SelectMany(Function(z) z), Sub(r) Assert.True(r.Width < 8))
               End Sub)
    End Sub

    <Fact>
    Public Sub OnlyVisibleNodesLeavesCollapsedBranchesOutAndExpandersAreDrawnAsChosen()
        Ui.Run(Sub()
                   Dim main As Main = StartWithLongDocument()
                   ' Nodes(9) is the tenth top note, note 10.
                   Ui.TreeOf(main).Nodes(9).Expand()
                   ' The 50 top notes plus note 10's two sub notes give 52 rows. Notes 10, 20, 30,
                   ' 40 and 50 have sub notes, giving 5 expanders.
                   Dim zRows = Preview(main, True, True).SelectMany(Function(z) z).ToList()
                   ' As on screen: note 10 open with its two sub notes, the other branches closed.
                   Assert.Equal(52, zRows.Count)
                   ' An expander, wider than the small square, on each note that has sub notes.
                   Assert.Equal(5, zRows.Where(Function(r) r.Width >= 8).Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub PrintGivesAPdfWithThePreviewsPagesAndSavesThePageSettings()
        Ui.Run(Sub()
                   Dim main As Main = StartWithLongDocument()
                   ' Margins takes left, right, top, bottom, so top is 80 and left is 60, as the
                   ' stored settings below read.
                   main.m_PageSettings.Landscape = True
                   main.m_PageSettings.Margins = New Margins(60, 70, 80, 90)
                   Dim zPreview = Preview(main, False, True)
                   Dim sPdf As String = Print(main, 1, True)
                   Dim zPdf = PdfRows(sPdf)
                   ' The PDF must have the same rows per page as the preview. Then each row must
                   ' sit within 2 pixels vertically and have the same kind of handle.
                   Assert.Equal(zPreview.Select(Function(z) z.Count), zPdf.Select(Function(z) z.Count))
                   For i As Integer = 0 To zPreview.Count - 1
                       For j As Integer = 0 To zPreview(i).Count - 1
                           Assert.InRange(zPdf(i)(j).Y - zPreview(i)(j).Y, -2, 2)
                           Assert.Equal(zPreview(i)(j).Width >= 8, zPdf(i)(j).Width >= 8)
                       Next
                   Next
                   ' The PDF text gives every line in order, with the sub notes' indent trimmed on
                   ' both sides.
                   Assert.Equal(s_zLines.Select(Function(s) s.Trim()), PdfTexts(sPdf).SelectMany(Function(s) s.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)).Select(Function(s) s.Trim()))
                   File.Delete(sPdf)
                   ' The print stores its settings under Print_ keys: top 80, left 60, bottom 90,
                   ' right 70, landscape true, and paper and source as raw kinds.
                   Assert.Equal({"80", "60", "90", "70", "true", main.m_PageSettings.PaperSize.RawKind.ToString(), main.m_PageSettings.PaperSource.RawKind.ToString()},
                                {"Margin_Top", "Margin_Left", "Margin_Bottom", "Margin_Right", "Landscape", "PaperKind", "PaperSource"}.Select(Function(s) GetSetting("Promopad", "General", "Print_" & s)))
               End Sub)
    End Sub

    <Fact>
    Public Sub ANoteTallerThanAPageGoesOnOnTheNextPagesNothingPastTheMargin()
        Ui.Run(Sub()
                   ' 1200 words, w0001 to w1200, on one line make a single note too tall for one
                   ' page.
                   Dim zWords As String() = Enumerable.Range(1, 1200).Select(Function(i) "w" & i.ToString("0000")).ToArray()
                   Dim main As Main = StartWithLongDocument(String.Join(" ", zWords))
                   Dim zPreview = Preview(main, False, True)
                   Dim sPdf As String = Print(main, 1, True)
                   Dim zPdf = PdfRows(sPdf)
                   Dim zTexts As String() = PdfTexts(sPdf)
                   File.Delete(sPdf)
                   Assert.True(zPreview.Count >= 2)
                   Assert.Equal(zPreview.Count, zPdf.Count)
                   ' This is the printable bottom in hundredths of an inch, which equals pixels in
                   ' both images at 100 dpi. The last row on every page must end at or above it.
                   Dim scBottom As Integer = main.m_PageSettings.PaperSize.Height - main.m_PageSettings.Margins.Bottom
                   Assert.All(zPreview.Concat(zPdf), Sub(z) Assert.InRange(z.Last().Bottom, 0, scBottom))
                   ' Joining the pages' text must give every word exactly once and in order, so
                   ' none is lost or repeated at a page break.
                   Assert.Equal(zWords, String.Join(" ", zTexts).Split({" "c, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
               End Sub)
    End Sub

    <Fact>
    Public Sub PageSetupsMarginsComeBackAtTheNextStartAndServeTheNextPrint()
        Ui.Run(Sub()
                   ' The margins in mm are paired by index with the boxes: left 30, right 40, top
                   ' 20, bottom 35.
                   Dim zMm As String() = {"30", "40", "20", "35"}
                   Dim zBoxes As String() = {"textbox_left", "textbox_right", "textbox_top", "textbox_bottom"}
                   ' Opens page setup: the options dialog, then its Page Settings button, whose
                   ' dialog is answered by answer, then OK.
                   Dim PageSetup = Sub(mainAt As Main, answer As Action(Of Form))
                                       Ui.Answer(Sub(f)
                                                     Ui.Answer(answer)
                                                     Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "Page Settings").PerformClick()
                                                     Ui.FindControls(Of Button)(f).Single(Function(b) b.Text = "OK").PerformClick()
                                                 End Sub)
                                       mainAt.DoCommand_Val("File", CInt(ECmdsFile.PrintOption_PageSetup), Nothing)
                                   End Sub
                   Dim mainBefore As Main = StartWithLongDocument()
                   PageSetup(mainBefore, Sub(fPage)
                                             For i As Integer = 0 To 3
                                                 Ui.FindControls(Of TextBox)(fPage).Single(Function(t) t.Name = zBoxes(i)).Text = zMm(i)
                                             Next
                                             Ui.FindControls(Of Button)(fPage).Single(Function(b) b.Text = "OK").PerformClick()
                                         End Sub)
                   Dim margins As Margins = mainBefore.m_PageSettings.Margins
                   Dim paper As PaperSize = mainBefore.m_PageSettings.PaperSize
                   ' Closing this window ends the session, so the next StartMain must find the
                   ' settings stored.
                   mainBefore.Close()

                   Dim main As Main = Ui.StartMain()
                   Assert.Equal(margins, main.m_PageSettings.Margins)
                   ' The same paper in whole mm: Mono gives its A4 as 826 or 827 hundredths of an inch wide.
                   Dim Mm = Function(p As PaperSize) {Math.Round(p.Width * 0.254), Math.Round(p.Height * 0.254)}
                   Assert.Equal(Mm(paper), Mm(main.m_PageSettings.PaperSize))
                   PageSetup(main, Sub(fPage)
                                       ' The page dialog shows the same mm values again in the
                                       ' same boxes.
                                       Assert.Equal(zMm, zBoxes.Select(Function(s) Ui.FindControls(Of TextBox)(fPage).Single(Function(t) t.Name = s).Text))
                                       Ui.FindControls(Of Button)(fPage).Single(Function(b) b.Text = "OK").PerformClick()
                                   End Sub)
                   Dim sPdf As String = Print(main, 1, True)
                   Dim rowFirst As Rectangle = PdfRows(sPdf)(0)(0)
                   File.Delete(sPdf)
                   ' The first ink is the empty note's handle, set in a little from the page's corner.
                   Assert.InRange(rowFirst.Y - margins.Top, 0, 8)
                   Assert.InRange(rowFirst.X - margins.Left, 0, 25)
                   ' The print stores the top margin, in hundredths of an inch, under
                   ' Print_Margin_Top.
                   Assert.Equal(margins.Top.ToString(), GetSetting("Promopad", "General", "Print_Margin_Top"))
               End Sub)
    End Sub

    <Fact>
    Public Sub TwoCopiesGiveThePagesTwiceCollatedOrNot()
        Ui.Run(Sub()
                   Dim main As Main = StartWithLongDocument()
                   ' Two collated copies give four pages, the document's two pages twice in order.
                   Dim sPdf As String = Print(main, 2, True)
                   Dim zPages As String() = PdfTexts(sPdf)
                   File.Delete(sPdf)
                   Assert.Equal(4, zPages.Length)
                   ' The two pages differ, so their order can be checked.
                   Assert.NotEqual(zPages(0), zPages(1))
                   Assert.Equal({zPages(0), zPages(1), zPages(0), zPages(1)}, zPages)
                   ' Without collating, each page's two copies come together.
                   sPdf = Print(main, 2, False)
                   Assert.Equal({zPages(0), zPages(0), zPages(1), zPages(1)}, PdfTexts(sPdf))
                   File.Delete(sPdf)
               End Sub)
    End Sub
End Class
