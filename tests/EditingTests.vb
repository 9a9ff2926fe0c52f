Imports System.Drawing
Imports System.Reflection
Imports WaspPad
Imports WaspPad.Clip
Imports WaspPad.NodeView
Imports WaspPad.NoteTree
Imports WaspPad.Picture

''' <summary>
''' Writing notes as a user does: keys and mouse come from xdotool on the test display, commands
''' from the menus, drops through the tree's own drag handlers with the data a drag delivers.
''' </summary>
Public Class EditingTests

#Region "Helpers"
    ''' <summary>Starts Main on a text file of these lines (a leading tab makes a sub-note).</summary>
    Private Shared Function StartWith(ByVal ParamArray sLines() As String) As CTree
        ' Runs before the text file is written and Main is started; the second run of the
        ' saved-picture test calls it the same way before opening its own .ntp file.
        CMessageLoopKeys.Ensure()
        ' GetTempFileName creates an empty file under the bare name, so adding ".txt" gives a
        ' separate new path for the text, and the empty file stays behind.
        Dim sText As String = Path.GetTempFileName() & ".txt"
        ' The lines are joined with CRLF and no line break after the last, so the file holds
        ' exactly one line per argument. StartWith("a", vbTab & "b") writes "a", CRLF, then a tab
        ' and "b".
        File.WriteAllText(sText, String.Join(vbCrLf, sLines))
        ' The tree's context menu is one for the process; each Main fills it, and the program has one.
        WaspPad.Cmds.modToolStripManagement.g_contextmenustripTreeView.Items.Clear()
        ' Every test works on this one tree and reads its state back after each key, click or menu
        ' command.
        Return Ui.TreeOf(Ui.StartMain(sText))
    End Function

    ''' <summary>The document as text, notes joined by "|", sub-notes indented.</summary>
    Private Shared Function Doc(ByVal tree As CTree) As String
        ' The expected strings in the tests show that a sub-note comes back indented by three
        ' spaces, not by the tab given to StartWith. For example, StartWith("one", vbTab & "two")
        ' reads as "one|   two".
        Return tree.m_NoteSource.GetTextVersion().Replace(vbCrLf, "|")
    End Function

    ''' <summary>
    ''' Runs one xdotool command line and waits for it to exit. Ui.Pump(300) then gives the window
    ''' time to take the input before the caller asserts on the tree.
    ''' </summary>
    Private Shared Sub Xdo(ByVal sArgs As String)
        ' With UseShellExecute off, xdotool runs directly with sArgs as its arguments. WaitForExit
        ' blocks until every command in the line, including any sleeps, has finished.
        Process.Start(New ProcessStartInfo("xdotool", sArgs) With {.UseShellExecute = False}).WaitForExit()
        Ui.Pump(300)
    End Sub

    ''' <summary>
    ''' Presses keys one after the other, e.g. "End", "ctrl+v"; a modifier is held down while the
    ''' window takes the key (Mono reads modifiers when it processes the key).
    ''' </summary>
    Private Shared Sub Keys(ByVal ParamArray sKeys() As String)
        For Each sKey As String In sKeys
            ' "ctrl+shift+Tab" splits into ctrl, shift and Tab. "shift+Right Right" splits into
            ' only "shift" and "Right Right", because spaces are not split here.
            Dim sParts() As String = sKey.Split("+"c)
            ' Every part but the last is a modifier pressed in order. For a plain key such as
            ' "End", the upper bound is -1 and no modifier is pressed.
            For i As Integer = 0 To sParts.Length - 2
                Xdo("keydown " & sParts(i))
            Next
            ' The last part can hold several space-separated keys, and one xdotool key command
            ' sends them all while the modifiers stay down. "shift+Right Right" therefore extends
            ' the selection by two characters.
            Xdo("key " & sParts.Last())
            ' Modifiers are released in the reverse of the order they went down, so "ctrl+shift+x"
            ' ends with keyup shift and then keyup ctrl.
            For i As Integer = sParts.Length - 2 To 0 Step -1
                Xdo("keyup " & sParts(i))
            Next
        Next
    End Sub

    ''' <summary>Moves the mouse to pt of the tree, then does sThen there, with sModifier held.</summary>
    Private Shared Sub Mouse(ByVal tree As CTree, ByVal pt As Point, Optional ByVal sThen As String = "click 1", Optional ByVal sModifier As String = "")
        ' pt is in the tree's client coordinates, and xdotool moves the pointer in screen
        ' coordinates. Each caller therefore passes tree points such as AtBe or HandleOf.
        Dim scr As Point = tree.PointToScreen(pt)
        ' The modifier goes down in its own run before the move and the action, and comes up after
        ' both. Mouse(tree, p, "click 1", "shift") runs keydown shift, then "mousemove x y click
        ' 1", then keyup shift.
        If sModifier <> "" Then Xdo("keydown " & sModifier)
        ' sThen is added to the same xdotool run as the move, so the action happens at the new
        ' position. An empty sThen only moves the pointer.
        Xdo(String.Format("mousemove {0} {1} {2}", scr.X, scr.Y, sThen))
        If sModifier <> "" Then Xdo("keyup " & sModifier)
    End Sub

    ''' <summary>Drags with the left button from one point of the tree to another.</summary>
    Private Shared Sub Drag(ByVal tree As CTree, ByVal ptFrom As Point, ByVal ptTo As Point)
        ' Press, move and release are three separate runs, each followed by a pump. The tree
        ' therefore sees a mouse-move between button down and up. The midpoint uses integer
        ' division, so (10,5) to (41,5) passes through (25,5).
        Mouse(tree, ptFrom, "mousedown 1")
        Mouse(tree, New Point((ptFrom.X + ptTo.X) \ 2, (ptFrom.Y + ptTo.Y) \ 2), "")
        Mouse(tree, ptTo, "mouseup 1")
    End Sub

    ''' <summary>The middle of caret position be in node nd.</summary>
    Private Shared Function AtBe(ByVal nd As CNode, ByVal be As Integer) As Point
        ' The point is one pixel right of the caret rectangle's left edge, halfway down. A
        ' rectangle at (50,10) with height 16 gives (51,18), and a click there places the caret at
        ' position be.
        Dim r As Rectangle = nd.GetCaretRect(be)
        Return New Point(r.X + 1, r.Y + r.Height \ 2)
    End Function

    ''' <summary>A point on the node's handle, the column left of its text.</summary>
    Private Shared Function HandleOf(ByVal nd As CNode) As Point
        ' The node's data position is shifted by the tree's m_ptDataOffset, which goes negative
        ' when the view scrolls down. A node at (20,40) with offset (0,-30) gives (21,11).
        Return Point.Add(New Point(nd.p_scdLeft + 1, nd.p_scdTop + 1), New Size(nd.p_treeParent.m_ptDataOffset))
    End Function

    ''' <summary>The middle of the first block of nd showing a content of type t.</summary>
    Private Shared Function MidOf(ByVal nd As CNode, ByVal t As Type) As Point
        ' BeOf fills block through its ByRef parameter.
        Dim block As IBlock = Nothing
        ' BeOf finds the caret position just before the content, and GetScdFromBe turns that
        ' position into a point.
        Dim pt As Point = nd.GetScdFromBe(BeOf(nd, t, block))
        ' Half the block's width and height is added to reach its middle, plus the scroll offset
        ' as in HandleOf. A block at (30,4), 40 by 20, with offset (0,0), gives (50,14).
        Return Point.Add(pt, New Size(block.p_scWidth \ 2 + nd.p_treeParent.m_ptDataOffset.X, block.p_scHeight \ 2 + nd.p_treeParent.m_ptDataOffset.Y))
    End Function

    ''' <summary>
    ''' Inserts a picture at the caret as Insert, Picture does with the file chosen in its dialog
    ''' (Mono's file dialog is not answered reliably from a timer).
    ''' </summary>
    Private Shared Sub InsertPicture(ByVal tree As CTree)
        ' The 40 by 20 red bitmap stands in for a file, so the picture has a known, fixed source
        ' size.
        Dim bmp As New Bitmap(40, 20)
        Graphics.FromImage(bmp).Clear(Color.Red)
        ' The bitmap is written to the tree's m_TempStore. The value returned, together with the
        ' size from GetAppropriateImgSize, builds the picture content inserted at the selection.
        ' Only the file dialog is left out.
        tree.InsertContentAtSelectionWithRecord(New CContent_Picture(tree.GetAppropriateImgSize(bmp, 0), tree.m_TempStore.WriteImg(bmp)))
    End Sub

    ''' <summary>Inserts the link "site" to http://example.com/ at the caret by Insert, Web Link.</summary>
    Private Shared Sub InsertLink(ByVal tree As CTree)
        ' The answer is set up before Choose opens the dialog. It sets the link text and URL on
        ' the WLinkProperties form, then clicks the button whose text is "OK".
        Ui.Answer(Sub(f)
                      CType(f, WLinkProperties).p_sText = "site"
                      CType(f, WLinkProperties).p_sURL = "http://example.com/"
                      Ui.FindControls(Of Button)(f).First(Function(b) b.Text = "OK").PerformClick()
                  End Sub)
        ' The link goes in at the caret, so callers first place the caret, for example with End.
        Choose(tree, "Insert", "Web Link")
    End Sub

    ''' <summary>Caret position before the first content of type t in nd, and that block.</summary>
    Private Shared Function BeOf(ByVal nd As CNode, ByVal t As Type, Optional ByRef block As IBlock = Nothing) As Integer
        ' be adds up the exact lengths of the blocks before the match. With block lengths 4 and 1
        ' and the match third, the result is 5.
        Dim be As Integer = 0
        ' The loop variable is the ByRef parameter itself, so on return the caller holds the
        ' matching block. Only the blocks of nd(0) are searched.
        For Each block In nd(0)
            If t.IsInstanceOfType(block.p_contentBound) Then Return be
            be += block.p_exactLen
        Next
        ' If no block shows a content of type t, the call throws, and the test stops here.
        Throw New Exception("no " & t.Name)
    End Function

    ''' <summary>The item of a menu of Main, its drop-down shown.</summary>
    Private Shared Function MenuItem(ByVal tree As CTree, ByVal sMenu As String, ByVal sItem As String) As ToolStripItem
        ' The first MenuStrip on the tree's form is Main's menu bar.
        Dim menu As MenuStrip = tree.FindForm().Controls.OfType(Of MenuStrip)().First()
        ' The top-level menu is matched by its exact text, such as "Edit" or "Insert". First
        ' throws if there is none.
        Dim mnu As ToolStripMenuItem = menu.Items.Cast(Of ToolStripMenuItem).First(Function(i) i.Text = sMenu)
        ' The drop-down is shown and pumped so its items are laid out and have bounds on screen
        ' before ClickItem reads them.
        mnu.ShowDropDown()
        Ui.Pump(100)
        ' The item is matched by its exact text, such as "Web Link". The drop-down stays open for
        ' the caller.
        Return mnu.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = sItem)
    End Function

    ''' <summary>Clicks the item of a shown menu.</summary>
    Private Shared Sub ClickItem(ByVal item As ToolStripItem)
        ' Bounds are relative to the drop-down that owns the item, so the owner converts the
        ' item's middle to screen coordinates.
        Dim r As Rectangle = item.Bounds
        Dim scr As Point = item.Owner.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
        ' Move and click are two runs, each followed by a pump, so the item can react to the hover
        ' before the click.
        Xdo(String.Format("mousemove {0} {1}", scr.X, scr.Y))
        Xdo("click 1")
    End Sub

    ''' <summary>
    ''' Runs a command through the menu, the way a user would: the menu is opened, then the item is
    ''' clicked with the mouse.
    ''' </summary>
    Private Shared Sub Choose(ByVal tree As CTree, ByVal sMenu As String, ByVal sItem As String)
        ClickItem(MenuItem(tree, sMenu, sItem))
    End Sub

    Private Shared Function ContextItem(ByVal sItem As String) As ToolStripItem
        ' The context menu is shared by the process and is cleared in StartWith, so the items here
        ' are those of the current Main. First throws for unknown text.
        Return WaspPad.Cmds.modToolStripManagement.g_contextmenustripTreeView.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = sItem)
    End Function

    Private Shared Sub CallHandler(ByVal tree As CTree, ByVal sName As String, ByVal e As EventArgs)
        ' Calls a non-public instance method of CTree by name, passing e as its only argument.
        ' GetMethod returns Nothing for an unknown name, so a misspelt handler fails here.
        GetType(CTree).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tree, {e})
    End Sub

    Private Shared Function Contents(ByVal nd As CNode) As IEnumerable(Of IContent)
        ' The contents are read from the bound note through its indexer, whereas BeOf walks the
        ' node's blocks.
        Return nd.m_noteBoundTo(0)
    End Function

#End Region

#Region "Keyboard"
    ''' <summary>
    ''' The caret starts in the first note. End then puts it after "first", where "ab" is typed.
    ''' </summary>
    <Fact>
    Public Sub TypingEnterBackspaceAndDeleteEditAndSplitAndJoinNotes()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("first", "second")
                   Keys("End")
                   Xdo("type ab")
                   Assert.Equal("firstab|second", Doc(tree))
                   ' Left puts the caret between "a" and "b", so Return splits the note there.
                   ' BackSpace at the start of the new note "b" joins it back, and Delete at the
                   ' end of the note joins "second" onto it.
                   Keys("Left", "Return")
                   Assert.Equal("firsta|b|second", Doc(tree))
                   Keys("BackSpace")
                   Assert.Equal("firstab|second", Doc(tree))
                   Keys("End", "Delete")
                   Assert.Equal("firstabsecond", Doc(tree))
               End Sub)
        ' Deleting a selection across notes moves the bottom note's sub-notes up; undo puts them back in order.
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("ax", "by", "   b1", "   b2", "c")
                   ' Right puts the caret after "a". shift+Down extends the selection to after "b"
                   ' in "by", and Delete removes "x" and "b", joining the rest into "ay".
                   Keys("Right", "shift+Down", "Delete")
                   Assert.Equal("ay|   b1|   b2|c", Doc(tree))
                   Keys("ctrl+z")
                   Assert.Equal("ax|by|   b1|   b2|c", Doc(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub TabAndShiftTabIndentAndOutdent()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", "two")
                   ' Down moves to "two"; Tab makes it a sub-note of "one", and shift+Tab reverses
                   ' that.
                   Keys("Down", "Tab")
                   Assert.Equal("one|   two", Doc(tree))
                   Keys("shift+Tab")
                   Assert.Equal("one|two", Doc(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub ArrowsHomeEndAndPagesMoveTheCaretAndShiftSelects()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("abc", "def")
                   ' The offsets are counted in characters of "abc": Right gives 1, End gives 3.
                   Keys("Right")
                   Assert.Equal(1, tree.p_ceCaretOffset)
                   Keys("End")
                   Assert.Equal(3, tree.p_ceCaretOffset)
                   Keys("Down", "Home")
                   Assert.Equal("def", tree.p_nodeCaretAt.m_noteBoundTo.GetPlainTextCe())
                   Assert.Equal(0, tree.p_ceCaretOffset)
                   ' With only two notes, Page_Up reaches the first note and Page_Down the last.
                   Keys("Page_Up")
                   Assert.Equal("abc", tree.p_nodeCaretAt.m_noteBoundTo.GetPlainTextCe())
                   Keys("Page_Down")
                   Assert.Equal("def", tree.p_nodeCaretAt.m_noteBoundTo.GetPlainTextCe())
                   ' The caret is at 0 in "def", so shift with two Rights selects "de".
                   ' CopySelectionToSerializableObject returns it through its ByRef string.
                   Keys("shift+Right Right")
                   Dim sSelected As String = ""
                   tree.CopySelectionToSerializableObject(sSelected)
                   Assert.Equal("de", sSelected)
               End Sub)
    End Sub

    <Fact>
    Public Sub ReturnInAWindowTooNarrowForTheTextGivesTheNewNoteTheCaret()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", "two")
                   ' The form is only 60 wide. Fourteen ctrl+equal presses, sent as one xdotool
                   ' key command, leave the first note no face width, which the next line asserts.
                   tree.FindForm().Width = 60
                   Xdo("key " & String.Join(" ", Enumerable.Repeat("ctrl+equal", 14)))
                   Assert.True(tree.Nodes(0).GetFaceWidthFromCachedValues() <= 0)
                   ' With no room for text, Return after "one" still moves the caret to the new
                   ' empty note at index 1. Down then reaches "two", now at index 2.
                   Keys("End", "Return")
                   Assert.Same(tree.Nodes(1), tree.p_nodeCaretAt)
                   Assert.Equal(0, tree.Nodes(1).GetNumberOfLines())
                   Keys("Down")
                   Assert.Same(tree.Nodes(2), tree.p_nodeCaretAt)
               End Sub)
    End Sub
#End Region

#Region "Mouse"
    <Fact>
    Public Sub AClickPlacesTheCaretAndADragSelectsText()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("hello world", "two")
                   Dim nd As CNode = tree.Nodes(0)
                   ' A click at caret position 2 of "two" puts an insertion caret there without
                   ' selecting text.
                   Mouse(tree, AtBe(tree.Nodes(1), 2))
                   Assert.Same(tree.Nodes(1), tree.p_nodeCaretAt)
                   Assert.Equal(2, tree.p_ceCaretOffset)
                   Assert.Equal(CTree.ESelType.Insertion, tree.GetSelectionType())
                   ' In "hello world", positions 6 to 11 cover "world", so the drag selects
                   ' exactly that word.
                   Drag(tree, AtBe(nd, 6), AtBe(nd, 11))
                   Dim sSelected As String = ""
                   tree.CopySelectionToSerializableObject(sSelected)
                   Assert.Equal("world", sSelected)
               End Sub)
    End Sub

    <Fact>
    Public Sub AHandleClickSelectsTheNodeAndShiftOrCtrlExtendTheSelection()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("a", "b", "c", "d")
                   ' Bits writes each selection bit as "top-bottom", for example "0-0,2-3".
                   Dim Bits = Function() String.Join(",", tree.p_zNodeSelectionBits.Select(Function(b) b.m_indexTop & "-" & b.m_indexBottom))
                   ' A click on a handle selects the whole node and clears the caret.
                   Mouse(tree, HandleOf(tree.Nodes(0)))
                   Assert.Equal("0-0", Bits())
                   Assert.Null(tree.p_nodeCaretAt)
                   ' shift extends the selection from node 0 to node 2 in one bit.
                   Mouse(tree, HandleOf(tree.Nodes(2)), "click 1", "shift")
                   Assert.Equal("0-2", Bits())
                   ' ctrl on node 1, inside the bit, takes it out and splits the bit into 0-0 and
                   ' 2-2.
                   Mouse(tree, HandleOf(tree.Nodes(1)), "click 1", "ctrl")
                   Assert.Equal("0-0,2-2", Bits())
                   ' ctrl on node 3, just below 2-2, extends that bit to 2-3 rather than adding a
                   ' new one.
                   Mouse(tree, HandleOf(tree.Nodes(3)), "click 1", "ctrl")
                   Assert.Equal("0-0,2-3", Bits())
               End Sub)
    End Sub

    <Fact>
    Public Sub ACtrlPressOnTheHandleRightBelowTheSelectionJoinsItWhileTheButtonIsDown()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("a", "b", "c")
                   Dim Bits = Function() String.Join(",", tree.p_zNodeSelectionBits.Select(Function(b) b.m_indexTop & "-" & b.m_indexBottom))
                   Mouse(tree, HandleOf(tree.Nodes(0)))
                   ' Node 1 is right below the 0-0 bit, so the bit becomes 0-1 on button down.
                   ' Releasing without ctrl leaves it so.
                   Mouse(tree, HandleOf(tree.Nodes(1)), "mousedown 1", "ctrl")
                   Assert.Equal("0-1", Bits())
                   Mouse(tree, HandleOf(tree.Nodes(1)), "mouseup 1")
                   Assert.Equal("0-1", Bits())
               End Sub)
    End Sub

    <Fact>
    Public Sub RationalizingMergesABitLyingInsideTheOneBefore()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("a", "b", "c", "d")
                   ' The bits are set directly, without input. The bit 1-1 lies inside 0-3.
                   tree.SetNodesSelection(tree.Nodes, New ObjectModel.Collection(Of CNodeSelectiongBit) From {New CNodeSelectiongBit(0, 3), New CNodeSelectiongBit(1, 1)})
                   ' After rationalizing, only 0-3 is left.
                   tree.m_Selection.RationalizeNodeSelectionBits()
                   Assert.Equal("0-3", String.Join(",", tree.p_zNodeSelectionBits.Select(Function(b) b.m_indexTop & "-" & b.m_indexBottom)))
               End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnTheExpanderClosesAndOpensTheBranch()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("parent", vbTab & "child")
                   Dim nd As CNode = tree.Nodes(0)
                   ' The middle of the expander on the parent's first line is worked out once and
                   ' used for both clicks. The parent starts closed.
                   Dim r As Rectangle = nd.GetScsRectSmallExpander(0)
                   Dim pt As New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)
                   Assert.False(nd.p_bIsExpanded)
                   Mouse(tree, pt)
                   ' After the click the state is read from tree.Nodes(0) again, not from nd. When
                   ' open, the child is shown as the parent's first node.
                   Assert.True(tree.Nodes(0).p_bIsExpanded)
                   Assert.Equal("child", tree.Nodes(0).Nodes(0).m_noteBoundTo.GetPlainTextCe())
                   Mouse(tree, pt)
                   Assert.False(tree.Nodes(0).p_bIsExpanded)
               End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnACheckBoxTicksItAndUndoUnticksIt()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("task")
                   ' As the single check box found afterwards shows, ctrl+b inserts a check box
                   ' into "task".
                   Keys("ctrl+b")
                   ' Ticked finds the check box again on each call, so it reads the state after
                   ' each click or undo.
                   Dim Ticked = Function() Contents(tree.Nodes(0)).OfType(Of CContent_CheckBox).Single().m_bState
                   Mouse(tree, MidOf(tree.Nodes(0), GetType(CContent_CheckBox)))
                   Assert.True(Ticked())
                   Keys("ctrl+z")
                   Assert.False(Ticked())
               End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnAWebLinkOpensItInsteadOfPlacingTheCaret()
        ' Under Mono with no browser the start fails and is caught; the click is taken all the same.
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("see ")
                   Keys("End")
                   InsertLink(tree)
                   ' The caret offset after the link is inserted is kept. The click must leave it
                   ' unchanged, and the text must still read "see site".
                   Dim ce As Integer = tree.p_ceCaretOffset
                   Mouse(tree, MidOf(tree.Nodes(0), GetType(CContent_URL)))
                   Assert.Equal(ce, tree.p_ceCaretOffset)
                   Assert.Equal("see site", Doc(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub AClickOnAClipCopiesItsTextToTheClipboard()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("clip: ")
                   Keys("End")
                   ' The clipboard holds "hidden text" while Insert, Clip is answered with OK, and
                   ' the clip takes that text.
                   Clipboard.SetText("hidden text")
                   Ui.AnswerButton("OK")
                   Choose(tree, "Insert", "Clip")
                   ' The clipboard is overwritten with "other", so "hidden text" can only come
                   ' back through the click on the clip.
                   Clipboard.SetText("other")
                   Mouse(tree, MidOf(tree.Nodes(0), GetType(CContent_Clip)))
                   Assert.Equal("hidden text", Clipboard.GetText())
               End Sub)
    End Sub

    <Fact>
    Public Sub DraggingAPicturesRightEdgeResizesItAndUndoRestoresIt()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("pic")
                   InsertPicture(tree)
                   Dim block As IBlock = Nothing
                   ' Width searches for the picture block again on each call, since block is
                   ' refilled by BeOf. The width is read both after the drag and after the undo.
                   Dim Width = Function() As Integer
                                   BeOf(tree.Nodes(0), GetType(CContent_Picture), block)
                                   Return block.p_scWidth
                               End Function
                   Dim iWidth As Integer = Width()
                   ' The press is two pixels inside the picture's right edge. For a width of 40,
                   ' that is 18 pixels right of its middle.
                   Dim pt As Point = Point.Add(MidOf(tree.Nodes(0), GetType(CContent_Picture)), New Size(iWidth \ 2 - 2, 0))
                   Drag(tree, pt, Point.Add(pt, New Size(30, 0)))
                   ' The drag is 30 pixels right. The width is checked in a range of plus 20 to
                   ' plus 40 rather than exactly, and undo must give back the exact width.
                   Assert.InRange(Width(), iWidth + 20, iWidth + 40)
                   Keys("ctrl+z")
                   Assert.Equal(iWidth, Width())
               End Sub)
    End Sub

    <Fact>
    Public Sub ADoubleClickOnAPictureShowsItInItsOwnWindow()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("pic")
                   InsertPicture(tree)
                   Dim bShown As Boolean = False
                   ' The answer records whether the window that opens is a WPicture, then closes
                   ' it so the test can go on.
                   Ui.Answer(Sub(f)
                                 bShown = TypeOf f Is WPicture
                                 f.Close()
                             End Sub)
                   ' xdotool clicks twice with 80 ms between the clicks, close enough to count as
                   ' a double click. The pump afterwards waits for the window.
                   Mouse(tree, MidOf(tree.Nodes(0), GetType(CContent_Picture)), "click --repeat 2 --delay 80 1")
                   Ui.Pump(500)
                   Assert.True(bShown)
               End Sub)
    End Sub

    <Fact>
    Public Sub TheWheelScrolls()
        Ui.Run(Sub()
                   ' Eighty notes are more than the window shows, so there is room to scroll.
                   Dim tree As CTree = StartWith(Enumerable.Range(1, 80).Select(Function(i) "line " & i).ToArray())
                   ' In X, button 5 is the wheel turned down. Two steps at (100,100) must move the
                   ' data offset above zero, that is, negative.
                   Mouse(tree, New Point(100, 100), "click 5 click 5")
                   Assert.True(tree.m_ptDataOffset.Y < 0)
               End Sub)
    End Sub

    <Fact>
    Public Sub AfterScrollingAPointOnAnOpenParentsRowFindsTheParent()
        Ui.Run(Sub()
                   ' A parent with one child comes first, followed by eighty notes.
                   Dim tree As CTree = StartWith({"parent", vbTab & "child"}.Concat(Enumerable.Range(1, 80).Select(Function(i) "line " & i)).ToArray())
                   ' ctrl+Right opens the parent, so its child has a row of its own.
                   Keys("ctrl+Right")
                   Mouse(tree, New Point(100, 100), "click 5")
                   Dim nd As CNode = tree.Nodes(0)
                   Assert.True(tree.m_ptDataOffset.Y < -3)
                   ' After scrolling, points taken in data coordinates, without the scroll offset,
                   ' must still find the parent on its own row and the child on the child's row.
                   Assert.Same(nd, nd.GetNodeFromDataPt(New Point(nd.p_dFaceLeft + 2, nd.p_scdTop + 2)))
                   Assert.Same(nd.Nodes(0), nd.GetNodeFromDataPt(New Point(nd.p_dFaceLeft + 20, nd.Nodes(0).p_scdTop + 2)))
               End Sub)
    End Sub

#End Region

#Region "Clipboard"
    <Fact>
    Public Sub CtrlXCAndVCutCopyAndPasteTextInsideANote()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("hello world")
                   ' Six shifted Rights select "hello ", including the space. Cutting them leaves
                   ' "world" and puts "hello " on the clipboard as text.
                   Keys("shift+Right Right Right Right Right Right", "ctrl+x")
                   Assert.Equal("world", Doc(tree))
                   Assert.Equal("hello ", Clipboard.GetText())
                   Keys("End", "ctrl+v")
                   Assert.Equal("worldhello ", Doc(tree))
                   ' shift+Home selects all of "worldhello ", and pasting it at End doubles the
                   ' note.
                   Keys("shift+Home", "ctrl+c", "End", "ctrl+v")
                   Assert.Equal("worldhello worldhello ", Doc(tree))
                   ' A copy cut at both ends is open at both ends in the clipboard's note list.
                   Keys("Home", "Right", "shift+Right Right", "ctrl+c")
                   Dim nli As New CNoteListImg()
                   ' The copy is read back in the program's own format, the CSerializableBuffer on
                   ' the clipboard. It is read through a CReader over its bytes, with the tree's
                   ' m_TempStore.
                   Dim serbuf As CSerializableBuffer = Clipboard.GetDataObject().GetData(GetType(CSerializableBuffer))
                   nli.ReadFromBr_io(New WaspPad.general.CReader(New BinaryReader(New MemoryStream(serbuf.m_buffer)), Nothing, tree.m_TempStore))
                   Assert.Equal(EEndOpenness.Both, nli.m_zSubNotes.Single().m_EndOpenness)
               End Sub)
    End Sub

    <Fact>
    Public Sub WholeNotesWithSubNotesAndTheirContentsCopyAndPasteByTheEditMenu()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("top", vbTab & "sub ", "last")
                   ' ctrl+Right opens "top", so its sub-note can be clicked.
                   Keys("ctrl+Right")
                   ' Position 4 is the end of "sub ". A check box, a link, a clip and a picture
                   ' then go in there.
                   Mouse(tree, AtBe(tree.Nodes(0).Nodes(0), 4))
                   Keys("ctrl+b")
                   InsertLink(tree)
                   Clipboard.SetText("hidden")
                   Ui.AnswerButton("OK")
                   Choose(tree, "Insert", "Clip")
                   InsertPicture(tree)
                   ' The handle click selects "top" with its sub-note. Copy is then taken from the
                   ' Edit menu.
                   Mouse(tree, HandleOf(tree.Nodes(0)))
                   Choose(tree, "Edit", "Copy")
                   ' With "last" selected, the paste puts the copy after it as a third top note.
                   Mouse(tree, HandleOf(tree.Nodes(1)))
                   Choose(tree, "Edit", "Paste")
                   Assert.Equal(3, tree.Nodes.Count)
                   ' zc holds the contents of the pasted note's first sub-note. Each of the four
                   ' inserted contents must have arrived there.
                   Dim zc = tree.Nodes(2).m_noteBoundTo.Notes.Note(0)(0).ToList()
                   Assert.Equal("top", tree.Nodes(2).m_noteBoundTo.GetPlainTextCe())
                   Assert.Single(zc.OfType(Of CContent_CheckBox))
                   Assert.Equal("http://example.com/", zc.OfType(Of CContent_URL).Single().m_sURL)
                   Assert.Equal("hidden", zc.OfType(Of CContent_Clip).Single().m_sClip)
                   Assert.Single(zc.OfType(Of CContent_Picture))
               End Sub)
    End Sub

    <Fact>
    Public Sub CopyingANoteWithAStoredPictureLeavesTheDocumentFreeToSave()
        ' The path is made outside both runs, so the second run can open the file the first one
        ' saved.
        Dim sNtp As String = Path.GetTempFileName() & ".ntp"
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("pic")
                   InsertPicture(tree)
                   ' Quiet is passed as the volume, and SaveToFile must report success.
                   Assert.True(CType(tree.FindForm(), Main).SaveToFile(sNtp, SubStreams.EVolume.Quiet))
               End Sub)
        Ui.Run(Sub()
                   CMessageLoopKeys.Ensure()
                   ' Main is started directly on the saved .ntp file here, not through StartWith,
                   ' which writes a text file.
                   Dim main As Main = Ui.StartMain(sNtp)
                   Dim tree As CTree = Ui.TreeOf(main)
                   Mouse(tree, HandleOf(tree.Nodes(0)))
                   ' The note holds a stored picture. Copying and pasting it must give a second
                   ' note.
                   Keys("ctrl+c", "ctrl+v")
                   Assert.Equal(2, tree.Nodes.Count)
                   ' Saving opens the file unshared, as here (a failed save would wait on a message).
                   Using fs As New FileStream(sNtp, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                   End Using
                   ' ctrl+s must clear the changed flag, which shows that the document with the
                   ' copied picture was saved.
                   Keys("ctrl+s")
                   Assert.False(tree.m_RecordCenter.p_bChanged)
               End Sub)
    End Sub

    <Fact>
    Public Sub TextFromOtherProgramsPastesAsNotes()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("x")
                   Keys("End")
                   ' The text of another program is given as plain lines. The first line joins the
                   ' note at the caret, the tab line becomes a sub-note, and "c" becomes a note of
                   ' its own.
                   Clipboard.SetText("a" & vbCrLf & vbTab & "b" & vbCrLf & "c")
                   Keys("ctrl+v")
                   Assert.Equal("xa|   b|c", Doc(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub ARightClickOpensTheContextMenuOfEditAndNodeCommandsWhichCopyAndPaste()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", "two", vbTab & "a", vbTab & "b")
                   Mouse(tree, HandleOf(tree.Nodes(0)))
                   ' Button 3 is the right button, and the menu that opens offers a node command
                   ' as well as the edit commands.
                   Mouse(tree, AtBe(tree.Nodes(0), 1), "click 3")
                   Assert.True(WaspPad.Cmds.modToolStripManagement.g_contextmenustripTreeView.Visible)
                   Assert.True(ContextItem("Move Node Down").Visible)
                   ClickItem(ContextItem("Copy"))
                   Mouse(tree, HandleOf(tree.Nodes(1)))
                   Mouse(tree, AtBe(tree.Nodes(1), 1), "click 3")
                   ' With "two" selected, the pasted "one" goes in after all of "two" and its
                   ' sub-notes.
                   ClickItem(ContextItem("Paste"))
                   Assert.Equal("one|two|   a|   b|one", Doc(tree))
                   ' Pasted at a caret, the notes split "two"; its sub-notes go with the second part,
                   ' come back in order on undo and go with it again on redo.
                   Mouse(tree, AtBe(tree.Nodes(1), 1))
                   ' At position 1 of "two", the paste splits it into "t" and "wo", with the
                   ' pasted note between. The sub-notes "a" and "b" stay with "wo".
                   Keys("ctrl+v")
                   Dim sPasted As String = Doc(tree)
                   Assert.Equal("one|t|one|wo|   a|   b|one", sPasted)
                   Keys("ctrl+z")
                   Assert.Equal("one|two|   a|   b|one", Doc(tree))
                   Keys("ctrl+y")
                   Assert.Equal(sPasted, Doc(tree))
               End Sub)
    End Sub
#End Region

#Region "Drag and drop"
    <Fact>
    Public Sub DroppedTextBecomesNotesAndADroppedUrlALink()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("ab")
                   ' Drop builds drag arguments at the screen point of caret position be, with key
                   ' state 0, allowing copy or move. It calls the tree's enter, over and drop
                   ' handlers in that order. The over handler must set an effect, or the drop is
                   ' not tried.
                   Dim Drop = Sub(data As DataObject, be As Integer)
                                  Dim scr As Point = tree.PointToScreen(AtBe(tree.Nodes(0), be))
                                  Dim e As New DragEventArgs(data, 0, scr.X, scr.Y, DragDropEffects.Copy Or DragDropEffects.Move, DragDropEffects.None)
                                  CallHandler(tree, "OnDragEnter", e)
                                  CallHandler(tree, "OnDragOver", e)
                                  Assert.NotEqual(DragDropEffects.None, e.Effect)
                                  CallHandler(tree, "OnDragDrop", e)
                              End Sub
                   Dim dText As New DataObject()
                   ' Text is dropped at position 1 of "ab". Its two lines split the note around
                   ' the caret, giving "aone" and "twob".
                   dText.SetData("Text", "one" & vbCrLf & "two")
                   Drop(dText, 1)
                   Assert.Equal("aone|twob", Doc(tree))
                   Dim dUrl As New DataObject()
                   ' The URL is given as an ASCII stream ending in a zero byte, as a browser drag
                   ' delivers it, along with the same URL as text. The drop must turn it into a
                   ' single link.
                   dUrl.SetData("UniformResourceLocator", New MemoryStream(System.Text.Encoding.ASCII.GetBytes("http://example.com/" & Chr(0))))
                   dUrl.SetData("Text", "http://example.com/")
                   Drop(dUrl, 0)
                   Assert.Equal("http://example.com/", Contents(tree.Nodes(0)).OfType(Of CContent_URL).Single().m_sURL)
               End Sub)
    End Sub

    ''' <summary>Selects the note of ndFrom by its handle and drags it by the handle to ptTo.</summary>
    Private Shared Sub DragNote(ByVal tree As CTree, ByVal ndFrom As CNode, ByVal ptTo As Point)
        Mouse(tree, HandleOf(ndFrom))
        ' One xdotool run holds the button through the drag, which runs its own loop.
        Dim ptFrom As Point = tree.PointToScreen(HandleOf(ndFrom))
        ' ptTo is a tree point passed by value, so it is turned into screen coordinates in place.
        ptTo = tree.PointToScreen(ptTo)
        ' The process is not waited on, so the drag's loop can run while xdotool keeps the button
        ' down. Its sleeps add up to 0.9 seconds, and Ui.Pump(3000) covers them and the drop.
        Process.Start("xdotool", String.Format("mousemove {0} {1} mousedown 1 sleep 0.3 mousemove {2} {3} sleep 0.3 mousemove {4} {5} sleep 0.3 mouseup 1",
                                               ptFrom.X, ptFrom.Y, (ptFrom.X + ptTo.X) \ 2, (ptFrom.Y + ptTo.Y) \ 2, ptTo.X, ptTo.Y))
        Ui.Pump(3000)
    End Sub

    <Fact>
    Public Sub ASelectedNoteDraggedElsewhereMovesWithItsSubNotesInOneUndoStep()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("zero", "one", "two", vbTab & "sub")
                   ' "two" and its sub-note are dropped at position 4, the end of "zero".
                   DragNote(tree, tree.Nodes(2), AtBe(tree.Nodes(0), 4))
                   Dim sMoved As String = Doc(tree)
                   ' The expected result puts the moved branch after "zero", followed by an empty
                   ' note and then "one". One undo restores the order, and one redo moves it
                   ' again.
                   Assert.Equal("zero|two|   sub||one", sMoved)
                   Keys("ctrl+z")
                   Assert.Equal("zero|one|two|   sub", Doc(tree))
                   Keys("ctrl+y")
                   Assert.Equal(sMoved, Doc(tree))
               End Sub)
    End Sub

    <Fact>
    Public Sub ANoteDroppedOnItsOwnSubNoteStaysAsItWas()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", vbTab & "sub", "two")
                   ' The parent is opened first, so its sub-note has a row to drop onto.
                   Dim r As Rectangle = tree.Nodes(0).GetScsRectSmallExpander(0)
                   Mouse(tree, New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
                   ' The drop lands at position 2 of the parent's own sub-note, and the document
                   ' must not change.
                   DragNote(tree, tree.Nodes(0), AtBe(tree.Nodes(0).Nodes(0), 2))
                   Assert.Equal("one|   sub|two", Doc(tree))
               End Sub)
    End Sub
#End Region

#Region "Note and node lists"
    <Fact>
    Public Sub NotesAndNodesGiveTheirGlobalIndexFromTheFirstOn()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("a", "b", "c")
                   ' The indexes are counted from the first note and from the first node, giving
                   ' 0, 1 and 2 for three top notes.
                   Assert.Equal({0, 1, 2}, Enumerable.Range(0, 3).Select(Function(i) tree.m_NoteSource.Notes.Note(i).GetGlobalIndexSlowly()))
                   Assert.Equal({0, 1, 2}, Enumerable.Range(0, 3).Select(Function(i) tree.Nodes(i).GetGlobalIndexSlowly()))
               End Sub)
    End Sub

    <Fact>
    Public Sub InsertingANoteAtAValidIndexReportsSuccessAndPastTheEndRefusal()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("a", "b")
                   Dim note As New CNote(tree.m_NoteSource)
                   ' The note gets its minimum content before it is inserted, as a note of its
                   ' own.
                   note.EnsureMinimumContent()
                   Assert.True(tree.m_NoteSource.Notes.Insert(note, 1))
                   ' After the first insert there are three notes, so index 4 is past the end.
                   ' Insert reports False and nothing is added.
                   Assert.False(tree.m_NoteSource.Notes.Insert(New CNote(tree.m_NoteSource), 4))
                   Assert.Equal("a||b", Doc(tree))
               End Sub)
    End Sub
#End Region

#Region "Undo and redo"
    <Fact>
    Public Sub UndoAndRedoTakeBackAndRedoEachEditAndTheChangedFlagFollows()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", "two")
                   ' zDocs keeps the document before the edits and after each of the seven steps,
                   ' so zDocs(3) is the state after "x", Return and "y".
                   Dim zDocs As New List(Of String) From {Doc(tree)}
                   Keys("End")
                   For Each sKeys As String In {"x", "Return", "y", "Tab", "shift+Home ctrl+x", "ctrl+v", "ctrl+b"}
                       ' Each step is split at spaces into separate key strings. "shift+Home
                       ' ctrl+x" therefore selects first and then cuts.
                       Keys(sKeys.Split(" "c))
                       zDocs.Add(Doc(tree))
                   Next
                   Assert.True(tree.m_RecordCenter.p_bChanged)
                   ' Seven undos run from the last step back. Even steps are undone with ctrl+z
                   ' and odd ones from the Edit menu, so both ways are used.
                   For i As Integer = zDocs.Count - 1 To 1 Step -1
                       If i Mod 2 = 0 Then Keys("ctrl+z") Else Choose(tree, "Edit", "Undo")
                   Next
                   Assert.Equal(zDocs(0), Doc(tree))
                   ' Back at the state it was opened with, the document must count as unchanged.
                   Assert.False(tree.m_RecordCenter.p_bChanged)
                   ' Two redos by key and one by menu give back three steps, matching zDocs(3).
                   Keys("ctrl+y", "ctrl+y")
                   Choose(tree, "Edit", "Redo")
                   Assert.Equal(zDocs(3), Doc(tree))
                   Assert.True(tree.m_RecordCenter.p_bChanged)
               End Sub)
    End Sub

    <Fact>
    Public Sub TextSelectedWithoutACaretIsRecordedAsACaretAtItsEnd()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("hello", "world")
                   Dim nd As CNode = tree.Nodes(1)
                   ' The record selects positions 1 to 3 of "world" and carries no caret, so after
                   ' it is applied there is none.
                   Call New CSelectionRecord_Content(nd.GetEndPoint(1), nd.GetEndPoint(3), "", 0).Apply(tree)
                   Assert.Null(tree.p_nodeCaretAt)
                   ' Qualifying the current selection records a caret at the selection's end.
                   ' Position 3 in node 1 is therefore where the caret lands.
                   tree.MakeSelRecFromCurrentSelection_QualifyContentSelection().Apply(tree)
                   Assert.Same(nd, tree.p_nodeCaretAt)
                   Assert.Equal(3, tree.p_ceCaretOffset)
               End Sub)
    End Sub
#End Region

#Region "Command enabling"
    <Fact>
    Public Sub EditInsertAndNodeCommandsFollowTheFocusAndTheSelection()
        Ui.Run(Sub()
                   Dim tree As CTree = StartWith("one", "two")
                   ' Enabled opens the menu so the item's state is updated, closes the drop-down
                   ' again, and returns whether the item is enabled.
                   Dim Enabled = Function(sMenu As String, sItem As String) As Boolean
                                     Dim item As ToolStripItem = MenuItem(tree, sMenu, sItem)
                                     CType(item.Owner, ToolStripDropDown).Close()
                                     Return item.Enabled
                                 End Function
                   ' With only a caret and nothing selected, Copy is off while Insert, Check box
                   ' is on.
                   Assert.False(Enabled("Edit", "Copy"))
                   Assert.True(Enabled("Insert", "Check box"))
                   Keys("shift+End")
                   Assert.True(Enabled("Edit", "Copy"))
                   ' A node selection without a caret turns Check box off. The second node can
                   ' still move up.
                   Mouse(tree, HandleOf(tree.Nodes(1)))
                   Assert.False(Enabled("Insert", "Check box"))
                   Assert.True(Enabled("Node", "Move Node Up"))
                   ' The flag starts True, so the assertion also fails if the Find dialog is never
                   ' answered.
                   Dim bEditInDialog As Boolean = True
                   Ui.Answer(Sub(f)
                                 bEditInDialog = tree.p_cmEdit.p_bEnabled
                                 f.Close()
                             End Sub)
                   Choose(tree, "Edit", "Find")
                   ' While the Find dialog is open the tree's edit command is disabled. Once the
                   ' dialog closes, it is enabled again.
                   Assert.False(bEditInDialog)
                   Assert.True(tree.p_cmEdit.p_bEnabled)
               End Sub)
    End Sub
#End Region
End Class
