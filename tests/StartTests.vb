Imports WaspPad
Imports WaspPad.NoteTree

Public Class StartTests
    <Fact>
    Public Sub MainShowsItsMenusCommandsAndTheSystemDocument()
        ' Ui.Run runs the body on the single STA test thread, disposes every form still open
        ' afterwards and rethrows any failure here, so asserts inside the lambda fail the test.
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain()
                   Dim menu As MenuStrip = main.Controls.OfType(Of MenuStrip)().First()
                   ' The order is checked exactly, and the lookups below depend on it: index 0 is
                   ' File, 1 is Edit and 4 is Node.
                   Assert.Equal({"File", "Edit", "View", "Insert", "Node", "Help", "Debug", "Significant"},
                                menu.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray())
                   Dim fileItems = CType(menu.Items(0), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text)
                   Assert.Contains("New", fileItems)
                   Assert.Contains("Quit", fileItems)
                   Dim editItems = CType(menu.Items(1), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text)
                   Assert.Contains("Undo", editItems)
                   Assert.Contains("Paste", editItems)
                   Assert.Contains("Sort List - up", CType(menu.Items(4), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem).Select(Function(i) i.Text))
                   Assert.Equal("WaspPad System Document.", main.Text)
                   ' p_sDefaultFilePath may hold backslashes, so they are turned into slashes
                   ' before File.Exists checks the path.
                   Assert.True(File.Exists(main.p_sDefaultFilePath.Replace("\", "/")))
                   Assert.Equal(1, Ui.TreeOf(main).Nodes.Count)
                   ' Quit is sent as the File menu's ECmdsFile value. Pump then lets the window
                   ' handle the close before IsDisposed is checked.
                   main.DoCommand_Val("File", CInt(ECmdsFile.Quit), Nothing)
                   Ui.Pump()
                   Assert.True(main.IsDisposed)
               End Sub)
    End Sub

    <Fact>
    Public Sub MainShowsTheFileNamedOnTheCommandLine()
        ' GetTempFileName creates an empty file, but appending ".txt" gives a different name,
        ' which WriteAllText creates.
        Dim sText As String = Path.GetTempFileName() & ".txt"
        File.WriteAllText(sText, "first" & vbCrLf & "second" & vbCrLf)
        Ui.Run(Sub()
                   Dim main As Main = Ui.StartMain(sText)
                   Dim tree = Ui.TreeOf(main)
                   ' Two text lines give two nodes. The trailing CrLf adds no third node and does
                   ' not come back from GetTextVersion.
                   Assert.Equal(2, tree.Nodes.Count)
                   Assert.Equal("first" & vbCrLf & "second", tree.m_NoteSource.GetTextVersion())
                   Assert.EndsWith(Path.GetFileName(sText), main.Text)
               End Sub)
    End Sub
End Class
