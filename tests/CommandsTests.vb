Imports WaspPad
Imports WaspPad.NodeView
Imports WaspPad.NoteTree

''' <summary>
''' The Node, Insert, Edit, View, Help and Significant commands, run from their menu items, their
''' shortcuts (through Main.ProcessCmdKey) and the tree's context menu.
''' </summary>
Public Class CommandsTests
    ''' <summary>
    ''' Each argument becomes one line of a temporary text file, joined with CRLF, and the main
    ''' window is started on that file. A line with three leading spaces, such as "   b1", is read
    ''' as a child of the line above it. The ".txt" is appended to a fresh temporary name, so the
    ''' outline file is a new path of its own.
    ''' </summary>
    Private Shared Function StartWith(ByVal ParamArray sLines() As String) As Main
        Dim sFile As String = Path.GetTempFileName() & ".txt"
        File.WriteAllText(sFile, String.Join(vbCrLf, sLines))
        Return Ui.StartMain(sFile)
    End Function

    ''' <summary>Opens a menu of the main menu strip and clicks one of its items.</summary>
    Private Shared Sub Click(ByVal main As Main, ByVal sMenu As String, ByVal sItem As String)
        ' Only the first MenuStrip among the window's direct controls is searched, and menu and
        ' item texts must match exactly. First throws when nothing matches, so a renamed item
        ' fails the test at this point. The drop-down is shown and pumped before the click, so
        ' anything the menu runs on opening has finished before the item is clicked.
        Dim mnu As ToolStripMenuItem = main.Controls.OfType(Of MenuStrip)().First().Items.Cast(Of ToolStripMenuItem).First(Function(m) m.Text = sMenu)
        mnu.ShowDropDown()
        Ui.Pump(50)
        mnu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = sItem).PerformClick()
        mnu.HideDropDown()
        Ui.Pump(50)
    End Sub

    ''' <summary>Opens the tree's context menu and clicks one of its items.</summary>
    Private Shared Sub ContextClick(ByVal tree As CTree, ByVal sItem As String)
        ' The menu is shown at (20, 20) in tree coordinates. Last combined with the Visible test
        ' picks the final visible item with that text, so hidden items with the same text are
        ' passed over. Closing the menu and pumping afterwards leaves no menu open when the next
        ' step runs.
        tree.ContextMenuStrip.Show(tree, New Drawing.Point(20, 20))
        Ui.Pump(50)
        tree.ContextMenuStrip.Items.Cast(Of ToolStripItem).Last(Function(i) i.Text = sItem AndAlso i.Visible).PerformClick()
        tree.ContextMenuStrip.Close()
        Ui.Pump(50)
    End Sub

    ''' <summary>Presses a shortcut as the main window receives it.</summary>
    Private Shared Sub Key(ByVal main As Main, ByVal k As Keys)
        ' ProcessCmdKey is not public, so it is reached through reflection. It gets an empty
        ' Message and the key data, which is the path a shortcut takes in the main window without
        ' needing keyboard focus. The pump afterwards lets the command, and any window it opens,
        ' run.
        GetType(Main).GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(main, New Object() {New Message(), k})
        Ui.Pump(50)
    End Sub

    Private Shared Function Outline(ByVal tree As CTree) As String
        ' Replacing CRLF with "|" turns the whole document into one comparable string. For
        ' example, a root "a" with a child "b" reads as "a|   b".
        Return tree.m_NoteSource.GetTextVersion().Replace(vbCrLf, "|")
    End Function

    ''' <summary>
    ''' Checks that the last command left sAfter and a changed document, that Undo (Ctrl+Z) gives
    ''' back sBefore and that Redo (Ctrl+Y) gives sAfter again.
    ''' </summary>
    Private Shared Sub AssertUndoRedo(ByVal main As Main, ByVal sBefore As String, ByVal sAfter As String, ByVal state As Func(Of String))
        ' state is a delegate that is called again at each check, so the same helper can compare
        ' outlines, scale numbers or content type lists. The document must be marked changed after
        ' the command. A single Ctrl+Z must restore sBefore and a single Ctrl+Y must bring back
        ' sAfter. The helper therefore leaves the document in the sAfter state for the test's next
        ' step.
        Dim tree As CTree = Ui.TreeOf(main)
        Assert.Equal(sAfter, state())
        Assert.True(tree.m_RecordCenter.p_bChanged)
        Key(main, Keys.Control Or Keys.Z)
        Assert.Equal(sBefore, state())
        Key(main, Keys.Control Or Keys.Y)
        Assert.Equal(sAfter, state())
    End Sub

    ''' <summary>
    ''' The indexes count from 0 and include both ends, and they apply only to the top-level nodes.
    ''' To select child nodes, tests call SetNodesSelection on a node's child collection directly.
    ''' </summary>
    Private Shared Sub SelectNodes(ByVal tree As CTree, ByVal iFirst As Integer, ByVal iLast As Integer)
        tree.SetNodesSelection(tree.Nodes, iFirst, iLast)
    End Sub

    ''' <summary>
    ''' Waits for the modal window titled sTitle, lets fill set its fields, then clicks its button
    ''' sButton.
    ''' </summary>
    Private Shared Sub AnswerWindow(ByVal sTitle As String, ByVal sButton As String, ByVal fill As Action(Of Form))
        ' The answer is registered with Ui.Answer before the command that opens the window runs.
        ' If a window with another title comes first, the handler registers the same answer again
        ' and returns without touching that window. fill runs before the button is clicked, so the
        ' fields are set when the button's handler reads them. A fill can itself call AnswerWindow
        ' to answer a window that the click will open.
        Ui.Answer(Sub(f)
                      If f.Text <> sTitle Then
                          AnswerWindow(sTitle, sButton, fill)
                          Exit Sub
                      End If
                      If fill IsNot Nothing Then fill(f)
                      ' Removing "&" lets a caption with a mnemonic marker, such as "&OK", match a
                      ' plain "OK".
                      Ui.FindControls(Of Button)(f).First(Function(b) b.Text.Replace("&", "") = sButton).PerformClick()
                  End Sub)
    End Sub

#Region "Node"
    <Fact>
    Public Sub DeleteNodeDeletesOneOrSeveralNodes()
        Ui.Run(Sub()
                   ' First one node is deleted through the context menu, then two through the Node
                   ' menu. Selecting indexes 0 to 1 of "a|c|d" takes a and c, which leaves "d".
                   ' This shows that a selection of several nodes is removed in one step and
                   ' undone in one step.
                   Dim main As Main = StartWith("a", "b", "c", "d")
                   Dim tree As CTree = Ui.TreeOf(main)
                   SelectNodes(tree, 1, 1)
                   ContextClick(tree, "Delete Node")
                   AssertUndoRedo(main, "a|b|c|d", "a|c|d", Function() Outline(tree))
                   SelectNodes(tree, 0, 1)
                   Click(main, "Node", "Delete Node")
                   AssertUndoRedo(main, "a|c|d", "d", Function() Outline(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub IndentAndOutdentMoveNodesALevel()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("a", "b", "c")
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' Selecting b and c and indenting them makes both children of a, shown with
                   ' three leading spaces each.
                   SelectNodes(tree, 1, 2)
                   Click(main, "Node", "Indent Node - tab")
                   AssertUndoRedo(main, "a|b|c", "a|   b|   c", Function() Outline(tree))
                   ' Only b, the first child of a, is selected and outdented. The result "a|b|
                   ' c" shows b back at the top level, while c, which followed it, stays one level
                   ' in under b.
                   tree.SetNodesSelection(tree.Nodes(0).Nodes, 0, 0)
                   ContextClick(tree, "Outdent Node  - shift tab")
                   AssertUndoRedo(main, "a|   b|   c", "a|b|   c", Function() Outline(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlUpAndCtrlDownMoveANode()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("a", "b", "c")
                   Dim tree As CTree = Ui.TreeOf(main)
                   SelectNodes(tree, 1, 1)
                   Key(main, Keys.Control Or Keys.Up)
                   ' Ctrl+Up swaps b with a above it. After the redo, b is at index 0 again, and
                   ' two Ctrl+Down presses move it to index 1 and then to index 2, giving "a|c|b".
                   ' The expected undo state is "a|b|c", not the starting "b|a|c", because one
                   ' Ctrl+Z takes back only the last move.
                   AssertUndoRedo(main, "a|b|c", "b|a|c", Function() Outline(tree))
                   Key(main, Keys.Control Or Keys.Down)
                   Key(main, Keys.Control Or Keys.Down)
                   AssertUndoRedo(main, "a|b|c", "a|c|b", Function() Outline(tree))
                   ' At the end of its list a node stays put.
                   Key(main, Keys.Control Or Keys.Down)
                   Assert.Equal("a|c|b", Outline(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub AltPlusAndAltMinusResizeTheListOfTheNodes()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("a", "b", "c")
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' The scale is read from the list object the nodes share, not from a node. That
                   ' is why selecting one node or all three changes the same number.
                   Dim scale As Func(Of String) = Function() tree.m_NoteSource.Notes.p_iRelScale.ToString()
                   SelectNodes(tree, 1, 1)
                   Key(main, Keys.Alt Or Keys.Oemplus)
                   AssertUndoRedo(main, "0", "1", scale)
                   SelectNodes(tree, 0, 2)
                   Key(main, Keys.Alt Or Keys.OemMinus)
                   Key(main, Keys.Alt Or Keys.OemMinus)
                   ' Two Alt+Minus presses take the scale from 1 to 0 and then to -1. One undo
                   ' returns it to 0, so each press is recorded as its own step.
                   AssertUndoRedo(main, "0", "-1", scale)
               End Sub)
    End Sub

    <Fact>
    Public Sub SortListOrdersTheNodesListUpOrDown()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("b", "c", "a")
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' Only the first node is selected, yet the whole list is reordered. Sorting up
                   ' turns "b|c|a" into "a|b|c", and sorting down then gives "c|b|a".
                   SelectNodes(tree, 0, 0)
                   Click(main, "Node", "Sort List - up")
                   AssertUndoRedo(main, "b|c|a", "a|b|c", Function() Outline(tree))
                   SelectNodes(tree, 0, 0)
                   ContextClick(tree, "Sort List - down")
                   AssertUndoRedo(main, "a|b|c", "c|b|a", Function() Outline(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlFFocusesOnANodeAndCtrlShiftFUnfocuses()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("a", "b", "   b1", "   b2", "c")
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' tree.Nodes holds only the top-level nodes, so b's children b1 and b2 are not
                   ' counted. Before focusing, the count is 3: a, b and c. Focused on b, the tree
                   ' shows the single node b and reports itself as solo-bound, which gives "1
                   ' solo".
                   Dim view As Func(Of String) = Function() tree.Nodes.Count & If(tree.p_bIsSoloBound, " solo", "")
                   SelectNodes(tree, 1, 1)
                   Key(main, Keys.Control Or Keys.F)
                   AssertUndoRedo(main, "3", "1 solo", view)
                   Assert.Equal("b", tree.Nodes(0).m_noteBoundTo.GetPlainText())
                   Key(main, Keys.Control Or Keys.Shift Or Keys.F)
                   AssertUndoRedo(main, "1 solo", "3", view)
               End Sub)
    End Sub

    <Fact>
    Public Sub BindingTheListedTreeToOneOfItsNodesLeavesOnlyThatNode()
        Ui.Run(Sub()
                   Dim tree As CTree = Ui.TreeOf(StartWith("a", "b", "c"))
                   ' The focus key is set directly and EnsureCache then rebuilds the shown nodes
                   ' from it. No command or undo record is involved, and only the node bound to
                   ' "b" remains.
                   tree.m_skeyFocussedNode = tree.Nodes(1).p_sKey
                   tree.EnsureCache()
                   Assert.Equal("b", String.Join("|", tree.Nodes.Cast(Of CNode).Select(Function(n) n.m_noteBoundTo.GetPlainText())))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlAAddsAColumnToTheListOfTheNode()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("a", "b")
                   Dim tree As CTree = Ui.TreeOf(main)
                   SelectNodes(tree, 1, 1)
                   ' Ctrl+A with b selected raises the column count of the top-level list to 1. No
                   ' undo round trip is checked here.
                   Key(main, Keys.Control Or Keys.A)
                   Assert.Equal(1, tree.m_NoteSource.Notes.p_iNumCols)
               End Sub)
    End Sub
#End Region

#Region "Insert"
    <Fact>
    Public Sub CtrlBInsertsACheckBoxAtTheCaret()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("hello")
                   Dim tree As CTree = Ui.TreeOf(main)
                   ' Offset 2 puts the caret after "he" in "hello". The check box then splits the
                   ' text in two, giving Text, CheckBox, Text.
                   tree.SetCharacterEntryLocationFromNodeAndBe(tree.Nodes(0), 2)
                   Key(main, Keys.Control Or Keys.B)
                   AssertUndoRedo(main, "CContent_Text", "CContent_Text CContent_CheckBox CContent_Text", Function() Contents(tree))
                   ' The menu item inserts a second box at the caret, next to the first one, and
                   ' the text pieces around them are unchanged.
                   Click(main, "Insert", "Check box")
                   Assert.Equal("CContent_Text CContent_CheckBox CContent_CheckBox CContent_Text", Contents(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlUInsertsAWebLinkTheDialogAccepts()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("hello")
                   Dim tree As CTree = Ui.TreeOf(main)
                   tree.SetCharacterEntryLocationFromNodeAndBe(tree.Nodes(0), 5)
                   ' An empty link is refused; the user then gives up.
                   AnswerWindow("Link Properties", "OK", Nothing)
                   AnswerWindow("Error", "Cancel", Nothing)
                   Key(main, Keys.Control Or Keys.U)
                   Assert.Equal("CContent_Text", Contents(tree))
                   ' A link without http:// is refused and mended by the dialog, then accepted.
                   AnswerWindow("Link Properties", "OK", Sub(f)
                                                              CType(f, WLinkProperties).p_sText = "Home"
                                                              CType(f, WLinkProperties).p_sURL = "example.org"
                                                              AnswerWindow("Error", "OK", Sub(msg) AnswerWindow("Link Properties", "OK", Nothing))
                                                          End Sub)
                   Key(main, Keys.Control Or Keys.U)
                   AssertUndoRedo(main, "CContent_Text", "CContent_Text CContent_URL", Function() Contents(tree))
                   Dim url As CContent_URL = tree.m_NoteSource.Notes.Note(0)(0).OfType(Of CContent_URL).First()
                   Assert.Equal("Home", url.GetPlainTextVersion())
                   Assert.Equal("http://example.org", url.m_sURL)
                   ' A click starts a web link only, never a local program that a file's link names.
                   Dim sMark As String = Path.GetTempFileName()
                   ' The temporary file is deleted so that the mark exists afterwards only if the
                   ' script has run.
                   File.Delete(sMark)
                   ' The script does nothing but create the mark file. Making it executable means
                   ' that starting it would succeed if it were ever started.
                   File.WriteAllText(sMark & ".sh", "#!/bin/sh" & vbLf & "touch " & sMark & vbLf)
                   Process.Start("chmod", "+x " & sMark & ".sh").WaitForExit()
                   url.m_sURL = sMark & ".sh"
                   ' A left mouse-down is what a click on the link produces. The sleep gives any
                   ' process started by it time to create the mark.
                   url.ProcessMouseDown(Nothing, New CMouseArgs(tree, MouseButtons.Left, Rectangle.Empty, Point.Empty, Nothing))
                   Threading.Thread.Sleep(500)
                   Assert.False(File.Exists(sMark))
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlPInsertsAPictureChosenInTheOpenDialogIntoTheTempStore()
        ' A 40 by 20 bitmap is saved before the window starts, so the Open dialog has a real file
        ' to pick.
        Dim sPic As String = Path.GetTempFileName() & ".bmp"
        Using bmp As New Drawing.Bitmap(40, 20)
            bmp.Save(sPic, Drawing.Imaging.ImageFormat.Bmp)
        End Using
        Ui.Run(Sub()
                   Dim main As Main = StartWith("hello")
                   Dim tree As CTree = Ui.TreeOf(main)
                   tree.SetCharacterEntryLocationFromNodeAndBe(tree.Nodes(0), 5)
                   Ui.Answer(Sub(f)
                                 ' The file name goes into the first combo box whose text has no
                                 ' parenthesis; any box whose text contains "(" is skipped.
                                 Ui.FindControls(Of ComboBox)(f).First(Function(c) Not c.Text.Contains("(")).Text = sPic
                                 Ui.FindControls(Of Button)(f).First(Function(b) b.Text = "Open").PerformClick()
                             End Sub)
                   Key(main, Keys.Control Or Keys.P)
                   AssertUndoRedo(main, "CContent_Text", "CContent_Text CContent_Picture", Function() Contents(tree))
                   ' After insert, undo and redo, the temporary store folder holds exactly one
                   ' file, so the picture was copied into the store once.
                   Assert.Equal(1, Directory.GetFiles(main.m_TempStore.m_sFolder.Replace("\", "/")).Length)
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlIInsertsAClipOnceItHasAValue()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("hello")
                   Dim tree As CTree = Ui.TreeOf(main)
                   tree.SetCharacterEntryLocationFromNodeAndBe(tree.Nodes(0), 0)
                   ' Without a clip value the dialog says so and stays open for it.
                   AnswerWindow("Clip Properties", "OK", Sub(f)
                                                             CType(f, WaspPad.Clip.WClipProperties).p_sText = "Copy"
                                                             CType(f, WaspPad.Clip.WClipProperties).p_sClip = ""
                                                             ' An empty clip value is refused with the Error box.
                                                             ' Its OK returns to the still-open Clip Properties
                                                             ' window, and that window's answer sets "secret".
                                                             AnswerWindow("Error", "OK", Sub(msg) AnswerWindow("Clip Properties", "OK", Sub(f2) CType(f2, WaspPad.Clip.WClipProperties).p_sClip = "secret"))
                                                         End Sub)
                   Key(main, Keys.Control Or Keys.I)
                   ' With the caret at offset 0, the clip comes before the text, and the expected
                   ' list has nothing in front of it.
                   AssertUndoRedo(main, "CContent_Text", "CContent_Clip CContent_Text", Function() Contents(tree))
                   Assert.Equal("secret", tree.m_NoteSource.Notes.Note(0)(0).OfType(Of WaspPad.Clip.CContent_Clip).First().m_sClip)
               End Sub)
    End Sub

    Private Shared Function Contents(ByVal tree As CTree) As String
        ' The type names of the first note's contents are listed in order. Text pieces whose plain
        ' text is empty are left out, so empty pieces beside an insertion do not change the
        ' string. The exact-type check keeps subclasses of CContent_Text in the list even when
        ' they are empty.
        Return String.Join(" ", tree.m_NoteSource.Notes.Note(0)(0).Cast(Of Object).Where(Function(c) Not (TypeOf c Is CContent_Text AndAlso CType(c, CContent_Text).GetPlainTextVersion() = "" AndAlso c.GetType() Is GetType(CContent_Text))).Select(Function(c) c.GetType().Name))
    End Function
#End Region
#Region "Edit"
    <Fact>
    Public Sub PropertiesShowsAndChangesALinkOrAClip()
        Ui.Run(Sub()
                   Dim main As Main = StartWith("hello")
                   Dim tree As CTree = Ui.TreeOf(main)
                   tree.SetCharacterEntryLocationFromNodeAndBe(tree.Nodes(0), 5)
                   AnswerWindow("Link Properties", "OK", Sub(f)
                                                              CType(f, WLinkProperties).p_sText = "Home"
                                                              CType(f, WLinkProperties).p_sURL = "http://a.example"
                                                          End Sub)
                   Key(main, Keys.Control Or Keys.U)
                   Dim sShown As String = ""
                   ' Properties opens the item just inserted, first the link and later the clip.
                   ' The dialog shows the old values, which the handler captures and then changes.
                   AnswerWindow("Link Properties", "OK", Sub(f)
                                                              sShown = CType(f, WLinkProperties).p_sText & " " & CType(f, WLinkProperties).p_sURL
                                                              CType(f, WLinkProperties).p_sURL = "http://b.example"
                                                          End Sub)
                   Click(main, "Edit", "Properties")
                   Assert.Equal("Home http://a.example", sShown)
                   Assert.Equal("http://b.example", tree.m_NoteSource.Notes.Note(0)(0).OfType(Of CContent_URL).First().m_sURL)
                   AnswerWindow("Clip Properties", "OK", Sub(f)
                                                              CType(f, WaspPad.Clip.WClipProperties).p_sText = "Copy"
                                                              CType(f, WaspPad.Clip.WClipProperties).p_sClip = "one"
                                                          End Sub)
                   Key(main, Keys.Control Or Keys.I)
                   AnswerWindow("Clip Properties", "OK", Sub(f)
                                                              sShown = CType(f, WaspPad.Clip.WClipProperties).p_sText & " " & CType(f, WaspPad.Clip.WClipProperties).p_sClip
                                                              CType(f, WaspPad.Clip.WClipProperties).p_sClip = "two"
                                                          End Sub)
                   ContextClick(tree, "Properties")
                   Assert.Equal("Copy one", sShown)
                   Assert.Equal("two", tree.m_NoteSource.Notes.Note(0)(0).OfType(Of WaspPad.Clip.CContent_Clip).First().m_sClip)
               End Sub)
    End Sub

    <Fact>
    Public Sub F4FindsTheTextAndF3FindsTheNextUntilNoneIsLeft()
        Ui.Run(Sub()
                   Dim main As Main = StartWith(Enumerable.Range(0, 60).Select(Function(i) If(i Mod 25 = 24, "the Target " & i, "line " & i)).ToArray())
                   Dim tree As CTree = Ui.TreeOf(main)
                   Dim caret As Func(Of String) = Function() tree.p_nodeCaretAt.m_noteBoundTo.GetPlainText() & ":" & tree.p_ceCaretOffset
                   ' The search text "target" finds "Target", so the search ignores case. The
                   ' caret lands at offset 10, just after "the Target".
                   AnswerWindow("Find", "Find", Sub(f) CType(f, WFind).p_sText = "target")
                   Key(main, Keys.F4)
                   Assert.Equal("the Target 24:10", caret())
                   Key(main, Keys.F3)
                   Assert.Equal("the Target 49:10", caret())
                   Dim iTop As Integer = tree.DyToCy(tree.p_nodeCaretAt.p_scdTop)
                   Assert.InRange(iTop, 0, tree.ClientSize.Height)
                   Dim iSaid As Integer = 0
                   AnswerWindow("Not found.", "OK", Sub(f) iSaid += 1)
                   Key(main, Keys.F3)
                   Assert.Equal("the Target 49:10", caret())
                   AnswerWindow("Find", "Find", Sub(f) CType(f, WFind).p_sText = "nowhere")
                   AnswerWindow("Not found.", "OK", Sub(f) iSaid += 1)
                   Click(main, "Edit", "Find")
                   Assert.Equal("the Target 49:10", caret())
                   Assert.Equal(2, iSaid)
               End Sub)
    End Sub
#End Region

#Region "View"
    <Fact>
    Public Sub AllwaysOnTopSetsTheWindowTopmostAndBack()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' The same menu item toggles TopMost on and off.
                   Click(main, "View", "Allways On Top")
                   Assert.True(main.TopMost)
                   Click(main, "View", "Allways On Top")
                   Assert.False(main.TopMost)
               End Sub)
    End Sub

    <Fact>
    Public Sub CtrlPlusAndCtrlMinusZoomTheTree()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   Dim tree As CTree = Ui.TreeOf(main)
                   Dim iHeight As Integer = tree.p_iBaseFontHeight
                   ' One Ctrl+Plus sets the net scale to 1 and enlarges the base font. Ctrl+Minus
                   ' then returns it to 0, and Zoom Out takes it to -1, smaller than the starting
                   ' font.
                   Key(main, Keys.Control Or Keys.Oemplus)
                   Assert.Equal(1, tree.p_iNetRelScale)
                   Assert.True(tree.p_iBaseFontHeight > iHeight)
                   Key(main, Keys.Control Or Keys.OemMinus)
                   Click(main, "View", "Zoom Out")
                   Assert.Equal(-1, tree.p_iNetRelScale)
                   Assert.True(tree.p_iBaseFontHeight < iHeight)
                   ' Scaled values convert back at any zoom.
                   Assert.Equal(100, WaspPad.general.RtoD(WaspPad.general.DtoR(100, -3), -3))
               End Sub)
    End Sub
#End Region

#Region "Help and Significant"
    <Fact>
    Public Sub ContentsIndexAndHelpWithItemsAskForTheHelpFile()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' The flags are reset before each click, so each assertion sees only the flag
                   ' set by that one help item.
                   RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = 0
                   Click(main, "Help", "Contents")
                   Assert.Equal(RegVerLib.Questionaire.FWaspPadFeatureFlags.HelpIndex, RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags)
                   RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = 0
                   Click(main, "Help", "Index")
                   Assert.Equal(RegVerLib.Questionaire.FWaspPadFeatureFlags.HelpIndex, RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags)
                   RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = 0
                   Click(main, "File", "Help with Files...")
                   Assert.Equal(RegVerLib.Questionaire.FWaspPadFeatureFlags.kuiDemandOnlineHelp, RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags)
               End Sub)
    End Sub

    <Fact>
    Public Sub ShowHelpItemsTogglesTheHelpItemsOfEveryMenuAndIsKept()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   Assert.True(HelpItemShown(main))
                   Click(main, "Help", "Show help items on every menu.")
                   Assert.False(HelpItemShown(main))
                   ' Hiding the items stores "No" under the settings key. Showing them again
                   ' leaves the key reading as the empty default. The setting survives closing and
                   ' restarting the window.
                   Assert.Equal("No", GetSetting("Promopad", "Help", "WantedInMenus", ""))
                   main.Close()
                   main = Ui.StartMain()
                   Assert.False(HelpItemShown(main))
                   Click(main, "Help", "Show help items on every menu.")
                   Assert.True(HelpItemShown(main))
                   Assert.Equal("", GetSetting("Promopad", "Help", "WantedInMenus", ""))
               End Sub)
    End Sub

    ''' <summary>Opens the File menu and tells whether its "Help with ..." item shows.</summary>
    Private Shared Function HelpItemShown(ByVal main As Main) As Boolean
        ' The first top-level menu is taken as the File menu. Available is read because it reports
        ' the item's own setting, whereas Visible also depends on whether the drop-down is on
        ' screen.
        Dim mnu As ToolStripMenuItem = main.Controls.OfType(Of MenuStrip)().First().Items.Cast(Of ToolStripMenuItem).First()
        mnu.ShowDropDown()
        Ui.Pump(50)
        Dim bShown As Boolean = mnu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "Help with Files...").Available
        mnu.HideDropDown()
        Return bShown
    End Function

    <Fact>
    Public Sub AboutOpensWAbout()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   Dim sVersion As String = Nothing
                   ' The version is read from the dialog before Close is clicked, while the form
                   ' is still open.
                   Ui.Answer(Sub(f)
                                 sVersion = CType(f, WAbout).p_sVersion
                                 Ui.FindControls(Of Button)(f).First(Function(b) b.Text = "Close").PerformClick()
                             End Sub)
                   Click(main, "Help", "About WaspPad.")
                   Assert.Equal("Version 1.0.1", sVersion)
               End Sub)
    End Sub

    <Fact>
    Public Sub SignificantItemsOpenTheirPagesOrFailQuietly()
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   ' Each of the four items is clicked in turn. The only check is that the window
                   ' is still alive, so a page that cannot be opened must not close or break the
                   ' main window.
                   For Each sItem As String In {"Bluefield Software - Home", "Bluefield products page.", "WaspPad", "BrabeVik"}
                       Click(main, "Significant", sItem)
                   Next
                   Assert.False(main.IsDisposed)
               End Sub)
    End Sub
#End Region
    <Fact>
    Public Sub ToolbarsFlowInRowsAsHighAsTheirTallestBarAndHiddenOnesTakeNoPlace()
        ' The bars are given fixed sizes with AutoSize turned off, so the layout depends only on
        ' these numbers and the window's width of 300.
        Dim wnd As New WaspPad.Cmds.WToolBarWindow With {.Width = 300}
        Dim Bar = Function(sId As String, w As Integer, h As Integer, sGroup As String) As WaspPad.Cmds.CToolBar
                      Dim tb As New WaspPad.Cmds.CToolBar(Nothing, ToolBarAppearance.Flat, Nothing, sId) With {.AutoSize = False, .Size = New Size(w, h)}
                      wnd.RegisterToolBar(tb, sGroup)
                      wnd.ShowToolBar(sId)
                      Return tb
                  End Function
        ' Only a group: the window is as high as the group's tallest member.
        Dim g As WaspPad.Cmds.CToolBar = Bar("g", 100, 25, "grp")
        wnd.ReformatToolbars()
        Assert.Equal(25, wnd.Height)
        Dim a As WaspPad.Cmds.CToolBar = Bar("a", 200, 40, "")
        Dim b As WaspPad.Cmds.CToolBar = Bar("b", 150, 20, "")
        Dim c As WaspPad.Cmds.CToolBar = Bar("c", 150, 30, "")
        ' a is 200 wide, and b at 150 would need 350, more than 300, so b starts a new row at a's
        ' height of 40. c fits beside b, since 150 + 150 = 300.
        wnd.ReformatToolbars()
        ' b wraps below a; c goes beside b; the group wraps below the taller of b and c.
        Assert.Equal({0, 40, 40, 70}, {a.Top, b.Top, c.Top, g.Top})
        ' The group's row starts at 40 + max(20, 30) = 70, and the group is 25 high, so the window
        ' is 70 + 25 = 95 high.
        Assert.Equal(95, wnd.Height)
        wnd.HideToolBar("b")
        wnd.ReformatToolbars()
        ' With b hidden, c moves into b's place at the left of the second row.
        Assert.Equal({0, 40}, {c.Left, c.Top})
    End Sub
End Class
