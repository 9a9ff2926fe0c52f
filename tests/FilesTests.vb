Imports WaspPad
Imports WaspPad.NoteTree
Imports WaspPad.NodeView
Imports WaspPad.Picture

''' <summary>
''' The File menu's document jobs (New, Open, Save, Save As, Close, Abandon, recent files, Quit) on
''' .ntp and text files, answering their prompts and file dialogs as a user would.
''' </summary>
Public Class FilesTests
    ''' <summary>
    ''' Holds the title of the last window that an AnswerInTurn answer was given to. The error tests
    ''' compare it with the expected message box title.
    ''' </summary>
    Private Shared s_sLastAnswered As String = ""

    ''' <summary>
    ''' Types each string in turn into the tree. Strings use SendKeys notation, such as {ENTER},
    ''' {TAB}, {END} or ^{LEFT} for Ctrl+Left.
    ''' </summary>
    Private Shared Sub Keys(ByVal tree As CTree, ByVal ParamArray aKeys() As String)
        For Each s As String In aKeys
            ' SendKeys sends to whichever window has focus, so the tree is focused again before
            ' every string. Messages are pumped on both sides so each string is handled before the
            ' next is sent.
            tree.Focus()
            Ui.Pump(50)
            SendKeys.SendWait(s)
            Ui.Pump(50)
        Next
    End Sub

    ''' <summary>Answers the next modal windows, one answer each, in turn.</summary>
    Private Shared Sub AnswerInTurn(ByVal ParamArray aAnswers() As Action(Of Form))
        ' Each answer reaches Ui.Answer only once the window before it is being answered. So
        ' answer one goes to the first modal window, answer two to the next, and so on.
        Ui.Answer(Sub(f)
                      ' The rest are queued before this window is answered. The answer's button
                      ' click can open the next modal window at once, before this lambda returns.
                      If aAnswers.Length > 1 Then AnswerInTurn(aAnswers.Skip(1).ToArray())
                      s_sLastAnswered = f.Text
                      aAnswers(0)(f)
                  End Sub)
    End Sub

    ''' <summary>Types sPath into a Save or Open file dialog and confirms it.</summary>
    Private Shared Function FileName(ByVal sPath As String) As Action(Of Form)
        Return Sub(f)
                   ' The editable combo box (DropDown style) is the dialog's file name box.
                   Ui.FindControls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = sPath
                   ' One helper serves both dialogs, because it clicks whichever of Save and Open
                   ' is there.
                   Ui.FindControls(Of Button)(f).First(Function(b) b.Text = "Save" Or b.Text = "Open").PerformClick()
               End Sub
    End Function

    Private Shared Function Click(ByVal sButton As String) As Action(Of Form)
        ' Mnemonic ampersands are dropped before comparing, so Click("Yes") also matches a button
        ' labelled "&Yes".
        Return Sub(f) Ui.FindControls(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = sButton).PerformClick()
    End Function

    ''' <summary>Fills the web link or clip dialog and confirms it.</summary>
    Private Shared Function TextAndValue(ByVal sText As String, ByVal sValue As String) As Action(Of Form)
        Return Sub(f)
                   ' Find with True also searches nested containers. Index 0 throws if no control
                   ' has that name, which fails the test.
                   f.Controls.Find("c_tbText", True)(0).Text = sText
                   f.Controls.Find("c_tbURL", True)(0).Text = sValue
                   CType(f.Controls.Find("OK_Button", True)(0), Button).PerformClick()
               End Sub
    End Function

    Private Shared Sub FileCommand(ByVal main As Main, ByVal cmd As ECmdsFile, ByVal ParamArray aAnswers() As Action(Of Form))
        ' Answers go in before the command runs, since the command's dialogs are modal and block
        ' until answered.
        If aAnswers.Length > 0 Then AnswerInTurn(aAnswers)
        ' The command goes through the same DoCommand_Val entry used for other commands, with the
        ' enum value as its number.
        main.DoCommand_Val("File", CInt(cmd), Nothing)
        Ui.Pump(50)
    End Sub

    Private Shared Function NewDir() As String
        ' Each call makes a fresh folder with a random name, so files from other tests or runs
        ' never collide.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Private Shared Function MakePicture(ByVal sDir As String) As String
        Dim sPic As String = Path.Combine(sDir, "red.bmp")
        ' Makes a 40 by 20 bitmap cleared to red. FirstPictureColour samples pixel (5, 5), well
        ' inside it, to show the picture came back intact.
        Using bmp As New Bitmap(40, 20)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Red)
            End Using
            bmp.Save(sPic, Imaging.ImageFormat.Bmp)
        End Using
        Return sPic
    End Function

    Private Shared Function TextOf(ByVal main As Main) As String
        ' Gives the document as plain text, as the expected strings below show. There is one line
        ' per note joined by CRLF, sub notes are indented three spaces, and a picture reads as the
        ' word Picture.
        Return Ui.TreeOf(main).m_NoteSource.GetTextVersion()
    End Function

    ''' <summary>The colour of the first picture shown in the first node.</summary>
    Private Shared Function FirstPictureColour(ByVal main As Main) As Integer
        Dim img As Image = Ui.TreeOf(main).Nodes.Item(0)(0).OfType(Of CBlock_Picture).First().p_img
        ' ToArgb turns the pixel into a plain integer, which the tests compare with
        ' Color.Red.ToArgb().
        Return CType(img, Bitmap).GetPixel(5, 5).ToArgb()
    End Function

    <Fact>
    Public Sub NewAndCloseAskToSaveChanges()
        Dim sFile As String = Path.Combine(NewDir(), "n.ntp")
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' New on a blank document needs no answer, and the title then shows the unsaved
                   ' state.
                   FileCommand(main, ECmdsFile.[New])
                   Assert.Equal("WaspPad Unsaved", main.Text)
                   Keys(Ui.TreeOf(main), "x")
                   ' Cancel keeps the typed x. Answering No then discards it, and New gives an
                   ' empty document.
                   FileCommand(main, ECmdsFile.[New], Click("Cancel"))
                   Assert.Equal("x", TextOf(main))
                   FileCommand(main, ECmdsFile.[New], Click("No"))
                   Assert.Equal("", TextOf(main))
                   Keys(Ui.TreeOf(main), "y")
                   ' Yes first asks for a file name, saves y there, and then starts the new
                   ' document.
                   FileCommand(main, ECmdsFile.[New], Click("Yes"), FileName(sFile))
                   Assert.Equal("", TextOf(main))
                   Assert.True(main.LoadFileAsDocument(sFile))
                   ' After the load the caret sits before the saved y, so z goes in front of it.
                   Keys(Ui.TreeOf(main), "z")
                   ' Close with Yes saves to the loaded file without asking for a name, then
                   ' returns to an unsaved document.
                   FileCommand(main, ECmdsFile.Close, Click("Yes"))
                   Assert.Equal("WaspPad Unsaved", main.Text)
                   Assert.True(main.LoadFileAsDocument(sFile))
                   ' Reading zy shows that both the Yes-save on New and the Yes-save on Close
                   ' reached the file.
                   Assert.Equal("zy", TextOf(main))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveAsSaveAndOpenBringBackTheNotes()
        Dim sDir As String = NewDir()
        Dim sFile As String = Path.Combine(sDir, "a.ntp")
        Dim sPic As String = MakePicture(sDir)
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   FileCommand(main, ECmdsFile.[New])
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' Enter starts a new note and Tab indents it, so beta becomes alpha's first sub
                   ' note.
                   Keys(tree, "alpha", "{ENTER}", "{TAB}", "beta")
                   ' Insert 1 opens no dialog, so nothing is queued for it. Each later answer is
                   ' queued just before the Insert whose dialog it fills: 0 the web link, 3 the
                   ' clip, 2 the picture file. The text read back shows them after beta as [X],
                   ' site, copy.
                   tree.DoCommand_Val("Insert", 1, Nothing)
                   AnswerInTurn(TextAndValue("site", "http://example.com"))
                   tree.DoCommand_Val("Insert", 0, Nothing)
                   AnswerInTurn(TextAndValue("copy", "clipped"))
                   tree.DoCommand_Val("Insert", 3, Nothing)
                   ' Up moves to alpha and End to its end, so the picture lands in alpha's line
                   ' and gives alphaPicture.
                   Keys(tree, "{UP}", "{END}")
                   AnswerInTurn(FileName(sPic))
                   tree.DoCommand_Val("Insert", 2, Nothing)
                   FileCommand(main, ECmdsFile.SaveAs, FileName(sFile))
                   Assert.EndsWith("a.ntp", main.Text)
                   ' Ctrl+Left leaves alpha collapsed, and the reopened document is checked for
                   ' that state.
                   Keys(tree, "^{LEFT}")
                   ' A click on the check box, as its content handles it.
                   Dim noteBeta As CNote = tree.m_NoteSource.Notes.Note(0).Notes.Note(0)
                   ' The mouse down goes straight to the check box content, with an empty
                   ' rectangle and point. It ticks the box, which reads back as [X].
                   noteBeta(0).OfType(Of CContent_CheckBox).First().ProcessMouseDown(noteBeta, New CMouseArgs(tree, MouseButtons.Left, Rectangle.Empty, Point.Empty, Nothing))
                   FileCommand(main, ECmdsFile.Save)
                   ' After Save nothing is unsaved, so the Save command is disabled.
                   Assert.False(main.p_cmFile.p_cmd(CInt(ECmdsFile.Save)).p_bEnabled)
               End Sub)
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' A fresh Main in a new run opens the file, so everything checked below comes
                   ' from disk.
                   FileCommand(main, ECmdsFile.Open, FileName(sFile))
                   Assert.EndsWith("a.ntp", main.Text)
                   Dim noteAlpha As CNote = Ui.TreeOf(main).m_NoteSource.Notes.Note(0)
                   Assert.Equal("alphaPicture" & vbCrLf & "   beta[X]sitecopy", TextOf(main))
                   Assert.False(noteAlpha.p_bExpanded)
                   Dim zBeta = noteAlpha.Notes.Note(0)(0)
                   Assert.Equal("http://example.com", zBeta.OfType(Of CContent_URL).First().m_sURL)
                   Assert.Equal("clipped", zBeta.OfType(Of Clip.CContent_Clip).First().m_sClip)
                   Assert.Equal(Color.Red.ToArgb(), FirstPictureColour(main))
               End Sub)
    End Sub

    <Fact>
    Public Sub PicturesMoveFromTheTempStoreIntoSubStreamsAndTravelWithSaveAs()
        Dim sDir As String = NewDir()
        Dim sA As String = Path.Combine(sDir, "a.ntp")
        Dim sB As String = Path.Combine(sDir, "b.ntp")
        Dim sPic As String = MakePicture(sDir)
        ' Counts the sub streams in the saved container. The file is opened shared for reading and
        ' closed at once, so the app can write it again. sErr is not checked.
        Dim countStreams = Function(sFile As String) As Integer
                               Dim sErr As String = ""
                               Dim ms As SubStreams.CMultiStream = SubStreams.CMultiStream.OpenMultiStreamFile(sFile, FileMode.Open, SubStreams.EFileShare.Read_Shared, sErr)
                               Dim i As Integer = ms.NumberOfSubStreams()
                               ms.Close()
                               Return i
                           End Function
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   FileCommand(main, ECmdsFile.[New])
                   Dim tree As CTree = Ui.TreeOf(main)
                   Keys(tree, "p")
                   AnswerInTurn(FileName(sPic))
                   tree.DoCommand_Val("Insert", 2, Nothing)
                   ' Right after insertion the picture is the only file in the temp store.
                   Assert.Single(Directory.GetFiles(main.m_TempStore.m_sFolder))
                   FileCommand(main, ECmdsFile.SaveAs, FileName(sA))
                   ' One picture gives two streams, two pictures give three, and after Backspace
                   ' removes one it is two again. So each stored picture adds one stream to the
                   ' file.
                   Assert.Equal(2, countStreams(sA))
                   AnswerInTurn(FileName(sPic))
                   tree.DoCommand_Val("Insert", 2, Nothing)
                   FileCommand(main, ECmdsFile.Save)
                   Assert.Equal(3, countStreams(sA))
                   ' Backspace removes the picture just before the caret and leaves the first one,
                   ' as pPicture shows.
                   Keys(tree, "{BACKSPACE}")
                   Assert.Equal("pPicture", TextOf(main))
                   FileCommand(main, ECmdsFile.Save)
                   Assert.Equal(2, countStreams(sA))
                   ' Save As to a second file must carry the picture along. The next run checks
                   ' this by opening b.ntp in a new Main.
                   FileCommand(main, ECmdsFile.SaveAs, FileName(sB))
               End Sub)
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain(sB)
                   Assert.Equal(Color.Red.ToArgb(), FirstPictureColour(main))
               End Sub)
    End Sub

    <Fact>
    Public Sub SaveAsTextWritesTheNotesAndOpenReadsThemBack()
        Dim sFile As String = Path.Combine(NewDir(), "t.txt")
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   FileCommand(main, ECmdsFile.[New])
                   Keys(Ui.TreeOf(main), "one", "{ENTER}", "{TAB}", "two")
                   FileCommand(main, ECmdsFile.SaveAs, FileName(sFile))
                   ' Plain text output uses CRLF between notes, three spaces per level and no
                   ' trailing newline.
                   Assert.Equal("one" & vbCrLf & "   two", File.ReadAllText(sFile))
                   FileCommand(main, ECmdsFile.[New])
                   ' New comes first so Open starts from an empty document. The nesting read back
                   ' then comes from the file's indentation.
                   FileCommand(main, ECmdsFile.Open, FileName(sFile))
                   Assert.EndsWith("t.txt", main.Text)
                   Assert.Equal("two", Ui.TreeOf(main).m_NoteSource.Notes.Note(0).Notes.Note(0).GetPlainText)
               End Sub)
    End Sub

    <Fact>
    Public Sub AbandonChangesReloadsTheFile()
        Dim sFile As String = Path.Combine(NewDir(), "a.txt")
        File.WriteAllText(sFile, "kept")
        Ui.Run(Sub()
                   ' Starting with a path opens that file. The title is kept so it can be compared
                   ' after the reload.
                   Dim main As Main = Ui.StartMain(sFile)
                   Dim sTitle As String = main.Text
                   ' End puts the caret after kept, so the text becomes keptlost.
                   Keys(Ui.TreeOf(main), "{END}", "lost")
                   ' No leaves the changes in place. Yes reloads from disk, restores the title and
                   ' leaves nothing to save.
                   FileCommand(main, ECmdsFile.AbandonChanges, Click("No"))
                   Assert.Equal("keptlost", TextOf(main))
                   FileCommand(main, ECmdsFile.AbandonChanges, Click("Yes"))
                   Assert.Equal("kept", TextOf(main))
                   Assert.Equal(sTitle, main.Text)
                   Assert.False(main.p_cmFile.p_cmd(CInt(ECmdsFile.Save)).p_bEnabled)
               End Sub)
    End Sub

    <Fact>
    Public Sub AFileWithoutNotesOpensAsAnEmptyDocumentThatSaveWritesInto()
        Dim sDir As String = NewDir()
        Dim sDoc As String = Path.Combine(sDir, "doc1.txt")
        Dim sBlank As String = Path.Combine(sDir, "blank.txt")
        File.WriteAllText(sDoc, "kept")
        File.WriteAllText(sBlank, "")
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain(sDoc)
                   ' An empty text file opens as an empty document under its own name.
                   FileCommand(main, ECmdsFile.Open, FileName(sBlank))
                   Assert.EndsWith("blank.txt", main.Text)
                   Assert.Equal("", TextOf(main))
                   Keys(Ui.TreeOf(main), "x")
                   FileCommand(main, ECmdsFile.Save)
                   ' Save writes to blank.txt, the file now open, and leaves the first document's
                   ' file untouched.
                   Assert.Equal("x", File.ReadAllText(sBlank))
                   Assert.Equal("kept", File.ReadAllText(sDoc))
               End Sub)
    End Sub

    <Fact>
    Public Sub RecentFilesListTheLastTenOpenedNewestFirst()
        Dim sDir As String = NewDir()
        ' Makes f1.txt to f11.txt, each holding its own name, so TextOf shows which file is open.
        Dim aFiles As String() = Enumerable.Range(1, 11).Select(Function(i) Path.Combine(sDir, "f" & i & ".txt")).ToArray()
        For Each s As String In aFiles
            File.WriteAllText(s, Path.GetFileName(s))
        Next
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   For Each s As String In aFiles
                       main.LoadFileAsDocument(s)
                   Next
                   ' Opening f3 again moves it to the top, giving f3, f11, f10 down to f2. f1 is
                   ' the eleventh and falls off.
                   main.LoadFileAsDocument(aFiles(2))
                   ' Entry 2 is then f11, and it opens.
                   FileCommand(main, ECmdsFile.PrevCon_2)
                   Assert.Equal("f11.txt", TextOf(main))
               End Sub)
        ' This is a new run, so the list shown must have been stored. Opening f11 made it newest:
        ' f11, f3, f10 down to f4, then f2.
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   Dim mnuFile As ToolStripMenuItem = CType(main.Controls.OfType(Of MenuStrip)().First().Items(0), ToolStripMenuItem)
                   mnuFile.ShowDropDown()
                   Ui.Pump()
                   ' Only visible items whose text starts with the test folder are recent entries,
                   ' and their file names are compared.
                   Dim zRecent = mnuFile.DropDownItems.Cast(Of ToolStripItem).Where(Function(i) i.Visible And i.Text.StartsWith(sDir)).Select(Function(i) Path.GetFileName(i.Text))
                   Assert.Equal({"f11.txt", "f3.txt", "f10.txt", "f9.txt", "f8.txt", "f7.txt", "f6.txt", "f5.txt", "f4.txt", "f2.txt"}, zRecent.ToArray())
                   mnuFile.HideDropDown()
                   ' aFiles(9) is f10.txt, third in the list, so entry 3 points to a missing file.
                   File.Delete(aFiles(9))
                   FileCommand(main, ECmdsFile.PrevCon_3, Click("OK"))
                   ' The error box is answered OK, and its title names the missing file.
                   Assert.Equal("Error loading '" & aFiles(9) & "'", s_sLastAnswered)
                   ' After the failed load the system document is shown, with one top node.
                   Assert.Equal("WaspPad System Document.", main.Text)
                   Assert.Equal(1, Ui.TreeOf(main).Nodes.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub QuitAsksForChangesAndSavesTheSystemDocumentWithoutAsking()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' With no file, StartMain shows the system document, and sys is typed at its
                   ' start.
                   Keys(Ui.TreeOf(main), "{HOME}", "sys")
                   ' Quit asks nothing for the system document and closes. The next start shows
                   ' sys at the front, so it was saved.
                   FileCommand(main, ECmdsFile.Quit)
                   Assert.True(main.IsDisposed)
                   main = Ui.StartMain()
                   Assert.StartsWith("sys", TextOf(main))
                   FileCommand(main, ECmdsFile.[New])
                   Keys(Ui.TreeOf(main), "q")
                   ' An unsaved new document makes Quit ask. Cancel keeps the window and the text,
                   ' and No closes without saving.
                   FileCommand(main, ECmdsFile.Quit, Click("Cancel"))
                   Assert.False(main.IsDisposed)
                   Assert.Equal("q", TextOf(main))
                   FileCommand(main, ECmdsFile.Quit, Click("No"))
                   Assert.True(main.IsDisposed)
               End Sub)
    End Sub

    <Fact>
    Public Sub FileErrorsAreShownAndTheDocumentKept()
        Dim sDir As String = NewDir()
        Dim sBad As String = Path.Combine(sDir, "bad.ntp")
        Dim sFile As String = Path.Combine(sDir, "a.ntp")
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   FileCommand(main, ECmdsFile.[New])
                   Keys(Ui.TreeOf(main), "mine")
                   ' Not a container at all, and an empty file (read as a container without notes).
                   For Each sContent As String In {"not a notebook", ""}
                       File.WriteAllText(sBad, sContent)
                       ' Reset so that a title from the previous pass cannot satisfy the assert.
                       s_sLastAnswered = ""
                       ' Three windows come in turn: the file dialog, a question answered No, then
                       ' the error box answered OK, whose title is checked.
                       FileCommand(main, ECmdsFile.Open, FileName(sBad), Click("No"), Click("OK"))
                       Assert.Equal("Error loading '" & sBad & "'", s_sLastAnswered)
                       ' A failed load leaves the typed document and its unsaved title in place.
                       Assert.Equal("mine", TextOf(main))
                       Assert.Equal("WaspPad Unsaved", main.Text)
                   Next
                   ' Another session replaces the file after this one saved it.
                   FileCommand(main, ECmdsFile.SaveAs, FileName(sFile))
                   ' Writes a minimal notebook over the saved file from outside this window,
                   ' passing EVolume.Load.
                   Main.SaveNoteBookToFile(main.MakeNewMinimumNotebook(), sFile, SubStreams.EVolume.Load)
                   Keys(Ui.TreeOf(main), "more")
                   FileCommand(main, ECmdsFile.Save, Click("OK"))
                   Assert.Equal("Error saving '" & sFile & "'", s_sLastAnswered)
                   ' Save stays enabled because the changes are still not on disk.
                   Assert.True(main.p_cmFile.p_cmd(CInt(ECmdsFile.Save)).p_bEnabled)
               End Sub)
    End Sub
End Class
