' A notes outliner's main form: it builds the menus from command managers, hosts a CTree view of
' the current CNoteBook, and handles loading, saving, printing and the recent-file list. Menu
' commands reach the form through DoCommand_Val, which dispatches on the manager id and command
' id, then checks the tree and calls ReviewCmdEnabling to recompute every File, Records and View
' command state. The open document is tracked by m_NoteBook together with m_sLoadedFileId, and
' p_LoadStatus derives None, Unsaved, DefaultFile or NameDocument from the pair. The paths that
' replace a document start with EnsureSavedtoUsersSatisfaction and end in SetNoteBook, through
' LoadFile or SetNewFile. The registry keeps the recent files, print settings, system-document
' settings and usage counters between runs.
Imports Microsoft.Win32
Imports RegVerLib
Imports RegVerLib.Questionaire
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.ComponentModel
Imports WaspPad.NoteTree
Imports WaspPad.NodeView
Imports WaspPad.general
Imports WaspPad.central
Imports WaspPad.management
Imports WaspPad.Cmds
Imports SubStreams

Partial Friend Class Main
    Inherits System.Windows.Forms.Form
    Implements ICmdHandler

    ''' <summary>
    ''' The outline view that shows and edits m_NoteBook. It is created in the constructor only
    ''' after the command repository and the temp store exist, because both are passed to it.
    ''' </summary>
    Private WithEvents c_tree As CTree
    ''' <summary>
    ''' The document being edited. Nothing means there is no document, and p_LoadStatus then reports
    ''' None whatever m_sLoadedFileId holds. SetNoteBook sets it and Unload clears it.
    ''' </summary>
    Private m_NoteBook As CNoteBook
    ''' <summary>
    ''' Created with the form, then laid out and filled in the constructor, where each top-level
    ''' item gets a CMenuStrip drop-down that the command repository populates.
    ''' </summary>
    Private WithEvents MainMenu1 As New System.Windows.Forms.MenuStrip
    ''' <summary>
    ''' Passed to CCmdManager_Repository in the constructor, right after InitializeComponent.
    ''' </summary>
    Friend WithEvents c_toolbar As WToolBarWindow

#Region " Command Implementations"
    '----------------------------------------------------------------------------------------------------------------
#Region "             File Commands"
    '----------------------------------------------------------------------------------------------------------------

#Region "                Page and print setup"
    '----------------------------------------------------------------------------------------------------------------
    Private Function ShowPageSetup() As System.Windows.Forms.DialogResult
        ' The dialog works on its own copies of the two print flags. They are written back only on
        ' OK, so Cancel leaves the earlier choices in force for the next print or preview.
        Dim pd As New WPrintOptions(Me)
        pd.p_bOnlyVisibleNodes = m_bPrintOption_ShowOnlyVisibleNodes
        pd.p_bShowExpanders = m_bPrintOption_ShowExpanders
        Dim result As DialogResult = pd.ShowDialog(Me)
        If result = Windows.Forms.DialogResult.OK Then
            m_bPrintOption_ShowOnlyVisibleNodes = pd.p_bOnlyVisibleNodes
            m_bPrintOption_ShowExpanders = pd.p_bShowExpanders
        End If
        Return result
    End Function
    ''' <summary>
    ''' Runs page setup on its own. Unlike Cmd_Print, it does not write the result to the registry.
    ''' </summary>
    Private Sub Cmd_PageSetup()
        ShowPageSetup()
    End Sub
    ''' <summary>
    ''' Writes the shared m_PageSettings with SaveSetting, which keeps values under the current
    ''' user's Visual Basic program-settings area. Margins are saved as PageSettings holds them, in
    ''' hundredths of an inch. Paper size and source are saved by RawKind so they can later be
    ''' matched against whatever printer is current.
    ''' </summary>
    Public Sub SavePageAndPrintSettingsToRegistry()
        SaveSetting("Promopad", "General", "Print_Margin_Top", Me.m_PageSettings.Margins.Top.ToString)
        SaveSetting("Promopad", "General", "Print_Margin_Left", Me.m_PageSettings.Margins.Left.ToString)
        SaveSetting("Promopad", "General", "Print_Margin_Bottom", Me.m_PageSettings.Margins.Bottom.ToString)
        SaveSetting("Promopad", "General", "Print_Margin_Right", Me.m_PageSettings.Margins.Right.ToString)
        SaveSetting("Promopad", "General", "Print_PaperKind", Me.m_PageSettings.PaperSize.RawKind.ToString)
        SaveSetting("Promopad", "General", "Print_PaperSource", Me.m_PageSettings.PaperSource.RawKind.ToString)
        ' Landscape is saved either as "true" or as an empty string. The reader treats any value
        ' other than "true" as portrait.
        Dim sLandScape As String = ""
        If Me.m_PageSettings.Landscape Then
            sLandScape = "true"
        End If
        SaveSetting("Promopad", "General", "Print_Landscape", sLandScape)
    End Sub
    ''' <summary>
    ''' Reads back what SavePageAndPrintSettingsToRegistry stored, once it stored anything. Paper
    ''' size and source are the printer's of the stored RawKind, and stay as they are when none is
    ''' or when the kind is Custom, which many of a printer's sizes (or sources) share.
    ''' </summary>
    Private Sub ReadPageSettingsFromRegistry()
        Dim sMarginTop As String = GetSetting("Promopad", "General", k_sRegKey_Print_Margin_Top)
        ' An empty top margin is taken to mean nothing was ever saved, so the current printer's
        ' defaults stay untouched.
        If sMarginTop = "" Then Exit Sub
        ' Printing.Margins takes left, right, top and bottom in that order, which is why the
        ' values are not read in the order they were saved.
        Me.m_PageSettings.Margins = New Printing.Margins(CInt(GetSetting("Promopad", "General", k_sRegKey_Print_Margin_Left)), _
            CInt(GetSetting("Promopad", "General", k_sRegKey_Print_Margin_Right)), _
            CInt(sMarginTop), _
            CInt(GetSetting("Promopad", "General", k_sRegKey_Print_Margin_Bottom)))
        Dim sPaperKind As String = GetSetting("Promopad", "General", k_sRegKey_Print_PaperKind)
        ' The loop keeps going after a hit, so when several sizes share the stored RawKind, the
        ' last match in the printer's list wins.
        For Each size As Printing.PaperSize In Me.m_PageSettings.PrinterSettings.PaperSizes
            If size.RawKind.ToString = sPaperKind AndAlso size.RawKind <> Printing.PaperKind.Custom Then Me.m_PageSettings.PaperSize = size
        Next
        Dim sPaperSource As String = GetSetting("Promopad", "General", k_sRegKey_Print_PaperSource)
        For Each source As Printing.PaperSource In Me.m_PageSettings.PrinterSettings.PaperSources
            If source.RawKind.ToString = sPaperSource AndAlso source.RawKind <> Printing.PaperSourceKind.Custom Then Me.m_PageSettings.PaperSource = source
        Next
        ' Only the exact text "true" turns landscape on, which matches what
        ' SavePageAndPrintSettingsToRegistry writes.
        Me.m_PageSettings.Landscape = GetSetting("Promopad", "General", k_sRegKey_Print_Landscape) = "true"
    End Sub

    ''' <summary>
    ''' Packages the two print flags for CPrinter. The dialog's show-expanders flag is inverted into
    ''' the hide option, so ShowExpanders False gives m_bHideExpanders True.
    ''' </summary>
    Public Function GetPrintOptions() As CPrintOptions
        Dim options As New CPrintOptions
        options.m_bOnlyVisibleNodes = m_bPrintOption_ShowOnlyVisibleNodes
        options.m_bHideExpanders = Not (m_bPrintOption_ShowExpanders)
        Return options
    End Function
#End Region

#Region "                Print menu items"
    '----------------------------------------------------------------------------------------------------------------
    Private Sub Cmd_PrintPreview()
        ' Preview goes through page setup first, and cancelling that dialog cancels the preview.
        If ShowPageSetup() = Windows.Forms.DialogResult.OK Then
            Dim print As Printing.PrintDocument
            Dim preview As New PrintPreviewDialog
            print = New Printing.PrintDocument()

            ' The document uses m_PageSettings itself, so the preview lays out the margins, paper
            ' and orientation chosen in the form.
            print.DefaultPageSettings = m_PageSettings
            ' CPrinter receives the document, the tree and the current options; the local variable
            ' is not used again in this method.
            Dim printer As New CPrinter(print, Me.c_tree, GetPrintOptions())
            preview.Document = print
            ' An error while the preview renders is reported as a printer problem, and the form
            ' stays usable afterwards.
            Try
                preview.ShowDialog(Me)
            Catch ex As Exception
                MsgBox("Check your printer is turned on and connected.", MsgBoxStyle.OkOnly, "There was an error during printing")
            End Try
        End If
    End Sub
    Private Function ShowPrinterSelection() As System.Windows.Forms.DialogResult
        ' Restricts the dialog to whole-document printing. Sharing the PrinterSettings
        ' instance with m_PageSettings means the chosen printer is kept for later prints.
        Dim dlgSettings As New PrintDialog
        dlgSettings.AllowCurrentPage = False
        dlgSettings.AllowPrintToFile = False
        dlgSettings.AllowSelection = False
        dlgSettings.AllowSomePages = False
        dlgSettings.PrinterSettings = m_PageSettings.PrinterSettings
        Return dlgSettings.ShowDialog(Me)
    End Function

    ''' <summary>
    ''' Printing needs both page setup and printer selection to be confirmed. Cancel in either
    ''' dialog stops before anything is recorded or sent.
    ''' </summary>
    Private Sub Cmd_Print()
        If ShowPageSetup() = Windows.Forms.DialogResult.OK Then
            If ShowPrinterSelection() = Windows.Forms.DialogResult.OK Then
                ' The print flag is ORed into the session flags, which OnClosing merges into the
                ' stored flags.
                g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.PrintNotes
                ' Settings are saved only once the user has committed to printing, so previews
                ' alone never change the stored defaults.
                SavePageAndPrintSettingsToRegistry()
                Dim print As New Printing.PrintDocument
                print.DefaultPageSettings = m_PageSettings
                ' The document's printer is the same PrinterSettings object that
                ' ShowPrinterSelection edited, so the printer picked in that dialog is the one
                ' that prints.
                print.PrinterSettings = m_PageSettings.PrinterSettings
                Dim cp As New CPrinter(print, Me.c_tree, GetPrintOptions())
                Try
                    print.Print()
                Catch ex As Exception
                    MsgBox("Check your printer is turned on and connected.", MsgBoxStyle.OkOnly, "There was an error during printing")
                End Try
            End If
        End If
    End Sub
#End Region

#End Region

#Region "             Debug commands"
    '------------------------------------------------------------------------------------------------------------
#End Region

#End Region '------------------------------------------------------------------------------------------------------------

    Public Sub AddStandardSublists(ByVal nParent As CNote)
        ' Builds a sample tree under nParent: A, then B with three children taken from aNames(1) to
        ' aNames(3), then C.
        Dim nFirst As New CNote(m_NoteBook)
        nFirst(0).Add(New CContent_Text("AAAAAA"))
        nParent.Notes.Add(nFirst)
        Dim nSecond As New CNote(m_NoteBook)
        nSecond(0).Add(New CContent_Text("BBBBBB"))
        nParent.Notes.Add(nSecond)
        Dim aNames(10) As String
        aNames(0) = "MMMMMM"
        aNames(1) = "NNNNNN"
        aNames(2) = "OOOOOO"
        aNames(3) = "PPPPPP"
        aNames(4) = "QQQQQQ"
        aNames(5) = "RRRRRR"
        Dim nSub As CNote
        Dim nThird As CNote
        For i As Integer = 1 To 3
            nSub = New CNote(m_NoteBook)
            nSub(0).Add(New CContent_Text(aNames(i)))
            nSecond.Notes.Add(nSub)
        Next
        nThird = New CNote(m_NoteBook)
        nThird(0).Add(New CContent_Text("CCCCCC"))
        nParent.Notes.Add(nThird)
    End Sub

    ''' <summary>
    ''' Builds the form in a fixed order. First the designer controls, then the command repository,
    ''' which needs c_toolbar, then the page settings that ReadPageSettingsFromRegistry fills. After
    ''' that come the menus, the managers and their strips, and last the tree, which needs the
    ''' repository and the temp store.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        m_registry.SetAppName("WaspPad")
        m_CmdManager_Repository = New CCmdManager_Repository(c_toolbar)
        ' A PageSettings over fresh PrinterSettings starts from the system default printer.
        ' ReadPageSettingsFromRegistry then overrides it with any saved values.
        m_PageSettings = New System.Drawing.Printing.PageSettings(New System.Drawing.Printing.PrinterSettings())
        ReadPageSettingsFromRegistry()

        MainMenu1.Location = New System.Drawing.Point(0, 0)
        MainMenu1.Name = "MainMenu1"
        MainMenu1.Size = New System.Drawing.Size(933, 24)
        MainMenu1.TabIndex = 0
        MainMenu1.Text = "MainMenu1"
        MainMenu1.Dock = DockStyle.Top

        ' Each top-level item gets its own CMenuStrip drop-down. Only the File strip is built with
        ' Managed visibility, and its recent-file items are the ones ReviewCmdEnabling hides with
        ' SetCmdMenuItemVisibility; the other strips are AllwaysVisible.
        Dim mnuFile As New CTSMenuItem("File", "File", EEmptyPolicy.Visible)
        mnuFile.DropDown = New CMenuStrip(ECmdItemVibility.Managed)
        Dim mnuEdit As New CTSMenuItem("Edit", "Edit", EEmptyPolicy.Visible)
        mnuEdit.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        Dim mnuView As New CTSMenuItem("View", "View", EEmptyPolicy.Visible)
        mnuView.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        Dim mnuInsert As New CTSMenuItem("Insert", "Insert", EEmptyPolicy.Visible)
        mnuInsert.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        Dim mnuNode As New CTSMenuItem("Insert", "Node", EEmptyPolicy.Visible)
        mnuNode.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        Dim mnuHelp As New CTSMenuItem("Help", "Help", EEmptyPolicy.Visible)
        mnuHelp.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        Dim mnuSponsor As New CTSMenuItem("Significant", "Significant", EEmptyPolicy.Visible)
        mnuSponsor.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        ' Right alignment puts this item at the far end of the menu bar.
        mnuSponsor.Alignment = ToolStripItemAlignment.Right
        mnuSponsor.Image = My.Resources.SignificantBird
        Dim mnuDebug As New CTSMenuItem(k_sMenuId_Debug, k_sMenuId_Debug, EEmptyPolicy.Visible)
        mnuDebug.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        MainMenu1.Items.Add(mnuFile)
        MainMenu1.Items.Add(mnuEdit)
        MainMenu1.Items.Add(mnuView)
        MainMenu1.Items.Add(mnuInsert)
        MainMenu1.Items.Add(mnuNode)
        MainMenu1.Items.Add(mnuHelp)
        MainMenu1.Items.Add(mnuDebug)
        MainMenu1.Items.Add(mnuSponsor)

        ' The managers must be registered before InitToolStrip can look them up by id to fill the
        ' strips.
        RegisterCmdManagers()
        m_CmdManager_Repository.InitToolStrip(mnuFile.m_sId, mnuFile.DropDown, Me)
        ' Records and Edit both fill the Edit drop-down, so Undo and Redo come first and the Edit
        ' commands follow them.
        m_CmdManager_Repository.InitToolStrip("Records", mnuEdit.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip("Edit", mnuEdit.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip("View", mnuView.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip("Insert", mnuInsert.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip("Selection", mnuNode.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip(mnuHelp.m_sId, mnuHelp.DropDown, Me)
        ' The tree's shared context menu is filled from the Edit and Selection managers, so those
        ' commands appear there as well as in the menu bar.
        m_CmdManager_Repository.InitToolStrip("Edit", modToolStripManagement.g_contextmenustripTreeView, Me)
        m_CmdManager_Repository.InitToolStrip("Selection", modToolStripManagement.g_contextmenustripTreeView, Me)
        m_CmdManager_Repository.InitToolStrip("Significant", mnuSponsor.DropDown, Me)
        m_CmdManager_Repository.InitToolStrip(k_sCmdMngrId_Debug, mnuDebug.DropDown, Me)

        ' A new, randomly named folder under the system temp directory holds this session's
        ' temporary data. MakeUniqueTemporaryFolder returns an empty string when it cannot create
        ' one.
        m_TempStore = New CTempStore(MakeUniqueTemporaryFolder())
        c_tree = New CTree(Nothing, m_RecordCenter, m_CmdManager_Repository, c_timerAutoScroll, m_registry, m_TempStore)

        ' Only these six managers are enabled here; Edit, Insert and Selection are not enabled in
        ' this constructor.
        m_CmdManager_Repository.EnableCmdManager("File", Me)
        m_CmdManager_Repository.EnableCmdManager("Records", Me)
        m_CmdManager_Repository.EnableCmdManager("View", Me)
        m_CmdManager_Repository.EnableCmdManager("Help", Me)
        m_CmdManager_Repository.EnableCmdManager("Significant", Me)
        m_CmdManager_Repository.EnableCmdManager(k_sCmdMngrId_Debug, Me)
        ' Every command of the Help, sponsor and debug managers starts enabled, because
        ' ReviewCmdEnabling only updates the File, Records and View managers.
        p_cmHelp.SetAllCmdEnableStates(True)
        p_cmSponsor.SetAllCmdEnableStates(True)
        p_cmDebug.SetAllCmdEnableStates(True)

        ' The Fill-docked tree is added before the Top-docked menu, so the menu is laid out first
        ' and the tree takes the remaining area.
        Me.Controls.Add(c_tree)
        c_tree.Dock = DockStyle.Fill
        Me.Controls.Add(MainMenu1)
    End Sub

    ''' <summary>
    ''' Defines every command the menus show, each with display text, an enum id, a command type and
    ''' an optional shortcut. The order of the calls is the order of the items in each menu, and
    ''' AddSeparator puts a divider at that point.
    ''' </summary>
    Public Sub RegisterCmdManagers()
        ' The File manager's ids come from ECmdsFile, and DoCommand_Val dispatches on the same
        ' values. It is registered under the group "Main".
        Dim cmFile As New CCmdManager(Nothing, "File", "File", GetType(ECmdsFile))
        cmFile.AddCommand("New", CInt(ECmdsFile.[New]), -1, ECmdType.Click, Keys.N Or Keys.Control, "")
        cmFile.AddCommand("Open...", CInt(ECmdsFile.[Open]), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddSeparator("")
        cmFile.AddCommand("Close", CInt(ECmdsFile.Close), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("Save", CInt(ECmdsFile.Save), -1, ECmdType.Click, Keys.S Or Keys.Control, "")
        cmFile.AddCommand("SaveAs...", CInt(ECmdsFile.SaveAs), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("Abandon Changes", CInt(ECmdsFile.AbandonChanges), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddSeparator("")
        cmFile.AddCommand("Page setup...", CInt(ECmdsFile.PrintOption_PageSetup), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("Print.", CInt(ECmdsFile.Print), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("Print preview...", CInt(ECmdsFile.PrintPreview), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddSeparator("")
        ' Ten blank slots for recently opened files. ReviewCmdEnabling later sets their text from
        ' m_aPrevCons and hides the slots beyond the current count.
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_1), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_2), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_3), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_4), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_5), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_6), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_7), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_8), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_9), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddCommand("", CInt(ECmdsFile.PrevCon_10), -1, ECmdType.Click, Keys.None, "")
        cmFile.AddSeparator("")
        cmFile.AddHelpMenuItem(modHelp.k_linkdescHelpLink_FileMenuItems, CInt(ECmdsFile.Help), "")
        cmFile.AddCommand("Quit", CInt(ECmdsFile.Quit), -1, ECmdType.Click, Keys.None, "")
        m_CmdManager_Repository.RegisterCmdManager(cmFile, "Main")

        Dim cmEdit As New CCmdManager(Nothing, "Edit", "Edit", GetType(ECmdsEdit))
        cmEdit.AddSeparator("")
        cmEdit.AddCommand("Cut", CInt(ECmdsEdit.Cut), -1, ECmdType.Click, Keys.X Or Keys.Control, "")
        cmEdit.AddCommand("Copy", CInt(ECmdsEdit.Copy), -1, ECmdType.Click, Keys.C Or Keys.Control, "")
        cmEdit.AddCommand("Paste", CInt(ECmdsEdit.Paste), -1, ECmdType.Click, Keys.V Or Keys.Control, "")
        cmEdit.AddSeparator("")
        cmEdit.AddCommand("Properties", CInt(ECmdsEdit.Properties), -1, ECmdType.Click, Keys.None, "")
        cmEdit.AddSeparator("")
        ' F4 and F3, without modifiers, are bound to Find and Find Next.
        cmEdit.AddCommand("Find", CInt(ECmdsEdit.Find), -1, ECmdType.Click, Keys.F4, "")
        cmEdit.AddCommand("FindNext", CInt(ECmdsEdit.FindNext), -1, ECmdType.Click, Keys.F3, "")
        m_CmdManager_Repository.RegisterCmdManager(cmEdit, "EDIT")

        Dim cmView As New CCmdManager(Nothing, "View", "View", GetType(ECmdsView))
        ' Toggle commands keep a checked state in their manager, and Cmd_AllwaysOnTop reads that
        ' state back through p_cmView.
        cmView.AddCommand("Allways On Top", CInt(ECmdsView.AllwaysOnTop), -1, ECmdType.Toggle, Keys.None, "")
        ' Ctrl with plus or minus zooms the tree one step either way; see Cmd_Zoom.
        cmView.AddCommand("Zoom In", CInt(ECmdsView.ZoomIn), -1, ECmdType.Toggle, Keys.Oemplus Or Keys.Control, "")
        cmView.AddCommand("Zoom Out", CInt(ECmdsView.ZoomOut), -1, ECmdType.Toggle, Keys.OemMinus Or Keys.Control, "")
        m_CmdManager_Repository.RegisterCmdManager(cmView, "View")

        Dim cmRecords As New CCmdManager(Nothing, "Records", "Records", GetType(ECmdsEdit))
        cmRecords.AddCommand("Undo", CInt(ECmdsRecords.Undo), -1, ECmdType.Click, Keys.Z Or Keys.Control, "")
        cmRecords.AddCommand("Redo", CInt(ECmdsRecords.Redo), -1, ECmdType.Click, Keys.Y Or Keys.Control, "")
        m_CmdManager_Repository.RegisterCmdManager(cmRecords, "RECORDS")

        Dim cmSelection As New CCmdManager(Nothing, "Selection", "Selection", GetType(ECmdsFile))
        cmSelection.AddCommand("Delete Node", CInt(ECmdsSelection.DeleteNodes), -1, ECmdType.Click, Keys.None, "")
        cmSelection.AddSeparator("")
        cmSelection.AddCommand("Indent Node - tab", CInt(ECmdsSelection.Indent), -1, ECmdType.Click, Keys.None, "")
        cmSelection.AddCommand("Outdent Node  - shift tab", CInt(ECmdsSelection.Outdent), -1, ECmdType.Click, Keys.None, "")
        cmSelection.AddSeparator("")
        cmSelection.AddCommand("Move Node Up", CInt(ECmdsSelection.MoveNodeUp), -1, ECmdType.Click, Keys.Up Or Keys.Control, "")
        cmSelection.AddCommand("Move Node Down", CInt(ECmdsSelection.MoveNodeDown), -1, ECmdType.Click, Keys.Down Or Keys.Control, "")
        cmSelection.AddSeparator("")
        ' Alt with minus or plus resizes the selected list's font, which leaves Ctrl with plus and
        ' minus for the view zoom.
        cmSelection.AddCommand("Shrink Font", CInt(ECmdsSelection.ShrinkList), -1, ECmdType.Click, Keys.OemMinus Or Keys.Alt, "")
        cmSelection.AddCommand("Enlarge Font", CInt(ECmdsSelection.EnlargeList), -1, ECmdType.Click, Keys.Oemplus Or Keys.Alt, "")
        cmSelection.AddSeparator("")
        cmSelection.AddCommand("Sort List - up", CInt(ECmdsSelection.SortSublistUp), -1, ECmdType.Click, Keys.None, "")
        cmSelection.AddCommand("Sort List - down", CInt(ECmdsSelection.SortSublistDown), -1, ECmdType.Click, Keys.None, "")
        cmSelection.AddSeparator("")
        ' Ctrl+F focuses on the selected node and Ctrl+Shift+F returns to the root. Ctrl+A is
        ' taken by Add Column.
        cmSelection.AddCommand("Focus On Node", CInt(ECmdsSelection.Focus), -1, ECmdType.Click, Keys.F Or Keys.Control, "")
        cmSelection.AddCommand("Unfocus", CInt(ECmdsSelection.FocusOnRoot), -1, ECmdType.Click, Keys.F Or Keys.Shift Or Keys.Control, "")
        cmSelection.AddCommand("Add Column", CInt(ECmdsSelection.AddColumn), -1, ECmdType.Click, Keys.A Or Keys.Control, "")
        m_CmdManager_Repository.RegisterCmdManager(cmSelection, "SELECTION")

        Dim cmInsert As New CCmdManager(Nothing, "Insert", "Insert", GetType(ECmdsFile))
        cmInsert.AddCommand("Check box", CInt(ECmdsInsert.Chckbox), -1, ECmdType.Click, Keys.B Or Keys.Control, "")
        cmInsert.AddCommand("Web Link", CInt(ECmdsInsert.URL), -1, ECmdType.Click, Keys.U Or Keys.Control, "")
        cmInsert.AddCommand("Picture", CInt(ECmdsInsert.Picture), -1, ECmdType.Click, Keys.P Or Keys.Control, "")
        cmInsert.AddCommand("Clip", CInt(ECmdsInsert.Clip), -1, ECmdType.Click, Keys.I Or Keys.Control, "")
        m_CmdManager_Repository.RegisterCmdManager(cmInsert, "INSERT")

        Dim cmHelp As New CCmdManager(Nothing, "Help", "Help", GetType(ECmdsHelp))
        cmHelp.AddCommand("Contents", CInt(ECmdsHelp.Contents), -1, ECmdType.Click, Keys.None, "")
        cmHelp.AddCommand("Index", CInt(ECmdsHelp.Index), -1, ECmdType.Click, Keys.None, "")
        Dim i As Integer
        Dim sIntroduction As String = "Introduction to"
        cmHelp.AddSeparator("")
        i = 0
        Dim sr As System.IO.StreamReader
        Dim sTitle As String = ""
        ' Each tutorial path adds one Help command whose text is the file's first line.
        ' GetListOfTutorials returns an empty collection, so this loop currently adds none.
        Dim tutorials As ObjectModel.Collection(Of String) = GetListOfTutorials()
        For Each sTutorial As String In tutorials
            ' A tutorial that cannot be opened is skipped, but i still advances, so command ids
            ' keep matching each path's position. For example, if the second of three paths fails,
            ' the other two get Tutorial+0 and Tutorial+2.
            Try
                sr = New System.IO.StreamReader(sTutorial)
            Catch ex As Exception
                sr = Nothing
            End Try
            If Not sr Is Nothing Then
                sTitle = sr.ReadLine()
                sr.Close()
                cmHelp.AddCommand(sTitle, CInt(ECmdsHelp.Tutorial) + i, -1, ECmdType.Click, Keys.None, "One Minute Tutorials")
            End If
            i += 1
        Next
        cmHelp.AddSeparator("")
        ' The toggle's starting state comes from the saved user preference, and Cmd_Help_MenuHelps
        ' writes changes back.
        cmHelp.AddCommand("Show help items on every menu.", CInt(ECmdsHelp.MenuHelps), -1, ECmdType.Toggle, Keys.None, "")
        cmHelp(CInt(ECmdsHelp.MenuHelps)) = modHelp.AreMenuHelpsWantedByUser()
        cmHelp.AddSeparator("")
        cmHelp.AddCommand("About WaspPad.", CInt(ECmdsHelp.AboutWasppad), -1, ECmdType.Click, Keys.None, "")
        m_CmdManager_Repository.RegisterCmdManager(cmHelp, "HELP")

        Dim cmSponsor As New CCmdManager(Nothing, "Significant", "Significant", GetType(ECmdsSponsor))
        cmSponsor.AddCommand("Bluefield Software - Home", CInt(ECmdsSponsor.SponsorHome), -1, ECmdType.Click, Keys.None, "")
        cmSponsor.AddCommand("Bluefield products page.", CInt(ECmdsSponsor.SponsorsProductsPage), -1, ECmdType.Click, Keys.None, "")
        cmSponsor.AddCommand("WaspPad", CInt(ECmdsSponsor.WaspPadHomePage), -1, ECmdType.Click, Keys.None, "")
        cmSponsor.AddCommand("BrabeVik", CInt(ECmdsSponsor.LordadorHomePage), -1, ECmdType.Click, Keys.None, "")
        m_CmdManager_Repository.RegisterCmdManager(cmSponsor, "OneWasp")

        Dim cmDebug As New CCmdManager(Nothing, k_sCmdMngrId_Debug, k_sCmdMngrId_Debug, GetType(ECmdsDebug))
        cmDebug.AddCommand("Reset registration", CInt(ECmdsDebug.ResetRegistration), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Reset new check", CInt(ECmdsDebug.ResetNewCheck), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Test uninstall", CInt(ECmdsDebug.TestUninstall), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Test start", CInt(ECmdsDebug.TestStart), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Clear news check date", CInt(ECmdsDebug.ClearNewsCheckDate), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Open temp folder", CInt(ECmdsDebug.OpenTempFolder), -1, ECmdType.Click, Keys.None, "")
        cmDebug.AddCommand("Open in old format", CInt(ECmdsDebug.OpenInOldFormat), -1, ECmdType.Click, Keys.None, "")
        m_CmdManager_Repository.RegisterCmdManager(cmDebug, "DEBUG")
    End Sub

    ''' <summary>
    ''' Opens a subkey directly under HKEY_CURRENT_USER, creating it if needed; the caller must
    ''' close the returned key. The recent-file list is kept there.
    ''' </summary>
    Friend Function GetGenericSettingRegistryKey() As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("PromopadGenericSettings")
    End Function

    ''' <summary>
    ''' Moves previous to the front of a one-based recent list in which slot 0 is unused, and drops
    ''' any earlier entry with the same signature so each file appears once. The removal loop copies
    ''' up to slot 10, so the array is expected to have slots 0 to 10. Example: with A, B, C and
    ''' count 3, adding B removes it (A, C, count 2), shifts right and puts B in slot 1, giving B,
    ''' A, C with count 3.
    ''' </summary>
    Public Sub ReviewListOfPrevious(ByVal previous As CPreviousConnection, ByVal aPrevious() As CPreviousConnection, ByRef iNumPreviousConnections As Integer)
        Dim bFound As Boolean
        Dim i As Integer
        Dim iLast As Integer = aPrevious.Length - 1
        bFound = False
        Dim prev As CPreviousConnection
        Dim j As Integer
        ' Entries are matched by p_sSignature. When nothing matches, the loop leaves i one past
        ' the count and bFound stays False.
        For i = 1 To iNumPreviousConnections
            prev = aPrevious(i)
            If prev.p_sSignature = previous.p_sSignature Then
                bFound = True
                Exit For
            End If
        Next
        If bFound Then
            For j = i To 9
                aPrevious(j) = aPrevious(j + 1)
            Next
            aPrevious(iLast) = Nothing
            iNumPreviousConnections -= 1
        End If
        ' Shifting right from the last slot discards whatever was in slot iLast, so a full list of
        ' ten drops its oldest entry when a new file arrives.
        For i = iLast To 2 Step -1
            aPrevious(i) = aPrevious(i - 1)
        Next
        aPrevious(1) = previous
        ' The count grows by one only while there is room, so it never exceeds iLast.
        If iNumPreviousConnections < iLast Then
            iNumPreviousConnections += 1
        End If
    End Sub

    ''' <summary>
    ''' Stores the recent list as one binary registry value: each entry is preceded by True, and
    ''' the list ends with a single False. GetPrevious reads the same layout, so the two must
    ''' change together.
    ''' </summary>
    Public Sub UpdatePrevious(ByVal previous As CPreviousConnection)
        ' The update starts from the list stored in the registry, not from m_aPrevCons. Callers
        ' then reload m_aPrevCons with GetPrevious.
        Dim aPrevious(10) As CPreviousConnection
        Dim aByte() As Byte
        Dim bw As System.IO.BinaryWriter
        Dim iNum As Integer = 0
        GetPrevious(aPrevious, iNum)
        ReviewListOfPrevious(previous, aPrevious, iNum)
        Dim ms As New System.IO.MemoryStream()
        bw = New System.IO.BinaryWriter(ms)
        Dim reg As RegistryKey
        For i As Integer = 1 To iNum
            bw.Write(True)
            aPrevious(i).WriteToBw_io(bw)
        Next
        bw.Write(False)
        ms.Position = 0
        ' The array is sized Length+1, which leaves one zero byte after the closing False.
        ' GetPrevious stops at the False and never reads that byte.
        aByte = New Byte(CInt(ms.Length)) {}
        ms.Read(aByte, 0, CInt(ms.Length))
        reg = GetGenericSettingRegistryKey()
        If Not reg Is Nothing Then
            ' Stored as a binary value under the generic settings key, the same value GetPrevious
            ' reads.
            reg.SetValue("PreviousConnections", aByte, RegistryValueKind.Binary)
            reg.Close()
        End If
    End Sub

    Public Function GetListOfTutorials() As ObjectModel.Collection(Of String)
        Return New ObjectModel.Collection(Of String)
    End Function

    ''' <summary>
    ''' The first activation runs the startup instrumentation, once. m_FeedbackInstrumentation is
    ''' created here and used by OnClosing and Cmd_Debug_TestStart, so both depend on the form
    ''' having been activated.
    ''' </summary>
    Protected Overrides Sub OnActivated(ByVal e As EventArgs)
        MyBase.OnActivated(e)
        If Not m_bStartupAdminCompleted Then
            m_FeedbackInstrumentation = New CFeedbackInstrumentation(2, 1, "1.0.0")
            m_FeedbackInstrumentation.StartupInstrumentaion(Me, New WRegistration())
            m_bStartupAdminCompleted = True
        End If
    End Sub

    ''' <summary>
    ''' Picks the first document: a path given on the command line, otherwise the system document
    ''' when default-file mode is on. It then loads the recent list and sets command states. If
    ''' nothing loads here, OnLoad starts a new document.
    ''' </summary>
    Private Sub Main_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        g_RegVerLibReg.SetAppName("Promopad")
        Dim bLoaded As Boolean = False
        If My.Application.CommandLineArgs.Count > 0 Then
            Dim sArg As String = My.Application.CommandLineArgs(0)
            If sArg <> "" Then
                bLoaded = LoadFileAsDocument(sArg)
            End If
        End If
        ' p_bDefaultFileMode reads the registry on every access, and assigning it here also writes
        ' the value back.
        If Not bLoaded And p_bDefaultFileMode Then
            ' The system document is created once per user. The SystemFileCreated flag is written
            ' whatever the save returns, and a failed save turns default-file mode off.
            If Not m_registry.ReadSetting_bool(ERegValues.SystemFileCreated, False) Then
                Dim notebook As CNoteBook
                Dim sPath As String = p_sDefaultFilePath
                notebook = MakeNewMinimumNotebook()
                p_bDefaultFileMode = SaveNoteBookToFile(notebook, p_sDefaultFilePath, EVolume.Load)
                m_registry.WriteSetting(ERegValues.SystemFileCreated, True)
            End If
            ' The default file must exist on disk and the mode must still be on. Otherwise the
            ' mode is switched off for later runs.
            If IsDefaultFilePathValid() And p_bDefaultFileMode Then
                TryToEnsureDefaultFileLoaded()
            Else
                p_bDefaultFileMode = False
            End If
        End If
        ' The recent list is read after any loading, because LoadFileAsDocument may have changed
        ' it.
        GetPrevious(m_aPrevCons, m_iNumPreviousConnections)
        ReviewCmdEnabling()
    End Sub

    Private m_bPrintOption_ShowOnlyVisibleNodes As Boolean = False
    Private m_bPrintOption_ShowExpanders As Boolean = False

    Private m_FeedbackInstrumentation As CFeedbackInstrumentation
    ''' <summary>When true application has been activate at least once. 
    ''' False at least until startup administration has been taken care of.</summary>
    ''' <remarks></remarks>
    Private m_bStartupAdminCompleted As Boolean = False

#Region "            Main window - 'c_tree' Control hosting"
    '------------------------------------------------------------------------------------------------------------

#End Region

#Region "            Windows form designer support"
    '------------------------------------------------------------------------------------------------------------
    Private Sub c_CaretFlasher_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_CaretFlasher.Tick
        ' Forwards the caret blink to the tree, skipping ticks when no tree exists.
        If Not c_tree Is Nothing Then
            c_tree.ProcessTheCaretTick()
        End If
    End Sub

    ''' <summary>
    ''' Offers each dialog key to the command repository's shortcut table. A key it handles is
    ''' consumed by returning True; any other key returns False without going to the base
    ''' implementation.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        If Not Me.m_CmdManager_Repository Is Nothing Then
            If m_CmdManager_Repository.ProcessCmdKeys(keyData) Then
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies the same shortcut routing as ProcessDialogKey to command keys.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If Not Me.m_CmdManager_Repository Is Nothing Then
            If m_CmdManager_Repository.ProcessCmdKeys(keyData) Then
                Return True
            End If
            Return False
        End If
    End Function

    ''' <summary>
    ''' Bridges a CCmd from the command framework to the dispatcher that takes a manager id and a
    ''' command id, passing no context object.
    ''' </summary>
    Public Sub DoCommand_Val(ByVal cmd As CCmd) Implements ICmdHandler.DoCommand_Val
        DoCommand_Val(cmd.m_CmdManager.m_sID, cmd.m_idCmd, Nothing)
    End Sub

    ''' <summary>
    ''' Owns every command manager. It is set in the constructor, so the p_cm properties return
    ''' Nothing until then.
    ''' </summary>
    Private WithEvents m_CmdManager_Repository As CCmdManager_Repository

    ''' <summary>
    ''' Looks up a manager by its registered id, or returns Nothing while the repository does not
    ''' yet exist.
    ''' </summary>
    Public ReadOnly Property p_cmRecords() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("Records")
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_cmFile() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("File")
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_cmSponsor() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("Significant")
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Looks up the manager registered under the literal id "Debug".
    ''' </summary>
    Public ReadOnly Property p_cmDebug() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("Debug")
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_cmHelp() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("Help")
            End If
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_cmView() As CCmdManager
        Get
            If Not Me.m_CmdManager_Repository Is Nothing Then
                Return m_CmdManager_Repository.GetCmdManager("View")
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The state of the form's document; p_LoadStatus shows how each value is reached.
    ''' </summary>
    Public Enum EMainLoadStatus
        None
        Unsaved
        NameDocument
        DefaultFile
    End Enum

    ''' <summary>
    ''' Derives the state from m_NoteBook and m_sLoadedFileId. No notebook gives None whatever the
    ''' id. Otherwise an empty id is Unsaved, "~" is the system document, and any other id is a
    ''' named file's path.
    ''' </summary>
    Public ReadOnly Property p_LoadStatus() As EMainLoadStatus
        Get
            If Not Me.m_NoteBook Is Nothing Then
                If Me.m_sLoadedFileId = "" Then
                    Return EMainLoadStatus.Unsaved
                End If
                If Me.m_sLoadedFileId = "~" Then
                    Return EMainLoadStatus.DefaultFile
                End If
                Return EMainLoadStatus.NameDocument
            End If
            Return EMainLoadStatus.None
        End Get
    End Property

    ''' <summary>
    ''' True when a file stands behind the document, either the system document or a named file.
    ''' Save and Abandon Changes need this.
    ''' </summary>
    Public ReadOnly Property p_bLoadedWithDocFromDisk() As Boolean
        Get
            Return (Me.p_LoadStatus = EMainLoadStatus.DefaultFile) Or (Me.p_LoadStatus = EMainLoadStatus.NameDocument)
        End Get
    End Property

    '''REview the current stae and update the enabled or disabled and checked or not checked states
    'of all commands
    'Thus is the only place where state should be reviewd as a rule. 
    Public Sub ReviewCmdEnabling()
        ' Print, preview, page setup and zoom need a document of any kind, including an untitled
        ' one.
        Dim bDocIsLoaded As Boolean = Not (Me.p_LoadStatus = EMainLoadStatus.None)

        Dim cCm_FileMenu As CCmdManager = Me.p_cmFile
        If Not cCm_FileMenu Is Nothing Then
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.[New]), True)
            ' Save and Abandon Changes need a document, unsaved edits and a file to write to or
            ' reload from. An untitled document can only use Save As.
            Dim bEditedAndLoaded As Boolean = Not (Me.m_NoteBook Is Nothing) And _
            (Me.m_RecordCenter.p_bChanged) And _
            Me.p_bLoadedWithDocFromDisk
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.Save), bEditedAndLoaded)
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.SaveAs), Not (Me.m_NoteBook Is Nothing))
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.AbandonChanges), bEditedAndLoaded)
            ' Close is offered for untitled and named documents, but not for the system document.
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.Close), (Me.p_LoadStatus = EMainLoadStatus.Unsaved) Or (Me.p_LoadStatus = EMainLoadStatus.NameDocument))
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.[Open]), True)
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.Quit), True)
            Dim sText As String = ""
            ' Recent-file slots are addressed by the loop index i, from 1 to 10, both in p_cmd and
            ' in SetCmdEnableState. Slots up to the count show the stored signature; the rest are
            ' hidden.
            For i As Integer = 1 To 10
                If i <= Me.m_iNumPreviousConnections Then
                    cCm_FileMenu.p_cmd(i).m_text = Me.m_aPrevCons(i).p_sSignature
                    cCm_FileMenu.SetCmdEnableState(i, True)
                Else
                    cCm_FileMenu.SetCmdMenuItemVisibility(i, False)
                End If
            Next
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.Print), bDocIsLoaded)
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.PrintPreview), bDocIsLoaded)
            cCm_FileMenu.SetCmdEnableState(CInt(ECmdsFile.PrintOption_PageSetup), bDocIsLoaded)

        End If


        Dim cCm_Records As CCmdManager = Me.p_cmRecords
        If Not cCm_Records Is Nothing Then
            ' Undo and Redo follow the record center's availability flags.
            cCm_Records.SetCmdEnableState(CInt(ECmdsRecords.Undo), m_RecordCenter.p_bUndoAvailable)
            cCm_Records.SetCmdEnableState(CInt(ECmdsRecords.Redo), m_RecordCenter.p_bRedoAvailable)
        End If

        Dim cCm_View As CCmdManager = Me.p_cmView
        If Not cCm_View Is Nothing Then
            cCm_View.SetCmdEnableState(CInt(ECmdsView.AllwaysOnTop), True)
            cCm_View.SetCmdEnableState(CInt(ECmdsView.ZoomIn), bDocIsLoaded)
            cCm_View.SetCmdEnableState(CInt(ECmdsView.ZoomOut), bDocIsLoaded)
        End If
    End Sub

#End Region

#Region "        Load and save commands for CTree.xml old disk format file"
    '------------------------------------------------------------------------------------------------------------
#End Region

    Enum EFiletype
        NodeFile
        Text
    End Enum
    ''' <summary>
    ''' Tells GetAndQualifyFilepathType which type to assume for a path with no period at all.
    ''' </summary>
    Public Enum ETreatNoneAs
        NodeFile
        Txt
    End Enum
    Public Enum EFade
        Yes
        No
    End Enum
    ''' <summary>
    ''' Only a path ending in ".ntp", in any letter case, is a node file, and everything else is
    ''' text. The exception is a path with no period, which counts as a node file when TreatNoneAs
    ''' is NodeFile. For example, "notes" with NodeFile gives NodeFile, "notes.txt" gives Text, and
    ''' "C:\my.dir\notes" gives Text, because a period anywhere in the path counts.
    ''' </summary>
    Public Shared Function GetAndQualifyFilepathType(ByVal sFilePath As String, ByVal TreatNoneAs As ETreatNoneAs) As EFiletype
        'Check that the file extension to determine type, and qualify path extention if idicated by TreatNoneAs
        Dim eFiletype As EFiletype = EFiletype.Text
        Dim idxPeriod As Integer = sFilePath.LastIndexOf("."c)
        If idxPeriod < 0 Then
            'Either qualify the extension or accept as is based on sFilePath
            If TreatNoneAs = ETreatNoneAs.NodeFile Then
                ' sFilePath is passed ByVal, so the added extension changes only this local copy;
                ' the caller receives just the returned type.
                sFilePath &= ".ntp"
                eFiletype = EFiletype.NodeFile
            End If
        Else
            ' The length test needs more than four characters, so a bare ".ntp" is classed as
            ' text.
            If (sFilePath.Length > 4) AndAlso (sFilePath.Substring(sFilePath.Length - 4, 4).ToLower = ".ntp") Then
                eFiletype = EFiletype.NodeFile
            End If
        End If
        Return eFiletype
    End Function
    Public Shared Function SaveNoteBookToFile(ByVal notebook As CNoteBook, ByVal sFilePath As String, ByVal Volume As EVolume) As Boolean
        ' Node files go through the notebook's own writer; everything else is written as plain
        ' text from GetTextVersion. Returns False on any failure, including a null notebook,
        ' and shows message boxes only at EVolume.Load.
        Dim bResult As Boolean = False
        If Not notebook Is Nothing Then
            If Not notebook Is Nothing Then
                ' A path with no extension is saved as a node file here, while LoadFile reads such
                ' a path as text.
                Dim eFileType As EFiletype = GetAndQualifyFilepathType(sFilePath, ETreatNoneAs.NodeFile)
                If eFileType = EFiletype.NodeFile Then
                    ' The notebook writes itself, and its result becomes the return value.
                    bResult = notebook.WriteToFile(sFilePath)
                Else
                    Dim fileW As System.IO.StreamWriter = Nothing
                    Try
                        fileW = My.Computer.FileSystem.OpenTextFileWriter(sFilePath, False)
                    Catch ex As Exception
                        If Volume = EVolume.Load Then
                            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error saving '" & sFilePath & "'")
                        End If
                        fileW = Nothing
                    End Try
                    If Not fileW Is Nothing Then
                        Dim sTxt As String = notebook.GetTextVersion()
                        Try
                            ' Close runs even when Write fails, so the file is released.
                            Try
                                fileW.Write(sTxt)
                            Finally
                                fileW.Close()
                            End Try
                            bResult = True
                        Catch ex As Exception
                            If Volume = EVolume.Load Then
                                MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error saving '" & sFilePath & "'")
                            End If
                            fileW = Nothing
                        End Try
                    End If
                End If
            Else
                If Volume = EVolume.Load Then
                    MsgBox("No document loaded.", MsgBoxStyle.OkOnly, "Error saving '" & sFilePath & "'")
                End If
            End If
        End If


        Return bResult
    End Function
    ''' <summary>
    ''' Saves the current notebook. m_iNumDocsCreated gains one only when the path was empty and the
    ''' save still reported success.
    ''' </summary>
    Public Function SaveToFile(ByVal sFilePath As String, ByVal volume As EVolume) As Boolean
        Dim bWasEmpty As Boolean = (sFilePath = "")
        Dim bOk As Boolean = SaveNoteBookToFile(Me.m_NoteBook, sFilePath, volume)
        If bWasEmpty And bOk Then
            m_iNumDocsCreated += 1
        End If
        Return bOk
    End Function

    Public Enum EResult
        OK
        NotOk
        Cancel
    End Enum

    ''' <summary>Brings up a dialog prompting for a save as file location and saves the current note using that location.</summary>
    ''' <returns></returns>
    ''' <remarks>The location is entered as the new m_sLoadedFileId. the title of main
    ''' is changed to reflect the new file name.</remarks>
    Public Function SaveAs() As EResult
        Dim eResult As EResult = EResult.OK
        'cannot save a file if none is loaded and we don't want to leave the loaded name at none.
        If (Not Me.m_NoteBook Is Nothing) And (Me.p_LoadStatus <> EMainLoadStatus.None) Then
            'Figure out a default path
            'Default the current file location if possible
            Dim sPath As String = p_sLoadedFilePath
            'Null string replace it with registry path
            If sPath = "" Then
                ' For a document with no file behind it, the dialog starts in the last save
                ' folder, or else My Documents, with the suggested name MyFile.
                sPath = m_registry.ReadSetting_str(ERegValues.LastSavePath, "")
                If sPath = "" Then
                    'Revert to my documents if necissary
                    sPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                End If
                sPath &= "\MyFile"
            End If
            Dim dlg As New System.Windows.Forms.SaveFileDialog()
            dlg.FileName = sPath
            dlg.Title = "Save File as"
            ' DefaultExt adds ".ntp" when the user types a name without an extension.
            dlg.DefaultExt = "ntp"
            dlg.ValidateNames = True
            dlg.Filter = k_sNfeTxtAll_Filter
            Select Case dlg.ShowDialog(Me)
                Case Windows.Forms.DialogResult.OK
                    Dim sFilePath As String = dlg.FileName

                    ' A failed save returns at once, leaving the loaded id, title, change flag and
                    ' recent list as they were.
                    If Not SaveToFile(sFilePath, EVolume.Load) Then
                        Return EResult.NotOk
                    End If

                    ' Only the folder is remembered, so "C:\Notes\a.ntp" gives "C:\Notes". Without
                    ' a backslash past index 0, sPath keeps the path the dialog started from.
                    Dim idx As Integer = sFilePath.LastIndexOf("\"c)
                    If idx > 0 Then
                        sPath = sFilePath.Substring(0, idx)
                    End If
                    m_registry.WriteSetting(ERegValues.LastSavePath, sPath)
                    ' The document now counts as a named file, so p_LoadStatus becomes
                    ' NameDocument and Save writes to this path.
                    m_sLoadedFileId = sFilePath

                    ' Clearing the change flag disables Save and Abandon Changes at the next
                    ' ReviewCmdEnabling.
                    m_RecordCenter.ResetChangeFlag()
                    Me.Text = ShortenFilePath(sFilePath)

                    UpdatePrevious(New CPreviousConnection(sFilePath))
                    ' Re-reading from the registry keeps m_aPrevCons in the same order and
                    ' count that UpdatePrevious stored.
                    GetPrevious(Me.m_aPrevCons, Me.m_iNumPreviousConnections)
                Case Windows.Forms.DialogResult.Cancel
                    eResult = EResult.Cancel
                    'Do nothing, return will initiate abort
            End Select


        Else
            eResult = EResult.NotOk
        End If
        Return eResult
    End Function
    ''' <summary>
    ''' Menu wrapper for Save As; the EResult is not needed when the user starts it.
    ''' </summary>
    Public Sub Cmd_SaveAs()
        SaveAs()
    End Sub

    ''' <summary>
    ''' iPrevCon is a one-based slot in m_aPrevCons, produced by DoCommand_Val's mapping of
    ''' PrevCon_1 to PrevCon_10. An empty slot does nothing.
    ''' </summary>
    Private Sub Cmd_PreviousConnection(ByVal iPrevCon As Integer)
        Dim prevcon As CPreviousConnection = Me.m_aPrevCons(iPrevCon)
        If Not prevcon Is Nothing Then
            ' The user settles unsaved changes first; the current document is replaced only when
            ' the recent file loads.
            If EnsureSavedtoUsersSatisfaction() Then
                LoadFileAsDocument(prevcon.m_sPath)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Saves to the system document or the named file. For an untitled document nothing happens,
    ''' and ReviewCmdEnabling leaves Save disabled in that state.
    ''' </summary>
    Public Sub Cmd_Save()
        If Me.p_bLoadedWithDocFromDisk Then
            If SaveToFile(p_sLoadedFilePath, EVolume.Load) Then
                m_RecordCenter.ResetChangeFlag()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Drops the document without asking, empties the tree and clears undo history. m_sLoadedFileId
    ''' keeps its value, but with m_NoteBook gone p_LoadStatus reports None.
    ''' </summary>
    Public Sub Unload()
        m_NoteBook = Nothing
        c_tree.Unbind()
        m_RecordCenter.Clear()
    End Sub
    ''' <summary>
    ''' True means the document was dropped after the user had the chance to save it; False means it
    ''' stays loaded.
    ''' </summary>
    Public Function UnloadWithUserConsultation() As Boolean
        If EnsureSavedtoUsersSatisfaction() Then
            Me.Unload()
            Return True
        End If
        Return False
    End Function
    ''' <summary>Ensure that the currently displayed thing is saved. Note only is loaded if Loaded status <> none.</summary>
    ''' <returns>True= Unloaded false=user wants to keep it loaded</returns>
    ''' <remarks></remarks>
    Public Function EnsureSavedtoUsersSatisfaction() As Boolean
        Dim bUnloadNow As Boolean = False
        ' With no changes or no document there is nothing to ask, and the result is True.
        If m_RecordCenter.p_bChanged And (Me.p_LoadStatus <> EMainLoadStatus.None) Then
            Dim bSaveNow As Boolean = False
            ' The system document is saved without a prompt.
            If p_LoadStatus = EMainLoadStatus.DefaultFile Then
                bSaveNow = True
            Else
                'Check if user wants to save? if so save
                Dim sPrompt As String
                sPrompt = "Do you want to save '" & Me.GetTitleOfLoadedFile() & "' now?"

                ' Yes saves, No discards, and Cancel keeps the document and returns False.
                Select Case MsgBox(sPrompt, MsgBoxStyle.YesNoCancel, "There are unsaved changes.")
                    Case MsgBoxResult.Yes
                        bSaveNow = True
                    Case MsgBoxResult.No
                        bUnloadNow = True
                    Case MsgBoxResult.Cancel
                        bUnloadNow = False
                End Select
            End If

            If bSaveNow Then
                ' A document with a file saves straight to it. An untitled one goes through Save
                ' As, where cancelling the dialog also gives False.
                If p_bLoadedWithDocFromDisk Then
                    bUnloadNow = SaveToFile(Me.p_sLoadedFilePath(), EVolume.Load)
                Else
                    bUnloadNow = (SaveAs() = EResult.OK)
                End If
            End If
        Else
            bUnloadNow = True
        End If
        Return bUnloadNow
    End Function

    ''' <summary>
    ''' Gives the title used in prompts: a constant for the system, untitled and empty states, and
    ''' the shortened path for a named file.
    ''' </summary>
    Public Function GetTitleOfLoadedFile() As String
        Select Case Me.p_LoadStatus
            Case EMainLoadStatus.DefaultFile
                Return k_sWindowTitle_Default
            Case EMainLoadStatus.NameDocument
                Return ShortenFilePath(m_sLoadedFileId)
            Case EMainLoadStatus.None
                Return k_sWindowTitle_Empty
            Case EMainLoadStatus.Unsaved
                Return k_sWindowTitle_Unsaved
        End Select
        Return ""
    End Function
    ''' <summary>
    ''' Keeps only the last folder and the file name behind "...", so "C:\Work\Notes\a.ntp" becomes
    ''' "...\Notes\a.ntp". A path with one backslash, such as "C:\a.ntp", and a path with none come
    ''' back unchanged.
    ''' </summary>
    Public Shared Function ShortenFilePath(ByVal sFilePath As String) As String
        Dim sShortened As String
        Dim idxBackslash As Integer
        sShortened = sFilePath
        idxBackslash = sFilePath.LastIndexOf("\"c)
        If idxBackslash >= 0 Then
            Dim sSub As String = sFilePath.Substring(0, idxBackslash)
            idxBackslash = sSub.LastIndexOf("\"c)
        End If
        'Take out all folders up to last
        If idxBackslash >= 0 Then
            'Hide all folder structure except for the last one
            sShortened = "..." & sFilePath.Substring(idxBackslash)
        End If
        Return sShortened
    End Function

    ''' <summary>
    ''' Reads a node or text file into a new CNoteBook and installs it with SetNoteBook under
    ''' sWindowTitle. It leaves m_sLoadedFileId alone; callers set it after a success. Every error
    ''' ends in one message box and a False result.
    ''' </summary>
    Public Function LoadFile(ByVal sFilePath As String, ByVal sWindowTitle As String) As Boolean
        Dim sError As String = ""

        'Check that the file extension to determine type.
        Dim eFileType As EFiletype = GetAndQualifyFilepathType(sFilePath, ETreatNoneAs.Txt)

        'Find file type if possible

        Dim notebook As CNoteBook = Nothing

        Select Case eFileType
            Case EFiletype.NodeFile
                Dim MultiFile As SubStreams.CMultiStream
                ' Node files are multi-stream containers opened without sharing. The notebook
                ' lives in the substream named "Main", and a file without that substream is
                ' reported as not recognized.
                MultiFile = CMultiStream.OpenMultiStreamFile(sFilePath, FileMode.Open, EFileShare.ReadWrite_NoShare, sError)
                If sError = "" Then
                    Dim SubFile As CSubStream = MultiFile.OpenSubStream("Main", CMultiStream.ECreateIfDoesNotExist.No, sError)
                    If sError = "" And SubFile Is Nothing Then sError = "File format not recognized."
                    If sError = "" Then
                        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(SubFile)
                        notebook = New CNoteBook()
                        notebook.p_sMultiFile = sFilePath
                        ' The reader gets the session temp store, so content read from the file
                        ' can be placed there.
                        Dim reader As New CReader(br, Nothing, Me.m_TempStore)
                        Try
                            ' Only IOException becomes an error message; other exceptions from the
                            ' reader are not caught here.
                            notebook.InitFromBr_io(reader)
                        Catch ex As System.IO.IOException
                            sError = ex.Message
                        End Try
                    End If
                    MultiFile.Close()
                End If
            Case EFiletype.Text
                Dim NewFileR As System.IO.StreamReader = Nothing
                Try
                    NewFileR = My.Computer.FileSystem.OpenTextFileReader(sFilePath)
                Catch ex As Exception
                    NewFileR = Nothing
                End Try

                If Not NewFileR Is Nothing Then
                    Dim sAllText As String = NewFileR.ReadToEnd
                    ' Plain text is parsed by the tree into note images, and each top-level image
                    ' becomes one note of the new notebook.
                    Dim noteListImg As CNoteListImg = CTree.MakeNoteListImgFromText(sAllText)
                    notebook = New CNoteBook()
                    For Each nI As CNoteImg In noteListImg.m_zSubNotes
                        notebook.Notes.Add(New CNote(nI, notebook))
                    Next
                    Try
                        NewFileR.Close()
                    Catch ex As Exception
                        sError = ex.Message
                    End Try
                Else
                    sError = "Disk error"
                End If
        End Select

        If sError = "" And Not notebook Is Nothing Then
            ' A file that gives no notes opens as an empty document, bound to that file.
            If notebook.Notes.Count = 0 Then MakeNewMinimumNotebook(notebook)
            ' SetNoteBook ignores a notebook with no notes, which is why the empty case was filled
            ' first.
            SetNoteBook(notebook, sWindowTitle)
        End If

        If sError <> "" Then
            MsgBox(sError, MsgBoxStyle.OkOnly, "Error loading '" & sFilePath & "'")
        End If

        ' True only when no error text was produced.
        Return sError = ""
    End Function


    ''' <summary>
    ''' Picks a folder name made of Temp\WaspPad and a random number from 0 to 9999999, trying up to
    ''' 100 names until one does not exist, then creates it. Returns an empty string if every name
    ''' tried was taken or creating the folder failed.
    ''' </summary>
    Public Shared Function MakeUniqueTemporaryFolder() As String
        Randomize()
        Dim iTry As Integer
        Dim sFilepath As String = ""
        For iTry = 100 To 1 Step -1
            ' Once a free name is found, the remaining iterations do nothing.
            If (sFilepath = "") Then
                sFilepath = My.Computer.FileSystem.SpecialDirectories.Temp & _
                            "\" & "WaspPad" & _
                            Int(Rnd() * 10000000).ToString
                If My.Computer.FileSystem.DirectoryExists(sFilepath) Then
                    sFilepath = ""
                End If
            End If
        Next
        If sFilepath <> "" Then
            Try
                My.Computer.FileSystem.CreateDirectory(sFilepath)
            Catch ex As Exception
                sFilepath = ""
            End Try
        End If
        Return sFilepath
    End Function

    ''' <summary>
    ''' Installs a notebook that has at least one note. It binds the tree, puts the caret at the
    ''' start of the first node, clears undo history, sets the title to "WaspPad " plus sTitle and
    ''' refreshes command states. A null or empty notebook leaves the form unchanged.
    ''' </summary>
    Public Sub SetNoteBook(ByVal notebook As CNoteBook, ByVal sTitle As String)
        If Not notebook Is Nothing Then
            If notebook.Notes.Count > 0 Then
                Me.m_NoteBook = notebook
                ' Every notebook installed here is pointed at the form's temp store.
                notebook.p_TempStore = Me.m_TempStore
                c_tree.BindTo(Me.m_NoteBook.Notes, Me.m_NoteBook)

                c_tree.Invalidate()
                ' The caret position needs Nodes.Item(0), which the note-count check guarantees.
                c_tree.SetCharacterEntryLocation(New CAt(c_tree.Nodes.Item(0), 0), CTree.ESetPermanentX.Yes)

                ' Undo history from the previous document cannot apply to this one, so it is
                ' cleared.
                Me.m_RecordCenter.Clear()

                Me.Text = "WaspPad " & sTitle
                Me.ReviewCmdEnabling()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The real path behind the document. The "~" marker resolves to the current system document
    ''' path; any other id is returned as it is.
    ''' </summary>
    Public ReadOnly Property p_sLoadedFilePath() As String
        Get
            If Me.m_sLoadedFileId = "~" Then
                Return p_sDefaultFilePath()
            End If
            Return Me.m_sLoadedFileId
        End Get
    End Property

    ''' <summary>
    ''' Reloads the file from disk after confirmation, discarding the edits.
    ''' </summary>
    Public Sub Cmd_Abandon()
        If Me.p_bLoadedWithDocFromDisk() And Not Me.m_NoteBook Is Nothing Then
            If MsgBox("Do you wish to continue?", MsgBoxStyle.YesNo, "Unsaved changes will be lost.") = MsgBoxResult.Yes Then
                ' Title and path are read before Unload, because after Unload p_LoadStatus is None
                ' and the title would be the empty-state one. LoadFile leaves m_sLoadedFileId
                ' untouched, so a reloaded system document keeps its "~" id.
                Dim sTitle As String = Me.GetTitleOfLoadedFile()
                Dim sFilePath As String = p_sLoadedFilePath
                Me.Unload()
                LoadFile(sFilePath, sTitle)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Number of used slots in m_aPrevCons, from 0 to 10.
    ''' </summary>
    Private m_iNumPreviousConnections As Integer = 0
    ''' <summary>
    ''' Slots 1 to 10 hold the recent files, most recent first; slot 0 is not used.
    ''' </summary>
    Private m_aPrevCons(10) As CPreviousConnection
    ''' <summary>
    ''' Undo and redo stacks plus the change flag. Each of its events makes the form call
    ''' ReviewCmdEnabling.
    ''' </summary>
    Private WithEvents m_RecordCenter As New CRecordCenter
    ''' <summary>
    ''' Shared by page setup, printer selection, preview and print, so a choice made in one carries
    ''' over to the others.
    ''' </summary>
    Friend m_PageSettings As System.Drawing.Printing.PageSettings
    Friend pd As System.Drawing.Printing.PrintDocument
    ''' <summary>
    ''' Registry access keyed by ERegValues; it holds the system-document settings and the last load
    ''' and save folders.
    ''' </summary>
    Friend m_registry As New TRegAccess(Of ERegValues)
    ''' <summary>
    ''' Created in the constructor from MakeUniqueTemporaryFolder, then given to the tree, to the
    ''' readers in LoadFile and to each notebook in SetNoteBook.
    ''' </summary>
    Friend m_TempStore As CTempStore

    ''' <summary>
    ''' Empty for an untitled document, "~" for the system document, or a named file's full path;
    ''' p_LoadStatus reads it.
    ''' </summary>
    Private m_sLoadedFileId As String = ""
    ''' <summary>
    ''' Filter for the open and save dialogs: node files, then text files, then all files.
    ''' </summary>
    Private Const k_sNfeTxtAll_Filter As String = "Node(*.ntp)|*.ntp|Text(*.txt)|*.txt|All(*.*)|*.*"
    Private Const k_sWindowTitle_Empty As String = ""
    Private Const k_sWindowTitle_Unsaved As String = "Unsaved"
    Private Const k_sWindowTitle_Default As String = "System Document."

    ''' <summary>false when file list is based on previous values.</summary>
    ''' <remarks></remarks>

    Public Property p_bDefaultFileMode() As Boolean
        Get
            ' The mode is on when the stored value is missing or empty, and off for any other
            ' value. The setter stores "N" for off and an empty string for on.
            Dim sResult As String = m_registry.ReadSetting_str(ERegValues.DefaultFileMode, "")
            If sResult = "" Then
                Return True
            End If
            Return False
        End Get
        Set(ByVal value As Boolean)
            Dim sValue As String = "N"
            If value = True Then
                sValue = ""
            End If
            m_registry.WriteSetting(ERegValues.DefaultFileMode, sValue)
        End Set
    End Property
    Public ReadOnly Property p_sDefaultFilePath() As String
        Get
            ' With no stored path, the last segment of the application data folder is replaced by
            ' System.ntp, so "X:\Data\Parent\Leaf" gives "X:\Data\Parent\System.ntp". The segment
            ' is cut only when its backslash is past index 1.
            Dim sResult As String = m_registry.ReadSetting_str(ERegValues.DefaultFilePath, "")
            If sResult = "" Then
                'No default file specified. Default to the application data folder
                Dim sInitialValue As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
                Dim idx As Integer = sInitialValue.LastIndexOf("\"c)
                If idx > 1 Then
                    sInitialValue = sInitialValue.Substring(0, idx)
                End If
                sResult = sInitialValue & "\System.ntp"
            End If
            Return sResult
        End Get
    End Property

    ''' <summary>
    ''' True only when the system document path names an existing file; an error during the check
    ''' counts as False.
    ''' </summary>
    Public Function IsDefaultFilePathValid() As Boolean
        If p_sDefaultFilePath <> "" Then
            Try
                Return My.Computer.FileSystem.FileExists(p_sDefaultFilePath)
            Catch ex As Exception
                Return False
            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Replaces the current document with the system document after consulting the user, and marks
    ''' it with the "~" id on success. Returns False if the user keeps the current document or the
    ''' load fails.
    ''' </summary>
    Public Function TryToEnsureDefaultFileLoaded() As Boolean
        Dim bLoadedOk As Boolean = False
        Dim sDefaultFilePath As String = p_sDefaultFilePath()
        If sDefaultFilePath <> "" Then
            If Me.UnloadWithUserConsultation() Then
                ' Records in this session's feature flags that the system document was used.
                g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.LoadDefault
                bLoadedOk = Me.LoadFile(p_sDefaultFilePath, k_sWindowTitle_Default)
                If bLoadedOk Then
                    m_sLoadedFileId = "~"
                Else
                    'If a fail to load is encounterd. we will not continue
                    MsgBox("Unable to load the System Document", , "Error")
                End If
            End If
        End If
        Return bLoadedOk
    End Function
#Region "        Edit commands for CTree.xml old disk format file"
    '------------------------------------------------------------------------------------------------------------
    Public Sub Cmd_Debug_OpenInOldFormat()
        'Open a file from within a dialog box
        Dim fileO As System.IO.FileStream
        ' Reads the chosen file directly as a notebook stream, outside the multi-stream container
        ' LoadFile uses and without a temp store, then shows it under the title "OldFile".
        Dim sInitial As String = Me.m_registry.ReadSetting_str(ERegValues.LastLoadPath, "")
        If sInitial = "" Then
            'Revert to my documents if necissary
            sInitial = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If
        sInitial &= "\MyFile"
        Dim Dlg As New System.Windows.Forms.OpenFileDialog
        Dlg.FileName = sInitial
        Dlg.Title = "Open File "
        Dlg.CheckFileExists = True
        Dlg.DefaultExt = "ntp"
        Dlg.ValidateNames = True
        Dlg.Filter = k_sNfeTxtAll_Filter
        If Dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            fileO = New System.IO.FileStream(Dlg.FileName, FileMode.Open, FileAccess.Read)
            Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(fileO)
            Dim notebook As New CNoteBook()
            Dim reader As New CReader(br, Nothing, Nothing)
            Try
                notebook.InitFromBr_io(reader)
            Catch ex As System.IO.IOException
                MsgBox(ex.Message, MsgBoxStyle.Information, "Error loading old file")
                notebook = Nothing
            End Try
            ' The file is closed after an IOException as well as after a successful read.
            fileO.Close()
            If Not notebook Is Nothing Then
                SetNoteBook(notebook, "OldFile")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The file is chosen before the save prompt, so cancelling the dialog leaves the current
    ''' document without asking anything.
    ''' </summary>
    Public Sub Cmd_Load()
        'Open a named file (multi file by default)
        Dim sInitial As String = Me.m_registry.ReadSetting_str(ERegValues.LastLoadPath, "")
        If sInitial = "" Then
            'Revert to my documents if necissary
            sInitial = My.Computer.FileSystem.SpecialDirectories.MyDocuments
        End If

        sInitial &= "\MyFile"

        Dim Dlg As New System.Windows.Forms.OpenFileDialog
        Dlg.FileName = sInitial
        Dlg.Title = "Open File "
        Dlg.CheckFileExists = True
        Dlg.DefaultExt = "ntp"
        Dlg.ValidateNames = True
        Dlg.Filter = k_sNfeTxtAll_Filter
        If Dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            If Me.EnsureSavedtoUsersSatisfaction() Then
                LoadFileAsDocument(Dlg.FileName)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads a file as a named document. The folder is remembered for the next Open dialog, the
    ''' full path becomes m_sLoadedFileId, and the file moves to the top of the recent list. Used by
    ''' the command line, Open and the recent-file commands.
    ''' </summary>
    Public Function LoadFileAsDocument(ByVal sFilePath As String) As Boolean
        If LoadFile(sFilePath, ShortenFilePath(sFilePath)) Then
            Dim idx As Integer
            Dim sPath As String = sFilePath
            idx = sFilePath.LastIndexOf("\"c)
            If idx > 0 Then
                sPath = sFilePath.Substring(0, idx)
            End If
            m_registry.WriteSetting(ERegValues.LastLoadPath, sPath)
            m_sLoadedFileId = sFilePath
            UpdatePrevious(New CPreviousConnection(sFilePath))
            ' Reloads m_aPrevCons from the registry so the menu matches what UpdatePrevious
            ' stored.
            GetPrevious(Me.m_aPrevCons, Me.m_iNumPreviousConnections)
            Return True
        End If
        Return False
    End Function


#Region "            Startup default document code"
    '------------------------------------------------------------------------------------------------------------
#End Region

#Region "            New document files"
    '------------------------------------------------------------------------------------------------------------
    Public Function MakeNewMinimumNotebook(Optional ByVal notebook As CNoteBook = Nothing) As CNoteBook
        ' Gives a notebook exactly one note holding empty text, creating the notebook when none is
        ' passed. LoadFile passes in a notebook read from a file that yielded no notes.
        Dim nEmpty As CNote
        If notebook Is Nothing Then notebook = New CNoteBook()
        nEmpty = New CNote(notebook)
        nEmpty(0).Add(New CContent_Text(""))
        notebook.Notes.Add(nEmpty)
        Return notebook
    End Function

    ''' <summary>
    ''' The help file opens with an empty id, so it counts as untitled: Save stays disabled and
    ''' changes can only go elsewhere through Save As.
    ''' </summary>
    Public Sub Cmd_HelpAsNodeFile()
        If Me.UnloadWithUserConsultation() Then
            If LoadFile(Application.StartupPath() & "\Help\Help.ntp", "WaspPad Help") Then
                m_sLoadedFileId = ""
            End If
        End If
    End Sub
    ''' <summary>
    ''' The user is consulted here and again inside TryToEnsureDefaultFileLoaded. The second time no
    ''' document is loaded, so that check returns True without a prompt.
    ''' </summary>
    Public Sub Cmd_LoadDefault()
        'Try making a new standard document and shift the new one the working document
        If p_sDefaultFilePath() = "" Then
            If MsgBox("Do you want to specify one now?", MsgBoxStyle.YesNo, "No System Document specified.") = MsgBoxResult.Yes Then
                Me.EditDefaultFilePath()
            End If
        End If
        If Me.p_sDefaultFilePath() <> "" Then
            If Me.UnloadWithUserConsultation() Then
                TryToEnsureDefaultFileLoaded()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closing a document means starting a new untitled one in its place, behind the same save
    ''' prompt.
    ''' </summary>
    Public Sub Cmd_Close()
        Me.Cmd_New()
    End Sub

    ''' <summary>
    ''' Installs a one-note untitled document; the empty id makes p_LoadStatus Unsaved.
    ''' </summary>
    Public Sub SetNewFile()
        SetNoteBook(MakeNewMinimumNotebook(), k_sWindowTitle_Unsaved)
        m_sLoadedFileId = ""
    End Sub

    ''' <summary>
    ''' Each new document is counted toward the usage totals written in OnClosing.
    ''' </summary>
    Public Sub Cmd_New()
        If Me.UnloadWithUserConsultation() Then
            Me.m_iNumDocsCreated += 1
            SetNewFile()
        End If
    End Sub
#End Region

#End Region

#Region "            Initialisein support"
    '------------------------------------------------------------------------------------------------------------

    Public Sub Cmd_EditDefault()
        ' After a path is chosen, the system document is reloaded only when default-file mode is
        ' on.
        Me.EditDefaultFilePath()
        If Me.p_bDefaultFileMode Then
            Me.TryToEnsureDefaultFileLoaded()
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick an existing or new system document path, and offers to create a missing
    ''' file with one empty note. The path is stored only when the file exists or was created, so a
    ''' declined or failed creation keeps the old path.
    ''' </summary>
    Public Sub EditDefaultFilePath()
        Dim sInitialValue As String

        sInitialValue = p_sDefaultFilePath()

        Dim Dlg As New System.Windows.Forms.OpenFileDialog
        Dlg.FileName = sInitialValue
        Dlg.Title = "Specify System Document. (Existing or new)"
        Dlg.AddExtension = True
        Dlg.CheckFileExists = False
        Dlg.DefaultExt = "ntp"
        Dlg.ValidateNames = True
        If Dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            Dim bOk As Boolean = True
            Dim sFilePath As String = Dlg.FileName
            If Not (My.Computer.FileSystem.FileExists(sFilePath)) Then
                bOk = False
                If (MsgBox("Do you want to create it?", MsgBoxStyle.YesNo, "'" & ShortenFilePath(sFilePath) & "' does not exist.") = MsgBoxResult.Yes) Then
                    bOk = SaveNoteBookToFile(Me.MakeNewMinimumNotebook(), sFilePath, EVolume.Load)
                End If
            End If
            If bOk Then
                Me.m_registry.WriteSetting(ERegValues.DefaultFilePath, sFilePath)
            End If
        End If

    End Sub
#End Region

#Region "            Commands. ... )No similar for print? ~ 0"
    '------------------------------------------------------------------------------------------------------------
#Region "                show previuos"
    '------------------------------------------------------------------------------------------------------------
    Sub GetPrevious(ByVal aPrevious() As CPreviousConnection, ByRef iNum As Integer)
        ' Fills aPrevious from slot 1 onward and sets iNum to the number of entries read. If the
        ' key or the value is missing, both are left as they were.
        Dim reg As RegistryKey = GetGenericSettingRegistryKey()
        If Not reg Is Nothing Then
            Dim aByte() As Byte
            aByte = reg.GetValue("PreviousConnections")
            If Not aByte Is Nothing Then
                Dim i As Integer = 0
                Dim br As New System.IO.BinaryReader(New System.IO.MemoryStream(aByte))
                ' Each True marker announces one more entry; the False that UpdatePrevious
                ' writes last ends the loop.
                While br.ReadBoolean
                    aPrevious(i + 1) = CPreviousConnection.BrFactory(br)
                    i += 1
                End While
                iNum = i
            End If
            reg.Close()
        End If

    End Sub
    ''' <summary>
    ''' Closing the form runs OnClosing, so Quit goes through the same save prompt and usage totals.
    ''' </summary>
    Public Sub Cmd_Quit()
        Me.Close()
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' MyBase.OnLoad raises the Load event, so Main_Load has already run by the time the lines
    ''' below execute; a new document is made only when it loaded none.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' The temp folder is ensured and scanned for backups before any new document is made.
        EnsureTempFolderAndFindBackups()
        If m_NoteBook Is Nothing Then Cmd_New()


    End Sub

    ''' <summary>
    ''' Documents started in this session; OnClosing adds the count to the stored total.
    ''' </summary>
    Friend m_iNumDocsCreated As Integer = 0
    Friend m_sTemp As String = ""
    Friend m_fsTemp As System.IO.FileStream
    ''' <summary>
    ''' Extension, without its dot, that EnsureTempFolderAndFindBackups looks for.
    ''' </summary>
    Friend Const k_sBackupFileExt As String = "wpb"
    Private m_fsBackup As System.IO.FileStream


    ''' <summary>
    ''' Closing is cancelled when the user keeps the document. Otherwise this session's data is
    ''' merged into the stored counters.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If Not EnsureSavedtoUsersSatisfaction() Then
            e.Cancel = True
        Else
            Dim featureA As FWaspPadFeatureFlags = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.FeatureFlags, 0)
            ' Flags are ORed so that features recorded in earlier sessions stay recorded; stored
            ' Print plus this session's Undo gives both.
            featureA = (featureA Or g_FeatureFlags)
            g_RegVerLibReg.WriteSetting(ERegVerLib.FeatureFlags, CInt(featureA))
            g_RegVerLibReg.IncrementSetting(ERegVerLib.NumDocsCreated, m_iNumDocsCreated)
            ' Session time is the number of seconds since OnActivated started the instrumentation.
            g_RegVerLibReg.IncrementSetting(ERegVerLib.TotalSessionTime, CInt(Now.Subtract(m_FeedbackInstrumentation.m_timeStarted).TotalSeconds))
            g_RegVerLibReg.IncrementSetting(ERegVerLib.NumRun, 1)
        End If
    End Sub

    ''' <summary>
    ''' Records the feature flag, then sets TopMost from the toggle's checked value held by the view
    ''' manager.
    ''' </summary>
    Public Sub Cmd_AllwaysOnTop()
        g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.AllwaysOnTop
        Me.TopMost = Me.p_cmView(CInt(ECmdsView.AllwaysOnTop))
    End Sub
    ''' <summary>
    ''' A positive step zooms in and a negative one zooms out; the tree does the work.
    ''' </summary>
    Public Sub Cmd_Zoom(ByVal iDelta As Integer)
        c_tree.Cmd_Zoom(iDelta)
    End Sub

    Private Sub Cmd_Help_MenuHelps()
        Me.p_cmHelp(CInt(ECmdsHelp.MenuHelps)) = Me.p_cmHelp(CInt(ECmdsHelp.MenuHelps))
        ' Saves the toggle's state as the user's preference for menu help items.
        MenuHelpsWantedByUser(Me.p_cmHelp(CInt(ECmdsHelp.MenuHelps)))
    End Sub

    ''' <summary>
    ''' Dispatches by manager id, then by command id. After any command, whether matched or not, the
    ''' tree's integrity is checked and command states are recomputed, so individual handlers need
    ''' not refresh the menus.
    ''' </summary>
    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements ICmdHandler.DoCommand_Val
        Select Case sID
#Region "Commands from the file menu"
            '----------------------------------------------------------------------------------------------------------------------
            Case "File"
                Select Case CmdId
                    Case CInt(ECmdsFile.SaveAs)
                        Me.Cmd_SaveAs()
                    Case CInt(ECmdsFile.Save)
                        Me.Cmd_Save()
                    Case CInt(ECmdsFile.[Open])
                        Me.Cmd_Load()
                    Case CInt(ECmdsFile.Close)
                        Me.Cmd_Close()
                    Case CInt(ECmdsFile.[New])
                        Me.Cmd_New()
                    Case CInt(ECmdsFile.AbandonChanges)
                        Me.Cmd_Abandon()
                    Case CInt(ECmdsFile.Quit)
                        Me.Cmd_Quit()
                    Case CInt(ECmdsFile.PrintOption_PageSetup)
                        Me.Cmd_PageSetup()
                    Case CInt(ECmdsFile.PrintPreview)
                        Me.Cmd_PrintPreview()
                    Case CInt(ECmdsFile.Print)
                        Me.Cmd_Print()
                    Case CInt(ECmdsFile.PrevCon_1) To CInt(ECmdsFile.PrevCon_10)
                        ' Converts a recent-file command to a one-based slot: PrevCon_1 gives 1
                        ' and PrevCon_3 gives 3.
                        Me.Cmd_PreviousConnection(CmdId - CInt(ECmdsFile.PrevCon_1) + 1)
                    Case CInt(ECmdsFile.Help)
                End Select
                '----------------------------------------------------------------------------------------------------------------------
#End Region

#Region "Commands from the record menu"
                '----------------------------------------------------------------------------------------------------------------------
            Case "Records"
                Select Case CmdId
                    Case CInt(ECmdsRecords.Undo)
                        ' Undo and Redo both set the Undo feature flag.
                        g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.Undo
                        Me.m_RecordCenter.Undo()
                    Case CInt(ECmdsRecords.Redo)
                        g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.Undo
                        Me.m_RecordCenter.Redo()
                End Select
                '----------------------------------------------------------------------------------------------------------------------
#End Region
#Region "Commands from the view menu"
                '----------------------------------------------------------------------------------------------------------------------
            Case "View"
                Select Case CmdId
                    Case CInt(ECmdsView.AllwaysOnTop)
                        Cmd_AllwaysOnTop()
                    Case CInt(ECmdsView.ZoomIn)
                        Cmd_Zoom(1)
                    Case CInt(ECmdsView.ZoomOut)
                        Cmd_Zoom(-1)
                End Select
                '----------------------------------------------------------------------------------------------------------------------
#End Region
#Region "Command from the help menu"
                '----------------------------------------------------------------------------------------------------------------------
            Case "Help"
                ' The id is converted to ECmdsHelp before matching; tutorial ids have no case
                ' here.
                Select Case CType(CmdId, ECmdsHelp)
                    Case ECmdsHelp.MenuHelps
                        Me.Cmd_Help_MenuHelps()
                    Case ECmdsHelp.AboutWasppad
                        Me.Cmd_About()
                    Case ECmdsHelp.Index
                        g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.HelpIndex
                        Me.Cmd_Help_Index()
                    Case ECmdsHelp.Contents
                        g_FeatureFlags = g_FeatureFlags Or FWaspPadFeatureFlags.HelpIndex
                        Me.Cmd_Help_Contents()
                End Select
#End Region
                '----------------------------------------------------------------------------------------------------------------------

#Region "Egg Commands for investigation"
            ' This case matches the literal manager id "Debug".
            Case "Debug"
                Select Case CmdId
                    Case CInt(ECmdsDebug.ResetRegistration)
                        Me.Cmd_Debug_ResetRegistration()
                    Case CInt(ECmdsDebug.ResetNewCheck)
                        Cmd_Debug_ResetNewCheck()
                    Case CInt(ECmdsDebug.TestUninstall)
                        Me.Cmd_Debug_TestUninstall()
                    Case CInt(ECmdsDebug.TestStart)
                        Me.Cmd_Debug_TestStart()
                    Case CInt(ECmdsDebug.ClearNewsCheckDate)
                        Me.Cmd_Debug_ClearNewsCheckDate()
                    Case CInt(ECmdsDebug.OpenTempFolder)
                        ' OpenUrl starts the shell on the folder path, which opens the folder.
                        OpenUrl(Me.m_TempStore.m_sFolder)
                    Case CInt(ECmdsDebug.OpenInOldFormat)
                        Me.Cmd_Debug_OpenInOldFormat()

                End Select
#End Region
#Region "Command for sponsor commands"
                '----------------------------------------------------------------------------------------------------------------------
            Case "Significant"
                ' Each sponsor command opens a fixed web page through OpenUrl.
                Select Case CmdId
                    Case ECmdsSponsor.LordadorHomePage
                        OpenUrl("http://www.datatool.example")
                    Case ECmdsSponsor.SponsorHome
                        OpenUrl("http://www.bluefield.example")
                    Case ECmdsSponsor.SponsorsProductsPage
                        OpenUrl("http://www.bluefield.example/Products.html")
                    Case ECmdsSponsor.WaspPadHomePage
                        OpenUrl("http://www.bluefield.example/WaspPad.html")
                End Select
#End Region
        End Select
        'Ensure the integrity of the tree....
        c_tree.CheckTreeIntegrity()

        'Set all cmd enable states and checked states. This is a hack to cover cases not yet attended to. 
        ReviewCmdEnabling()

    End Sub

    ''' <summary>
    ''' The compiled help file in the help folder beside the executable.
    ''' </summary>
    Public ReadOnly Property p_sHelpFilePath() As String
        Get
            Return Application.StartupPath & _
                            "\help\WaspPad.chm"
        End Get
    End Property
    Private Sub Cmd_Help_Contents()
        ' Help.ShowHelp opens the compiled help at its table of contents; Cmd_Help_Index opens the
        ' index instead.
        Help.ShowHelp(Me, p_sHelpFilePath(), HelpNavigator.TableOfContents)
    End Sub
    Private Sub Cmd_Help_Index()
        Help.ShowHelp(Me, p_sHelpFilePath, HelpNavigator.Index)
    End Sub
#Region "Commands for dealing with uninstall condition"
    '----------------------------------------------------------------------------------------------------------------
    Public Sub Cmd_Debug_ClearNewsCheckDate()
        ' Overwrites the stored last-update date with a fixed past value.
        RegVerLib.g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, #1/1/1900#)
    End Sub

    ''' <summary>
    ''' Hands the string to the shell, so web addresses and folder paths both open. Any failure is
    ''' silently ignored.
    ''' </summary>
    Public Sub OpenUrl(ByVal sURL As String)
        Try
            System.Diagnostics.Process.Start(sURL)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks registration as not yet dealt with.
    ''' </summary>
    Public Sub Cmd_Debug_ResetRegistration()
        g_RegVerLibReg.WriteSetting(ERegVerLib.RegistrationDealtwith, False)
    End Sub

    ''' <summary>
    ''' Resets the stored news and update state to its starting values.
    ''' </summary>
    Public Sub Cmd_Debug_ResetNewCheck()
        g_RegVerLibReg.WriteSetting(ERegVerLib.AutoNewsCheck, False)
        g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, #1/1/1900#)
        g_RegVerLibReg.WriteSetting(ERegVerLib.IdOfLastNewsRecieved, 0)
        g_RegVerLibReg.WriteSetting(ERegVerLib.UnDealtwithUpdate, "")
        g_RegVerLibReg.WriteSetting(ERegVerLib.NewstVersionKnown, "")
    End Sub

    ''' <summary>
    ''' Reruns the startup instrumentation, using the instance OnActivated created.
    ''' </summary>
    Public Sub Cmd_Debug_TestStart()
        m_FeedbackInstrumentation.StartupInstrumentaion(Me, New WRegistration())
    End Sub
    ''' <summary>
    ''' Runs the uninstall questionnaire with this product's rejection reasons.
    ''' </summary>
    Public Sub Cmd_Debug_TestUninstall()
        Dim regVerLibUninstall As New CRejectionReasons_WaspPad
        DealWithTerminalQuestionaireOportunity(Me, regVerLibUninstall, 2, "WaspPad", "1.0.0")
    End Sub
#End Region



#Region "Command for showing the about dilog"
    '----------------------------------------------------------------------------------------------------------------------
    Public Sub Cmd_About()
        Dim WinAbout1 As New WAbout()
        WinAbout1.p_sVersion = "Version 1.0.1"
        WinAbout1.ShowDialog(Me)
    End Sub
#End Region


    ''' <summary>
    ''' Any record center event may change the undo, redo or change state, so command states are
    ''' recomputed.
    ''' </summary>
    Private Sub m_RecordCenter_Event_AlterationStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RecordCenter.Event_AlterationStateChanged
        Me.ReviewCmdEnabling()
    End Sub

    Private Sub m_RecordCenter_Event_RecordPlayed(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RecordCenter.Event_RecordPlayed
        Me.ReviewCmdEnabling()
    End Sub

    Private Sub m_RecordCenter_Event_RecordStackChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RecordCenter.Event_RecordStackChanged
        Me.ReviewCmdEnabling()
    End Sub

    Private Sub c_timerSponsor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Public Function WriteBackup(ByVal sPath As String) As Boolean
        If Not m_fsBackup Is Nothing Then
            m_fsBackup.Seek(0, SeekOrigin.Begin)
            Dim bw As New System.IO.BinaryWriter(m_fsBackup)


        End If
    End Function

    ''' <summary>
    ''' Header data for a candidate backup file: the path stored in it and the file's last write
    ''' time in UTC.
    ''' </summary>
    Public Class CBackup
        Friend m_sPath As String = ""
        Friend m_date As DateTime
    End Class
    Public Function CheckBackup(ByVal sPath As String) As CBackup
        ' Reads the header of a possible backup file. Returns Nothing when the file cannot be
        ' opened exclusively. It also returns Nothing when the file is shorter than the
        ' four-byte marker or the stored path cannot be read. A file with a different marker
        ' returns a CBackup with an empty m_sPath.
        Dim fileinfo As IO.FileInfo = Nothing
        Dim fileS As System.IO.FileStream = Nothing
        Try
            fileinfo = My.Computer.FileSystem.GetFileInfo(sPath)
            ' FileShare.None makes the open fail while any other handle to the file is open, so a
            ' file in use gives Nothing.
            fileS = New IO.FileStream(sPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
        Catch ex As Exception
            fileS = Nothing
        End Try
        If (Not fileS Is Nothing) And (Not fileinfo Is Nothing) Then
            Dim result As New CBackup

            ' The date comes from the file system, not from the file's contents.
            result.m_date = fileinfo.LastWriteTimeUtc
            Dim br As System.IO.BinaryReader
            Try
                br = New IO.BinaryReader(fileS)
                'need a way to identify a backup file without a multistream
                Dim iId As Integer = br.ReadInt32
                If iId = 1289001 Then
                    result.m_sPath = br.ReadString
                End If
            Catch ex As Exception
                result = Nothing
            Finally
                fileS.Close()
            End Try
            Return result
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates Temp\WaspPad if it does not exist, then collects a CBackup for each file there that
    ''' has the backup extension and a readable header. Returns True.
    ''' </summary>
    Public Function EnsureTempFolderAndFindBackups() As Boolean
        Dim sTempFolder As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & "WaspPad"
        If Not My.Computer.FileSystem.DirectoryExists(sTempFolder) Then
            My.Computer.FileSystem.CreateDirectory(sTempFolder)
        End If

        Dim fileNames As ObjectModel.ReadOnlyCollection(Of String)
        fileNames = My.Computer.FileSystem.GetFiles(sTempFolder)
        Dim bRunBackupFilePath As Boolean = False
        Dim fileBackup As System.IO.FileStream = Nothing

        Dim colBackup As New Collection
        For Each sFileName As String In fileNames
            ' GetFiles returns full paths, so the length test applies to the whole path. The
            ' extension test is case-sensitive and matches ".wpb".
            If sFileName.Length > 12 Then
                If sFileName.Substring(sFileName.Length - 4) = "." & k_sBackupFileExt Then
                    ' Files that are locked or unreadable give Nothing and are left out.
                    Dim backup As CBackup = CheckBackup(sFileName)
                    If Not backup Is Nothing Then
                        colBackup.Add(backup)
                    End If
                End If
            End If
        Next
        Return True
    End Function

    Private Sub c_timerBackup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Me.p_LoadStatus = Main.EMainLoadStatus.Unsaved Then
        End If
    End Sub

    Public Function LoadTempFile() As Boolean
        Dim sPath As String = ""


    End Function

End Class
