Namespace Cmds

''' <summary>
''' Represents a set of commands that typically form a toolstrip.
'''     Examples of command managers are Main, FileExplorer, TextAreaLibrary, and others.
''' </summary>
Friend Class CCmdManager

    Friend Event Event_EnablingChanged As WaspPad.general.EventType_NoArgs

    Private m_CmdHandler As ICmdHandler
    Private m_bEnabled As Boolean = True
    Private m_bAllwaysVisible As Boolean = False

    Friend Function GetToolBar() As IToolBar
        Return Me.m_toolBar
    End Function

    ''' <summary>
    ''' Sets the container for this command manager.
    ''' </summary>
    Friend Sub SetContainer(ByVal cm As CCmdManager_Repository)
        Me.m_container = cm
    End Sub

    ''' <summary>
    ''' Returns true if the shortcut sc is mapped to a command.
    ''' </summary>
    Friend Function IsShortcut(ByVal sc As Keys) As Boolean
        ' A query for Keys.None also matches separators and commands without a shortcut, so it
        ' returns True whenever any of those exist.
        For Each cmd As CCmd In Me.m_zCmds
            If cmd.m_shortcut = sc Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Initializes the toolstrip ts with all the enabled menu items for this command manager.
    ''' </summary>
    Friend Sub InitToolStrip(ByVal ts As ToolStrip, ByVal main As Main)
        ' The strip starts with a separator to set these commands apart from items already on it.
        ' ProcessToolStrip hides it at opening when no visible item comes before it.
        AddSeparatorToMenu(ts)
        For Each cmd As CCmd In Me.m_zCmds
            ' Every command is added, enabled or not, in the order it was added to m_zCmds.
            ' Enabling and visibility are settled each time the menu opens.
            InitToolStripWithItem(cmd, ts, main)
        Next
    End Sub

    ''' <summary>
    ''' Processes a keyboard event.
    ''' </summary>
    ''' <param name="keys">Does not include control characters in case this variable
    ''' is of type Keys.</param>
    Public Function ProcessCmdKeys(ByVal keys As Keys) As Boolean
        ' The first enabled command whose shortcut equals keys exactly, modifiers included, and
        ' whose Execute returns True ends the search. A command that does not run, such as a help
        ' command, lets later commands with the same shortcut be tried.
        For Each cmd As CCmd In Me.m_zCmds
            If keys = cmd.m_shortcut And cmd.p_bEnabled Then
                If cmd.Execute() Then Return True
            End If
        Next
        Return False
    End Function

    Friend Event Event_MenuItemsNeedReview As WaspPad.general.EventType_NoArgs

    ''' <summary>
    ''' Be also sure to call OnCmdIssued since the command execution probably
    ''' hasn't changed the state of the menu items.
    ''' </summary>
    Friend Sub OnMenuItemsNeedReview()
        RaiseEvent Event_MenuItemsNeedReview(Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' While a cmd manager is suspended none of it's commands will be enabled.
    ''' The result is an internal counter counting the nested invokations to suspend.
    ''' </summary>
    ''' <value>Returns true if the Cmd Manager is suspended.</value>
    Friend ReadOnly Property p_bIsEnablingSuspended() As Boolean
        Get
            ' Only a positive count means suspended. A count at zero or below, from more resumes
            ' than suspends, reads as not suspended.
            Return Me.m_iSuspensionCntr > 0
        End Get
    End Property

    ''' <summary>
    ''' Concurrent calls to suspend can occur.  It is the last call to Resume that
    ''' really resumes the enabling.  Makes it easy to code modules that don't always know
    ''' the current enabling situation, especially in connection with AddIn Main.
    ''' </summary>
    Friend Function SuspendEnabling() As Integer
        ' Suspends nest, so two suspends need two resumes before the commands can be enabled
        ' again.
        Me.m_iSuspensionCntr = Me.m_iSuspensionCntr + 1
        If Me.m_iSuspensionCntr > 0 And Me.m_bEnabled Then EnsureCmdManagerVisibility(Me.m_sID)
        ' The return value is the nesting depth after this call, for example 1 for the first
        ' suspend and 2 for a nested one.
        Return Me.m_iSuspensionCntr
    End Function

    Friend Sub ResumeEnabling(ByVal isl As Integer)
        ' Any value of isl gives the same result, because each call undoes exactly one suspend.
        ' Only the number of resumes matters, not their order.
        Me.m_iSuspensionCntr = Me.m_iSuspensionCntr - 1
        ' Visibility is refreshed once the count reaches zero. After two suspends, the first
        ' resume leaves 1 and changes nothing.
        If Me.m_iSuspensionCntr < 1 Then EnsureCmdManagerVisibility(Me.m_sID)
    End Sub

    ''' <summary>
    ''' Sets all commands to the non enabled state, and disables the methods that
    ''' use them, so the cmd manager is no longer enabled.
    ''' </summary>
    ''' <param name="CmdHandler">Handler doing the disable.</param>
    Friend Function Disable(ByVal CmdHandler As ICmdHandler) As Integer
        ' Only the handler that currently owns the manager can disable it. A call from any other
        ' handler is ignored.
        If Me.p_CmdHandler Is CmdHandler Then
            ' The commands are disabled before listeners are told, and the handler is cleared
            ' last, so during Event_EnablingChanged p_CmdHandler still refers to the old handler.
            Me.SetAllCmdEnableStates(False)
            DisableCmdManager(Me.m_sID, CmdHandler)
            Me.OnEnablingChanged(New System.EventArgs)
            ' With no handler, p_bEnabled reads False and Execute runs no command.
            Me.m_CmdHandler = Nothing
        End If
    End Function

    ''' <summary>
    ''' Enables the use of the command manager.
    ''' </summary>
    ''' <param name="CmdHandler">Handler doing the enabling.</param>
    Friend Sub Enable(ByVal CmdHandler As ICmdHandler)
        ' Enabling again with the current handler while already enabled does nothing and raises no
        ' event.
        If Not Me.p_bEnabled Or Not Me.m_CmdHandler Is CmdHandler Then
            EnableCmdManager(Me.m_sID, CmdHandler)
            Me.OnEnablingChanged(New System.EventArgs)
        End If
    End Sub

    ''' <value>True if the commands can be seend by the main form.</value>
    Friend ReadOnly Property p_bVisibleToUser() As Boolean
        Get
            ' Based on the m_bEnabled flag, not p_bEnabled, so a missing handler does not hide the
            ' commands. With m_bAllwaysVisible True and m_bEnabled False the commands are visible,
            ' but any suspension hides them.
            Return (Me.m_bAllwaysVisible Or Me.m_bEnabled) And Not Me.p_bIsEnablingSuspended
        End Get
    End Property

    ''' <summary>
    ''' Enum defining the possibility of allways seing all commands in main
    ''' </summary>
    Public Enum ECmdsAllwaysVisible
        Yes
        No
    End Enum

    ''' <value>True when allways enabled</value>
    Public Property p_bAllwaysVisible() As Boolean
        Get
            Return Me.m_bAllwaysVisible
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bAllwaysVisible = Value
            ' The setter refreshes the manager's visibility at once.
            EnsureCmdManagerVisibility(Me.m_sID)
        End Set
    End Property

    ''' <summary>
    ''' Hides all cmds in this command manager from the view
    ''' </summary>
    Friend Sub HideAllCmds()
        For Each cmd As CCmd In Me.m_zCmds
            ' Separators are skipped. They carry id -1 and are stored without a key, so p_cmd
            ' could not find them anyway.
            If cmd.m_type <> ECmdType.Separator Then Me.HideCmdMenuItem(cmd.m_idCmd)
        Next
    End Sub

    ''' <summary>
    ''' Forces command states to be reviewed.
    ''' </summary>
    Friend Sub OnCmdIssued()
        'Should not raise Event_MenuItemsNeedReview because a call-back is called from here,
        'causing tsm redrawing of whose hanlder.  In the case of an
        'executed cmd, the handler is precisely one of this tsm redrawing
        'resulting in an infinite recursion
    End Sub

    ''' <summary>
    ''' Called when toggling state, hidding or enabling of menuitems.
    ''' </summary>
    Protected Overridable Sub OnEnablingChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_EnablingChanged(Me, e)
    End Sub

    ''' <value>True if all commands are enabled.</value>
    Friend Property p_bEnabled() As Boolean
        Get
            ' All three are needed: the enabled flag, a handler, and no suspension.
            ' CCmd.p_bEnabled further combines this with each command's own flag.
            Return Me.m_bEnabled And Not Me.p_CmdHandler Is Nothing And Not Me.p_bIsEnablingSuspended
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bEnabled = Value
            ' The event is raised even when the value does not change.
            Me.OnEnablingChanged(New System.EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Manipulated by enabling and disabling commands.
    ''' Enabling sets this to the enabling handler. Dissabling set it Nothing.
    ''' </summary>
    ''' <value>The command handler for the methods implementing these commands.</value>
    Public Property p_CmdHandler() As ICmdHandler
        Get
            Return Me.m_CmdHandler
        End Get
        Set(ByVal Value As ICmdHandler)
            ' Unlike Enable and Disable, this setter raises no event, so listeners are not told
            ' of the change.
            Me.m_CmdHandler = Value
        End Set
    End Property

    Friend Sub New(ByVal il As ImageList, ByVal sId As String, ByVal sPresentationName As String, ByVal typeCmdEnum As System.Type)
        ' Only this constructor sets the image list. The other leaves m_imagelist Nothing.
        Me.m_imagelist = il
        Me.m_sID = sId
        Me.m_sPresentationName = sPresentationName
        Me.m_CmdEnumType = typeCmdEnum
    End Sub

    Friend Sub New(ByVal sId As String, ByVal sPresentationName As String, ByVal typeCmdEnum As Type)
        Me.m_sID = sId
        Me.m_sPresentationName = sPresentationName
        Me.m_CmdEnumType = typeCmdEnum
    End Sub

    ''' <summary>
    ''' Sets or gets the toggled state of a command with id idCmd
    ''' </summary>
    ''' <param name="idCmd">Command id.</param>
    ''' <value>Parameter to set.</value>
    ''' <returns>Requested value.</returns>
    Default Friend Property p_CmdToggledState(ByVal idCmd As Integer) As Boolean
        Get
            Dim cmd As CCmd = Me.p_cmd(idCmd)
            ' An unknown id yields False, the Boolean default.
            If Not cmd Is Nothing Then Return cmd.m_bToggled
        End Get
        Set(ByVal Value As Boolean)
            Dim cmd As CCmd = Me.p_cmd(idCmd)
            ' An unknown id is ignored and raises no event.
            If Not cmd Is Nothing Then
                cmd.m_bToggled = Value
                Me.OnEnablingChanged(New System.EventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Adds a separator to a toolstrip or submenu (if sSubMenu is not "").
    ''' </summary>
    Friend Sub AddSeparator(Optional ByVal sSubMenu As String = "")
        ' Separators get id -1, so they are added without a key and p_cmd cannot reach them.
        Dim cmd As New CCmd(Me, "-", -1, -1, ECmdType.Separator, Keys.None, sSubMenu)
        Me.m_zCmds.Add(cmd)
    End Sub

    ''' <summary>Adds a command only to this command manager.</summary>
    ''' <param name="shortcut">Shortcut of the command.</param>
    ''' <param name="idCmd">A unique num within this command manager.
    ''' Other command managers should not share this number.
    ''' One acceptable method is to create a command enum in
    ''' each managed class with the first entry being the number-
    ''' of-commands element, so that next class commands will get the
    ''' first command id larger than the command enums in the classes
    ''' they supersede.</param>
    ''' <param name="idIcon">Id of the icon in the image list to be
    ''' displayed for this command.  Forced assignment in order for
    ''' associating future coincident icons.</param>
    Friend Function AddCommand(ByVal sText As String, ByVal idCmd As Integer, ByVal idIcon As Integer, ByVal CmdType As ECmdType, ByVal shortcut As Keys, Optional ByVal sSubMenu As String = "") As CCmd
        Dim cmd As New CCmd(Me, sText, idCmd, idIcon, CmdType, shortcut, sSubMenu)
        ' New commands stay disabled until SetCmdEnableState or SetAllCmdEnableStates enables
        ' them.
        cmd.p_bEnabled = False
        Return Me.AddCommand(cmd)
    End Function

    Friend Sub AddHelpMenuItem(ByVal linkdescHelp As CLinkDesc, ByVal idCmd As Integer, Optional ByVal sSubMenu As String = "")
        Me.AddCommand(New CCmd_Help(Me, idCmd, linkdescHelp, sSubMenu))
    End Sub

    Friend Function AddCommand(ByVal cmd As CCmd) As CCmd
        ' The command is bound to this manager even if it was built for another.
        cmd.m_CmdManager = Me

        ' A non-negative id is stored under its decimal string, so id 12 is stored under key "12".
        ' Adding a second command with the same id makes Collection.Add throw. Negative ids are
        ' appended without a key and cannot be found by p_cmd.
        If cmd.m_idCmd >= 0 Then
            Me.m_zCmds.Add(cmd, cmd.m_idCmd.ToString, Nothing, Nothing)
        Else
            Me.m_zCmds.Add(cmd)
        End If

        Return cmd
    End Function

    Private Shared Sub EnsureMenuEndsWithASeparator(ByVal ts As ToolStrip)
        If ts.Items.Count > 0 Then
            If Not IsSeparator(ts.Items(ts.Items.Count - 1)) Then AddSeparatorToMenu(ts)
        End If
    End Sub

    ''' <summary>
    ''' Adds a seaparator to a standalone tool strip
    ''' </summary>
    Friend Shared Sub AddSeparatorToMenu(ByVal ts As ToolStrip)
        ts.Items.Add(New ToolStripSeparator)
    End Sub

    Private Shared Function EnsureSubMenu(ByVal m As ToolStrip, ByVal sSubMenu As String) As CTSMenuItem
        ' Items are matched by Name, so all commands with the same sSubMenu share one submenu,
        ' created on first use and appended at that point on the strip.
        If m.Items.ContainsKey(sSubMenu) Then
            ' An item already on m with this name is returned as the submenu, so it has to be a
            ' CTSMenuItem.
            Return m.Items(sSubMenu)
        Else
            Dim res As New CTSMenuItem_SubMenu(sSubMenu)
            res.Name = sSubMenu
            m.Items.Add(res)
            Return res
        End If
    End Function

    Friend Shared Sub InitToolStripWithItem(ByVal cmd As CCmd, ByVal m As ToolStrip, ByVal main As Main)
        If cmd.m_type = ECmdType.Separator Then
            ' A separator with a submenu goes into that submenu's drop-down, creating the submenu
            ' if needed.
            If cmd.m_sSubMenu = "" Then
                AddSeparatorToMenu(m)
            Else
                Dim tstmi As CTSMenuItem = EnsureSubMenu(m, cmd.m_sSubMenu)
                AddSeparatorToMenu(tstmi.DropDown)
            End If
            Exit Sub
        End If

        Dim tsi As CTSMenuItem
        ' A help command gets an item bound to its link and to main. Any other command gets an
        ' item built from the command and its text.
        If general.IsType(cmd, GetType(CCmd_Help)) Then
            Dim cmdHelp As CCmd_Help = cmd
            tsi = New CTSMenuItem_Help(cmdHelp.m_ldHelp, main)
        Else
            tsi = New CTSMenuItem_Cmd(cmd, cmd.m_text)
        End If
        If Not tsi Is Nothing Then
            ' A command whose submenu name equals the strip's own Name goes straight onto the
            ' strip instead of into a nested submenu.
            If cmd.m_sSubMenu <> "" And cmd.m_sSubMenu <> m.Name Then
                Dim tstmi As CTSMenuItem = EnsureSubMenu(m, cmd.m_sSubMenu)
                tstmi.DropDown.Items.Add(tsi)
            Else
                m.Items.Add(tsi)
            End If
        End If
    End Sub

    Private Shared Function FindMenuItem(ByVal m As Menu, ByVal sText As String) As MenuItem
        For Each mi As MenuItem In m.MenuItems
            If mi.Text = sText Then Return mi
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Enables or dissables all commands in this command manager.
    ''' </summary>
    ''' <param name="bState">True if all commands should be enabled.</param>
    Friend Sub SetAllCmdEnableStates(ByVal bState As Boolean)
        For Each cmd As CCmd In Me.m_zCmds
            ' Each call raises Event_EnablingChanged and makes the command visible again.
            ' Separators are not found by id and are skipped.
            Me.SetCmdEnableState(cmd.m_idCmd, bState)
        Next
    End Sub

    ''' <summary>
    ''' Tests if a ToolStripItem is a ToolStripMenuItem or a type descending from ToolStripMenuItem.
    ''' Necessary since GetType works only for the exact type, and does not indicate if the type
    ''' is derived from the type tested.
    ''' </summary>
    ''' <param name="tsi">ToolStrupItem to test.</param>
    ''' <returns>True if tsi is a ToolStripMenuItem type.</returns>
    Public Shared Function IsTSMenuItem(ByVal tsi As ToolStripItem) As Boolean
        ' TypeOf also holds for derived types, and is False for Nothing.
        Return TypeOf tsi Is ToolStripMenuItem
    End Function

    Private Sub EnsureMenuDoesNotEndInASeparator(ByVal ts As ToolStrip)
        If ts.Items.Count > 0 Then
            ' Only one trailing separator is removed per call, on this level and then on each
            ' submenu.
            If IsSeparator(ts.Items(ts.Items.Count - 1)) Then ts.Items.RemoveAt(ts.Items.Count - 1)
        End If

        For Each tsi As ToolStripItem In ts.Items
            If IsTSMenuItem(tsi) Then Me.EnsureMenuDoesNotEndInASeparator(CType(tsi, ToolStripMenuItem).DropDown)
        Next
    End Sub

    Private Sub EnsureMenuDoesNotEndInASeparator(ByVal m As Menu)
        If m.MenuItems.Count > 0 Then
            ' In a Menu, a separator is recognised only by its Text "-".
            If m.MenuItems(m.MenuItems.Count - 1).Text = "-" Then m.MenuItems.RemoveAt(m.MenuItems.Count - 1)
        End If

        For Each mi As MenuItem In m.MenuItems
            If mi.MenuItems.Count > 0 Then Me.EnsureMenuDoesNotEndInASeparator(mi)
        Next
    End Sub

    ''' <summary>
    ''' Returns the reference to the command wtih the given id.
    ''' </summary>
    ''' <param name="idCmd">Command id.</param>
    Friend ReadOnly Property p_cmd(ByVal idCmd As Integer) As CCmd
        Get
            ' Ids are stored as decimal strings, so the lookup uses the same form.
            If Me.m_zCmds.Contains(idCmd.ToString()) Then
                Return Me.m_zCmds(idCmd.ToString)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Specifies if a command should appear or dissapear from the screen.
    ''' I.e. sets property p_MenuItemVisible to false and disables command.
    ''' Above is dictated by the fact that a separator can never be the end
    ''' of a menu, so popping menu items from the list should always leave
    ''' a not visible, or inexisting separator before.
    ''' </summary>
    Friend Sub HideCmdMenuItem(ByVal idCmd As Integer)
        Dim cmd As CCmd = Me.p_cmd(idCmd)
        If Not cmd Is Nothing Then
            ' Unlike SetCmdMenuItemVisibility, the enabled flag is left as it is.
            cmd.p_bMenuItemVisible = False
            Me.OnEnablingChanged(New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Specifies if a command should appear or dissapear from the screen.
    ''' I.e. sets property p_MenuItemVisible.
    ''' </summary>
    Friend Sub SetAllCmdMenuItemVisibility(ByVal bVisible As Boolean)
        For Each cmd As CCmd In Me.m_zCmds
            Me.SetCmdMenuItemVisibility(cmd.m_idCmd, bVisible)
        Next
    End Sub

    ''' <summary>
    ''' Specifies if a command should appear or dissapear from the screen.
    ''' I.e. sets property p_MenuItemVisible.
    ''' </summary>
    Friend Sub SetCmdMenuItemVisibility(ByVal idCmd As Integer, ByVal bVisible As Boolean)
        Dim cmd As CCmd = Me.p_cmd(idCmd)
        If Not cmd Is Nothing Then
            cmd.p_bMenuItemVisible = bVisible
            ' Hiding also disables the command, but showing it does not enable it again.
            If Not bVisible Then cmd.p_bEnabled = False
            Me.OnEnablingChanged(New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Sets the method attached to a command to enabled or dissabled.
    ''' </summary>
    Public Sub SetCmdEnableState(ByVal idCmd As Integer, ByVal bEnabled As Boolean)
        Dim cmd As CCmd = Me.p_cmd(idCmd)
        If Not cmd Is Nothing Then
            ' Either state sets the item visible, so this undoes HideCmdMenuItem and
            ' SetCmdMenuItemVisibility(False).
            cmd.p_bMenuItemVisible = True
            cmd.p_bEnabled = bEnabled
            Me.OnEnablingChanged(New System.EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Enumerates if a command handler is generating the command id called,
    ''' or the command is managed only in here or if the even has no handler is the case
    ''' the even should be passed on to a command handler above in the call-hierarchy.
    ''' </summary>
    Public Enum ERequiresHandler
        Yes
        No
    End Enum

    ''' <summary>
    ''' Stores the id of the image list image and a value of the command enumeration.
    ''' </summary>
    Friend m_imagelist As ImageList

    ''' <summary>
    ''' Collection of the Cmds.
    ''' </summary>
    Friend m_zCmds As New Collection

    ''' <summary>
    ''' String uniquoe id for use as id of the cmd manager
    ''' </summary>
    Friend m_sID As String

    ''' <summary>
    ''' String uniquoe id for use in files and UI
    ''' </summary>
    Friend m_sPresentationName As String

    ''' <summary>
    ''' Only needeed if inside an addin, where the command manager can't update
    ''' probably because its being updated from one of the methods doing stuff.
    ''' The value has noth meaning, just use it to ensure that the resume is the correct one
    ''' with whatever isl was returned by the corresponding suspend.
    ''' </summary>
    Dim m_iSuspensionCntr As Integer = 0

    ''' <summary>
    ''' Class of this object.
    ''' </summary>
    Friend m_CmdEnumType As Type

    ''' <summary>
    ''' Reference to the object containing this command manager.
    ''' </summary>
    Friend m_container As CCmdManager_Repository

    ''' <summary>
    ''' Reference to the toolbar handler cmds in this cm
    ''' </summary>
    Friend m_toolBar As IToolBar

End Class

''' <summary>
''' Improves the ToolStripMenuItem Type with stuf related to command management.
''' </summary>
Class CToolStripMenuItem
    Inherits System.Windows.Forms.ToolStripMenuItem
    Implements ITsiControlled

    Private m_stext As String = ""

    Public Overridable ReadOnly Property p_Shortcut() As Keys Implements ITsiControlled.p_Shortcut
        Get
            Return Me.ShortcutKeys
        End Get
    End Property

    Public Sub Setup(ByVal sText As String)
        Me.Text = sText
        ' p_sText keeps the text given here. ProcessToolStrip copies it back into Text at each
        ' opening, so later direct changes to Text do not last.
        m_stext = sText
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="sText">Text of the resulting ToolStripMenuItem.</param>
    Public Sub New(ByVal sText As String)
        Me.Setup(sText)
    End Sub

    Public ReadOnly Property p_bIsEnabled() As Boolean Implements ITsiControlled.p_bIsEnabled
        Get
            ' Always False, so at opening this item is disabled.
            Return False
        End Get
    End Property

    Public ReadOnly Property p_bIsVisible() As Boolean Implements ITsiControlled.p_bIsVisible
        Get
            ' Always False, so the item is shown only on strips using
            ' ECmdItemVibility.AllwaysVisible.
            Return False
        End Get
    End Property

    Public Overridable ReadOnly Property p_sText() As String Implements ITsiControlled.p_sText
        Get
            Return m_stext
        End Get
    End Property

End Class

''' <summary>
''' Knows how to toggle the enabled state of it's commands contained
''' in the menu items.
''' Supports:
'''     Enabling disabling all commands.
'''     So, initially everything is disable.
'''     Changing, hidding, and adding listed commands to display....
''' </summary>
Class CMenuStrip
    Inherits ToolStripDropDownMenu

    Private m_CmdItemVibility As ECmdItemVibility = ECmdItemVibility.Managed

    Public Sub New(ByVal CmdItemVibility As ECmdItemVibility)
        MyBase.New()
        Me.m_CmdItemVibility = CmdItemVibility
    End Sub

    'Dissable per XP standards.
    Protected Overrides Sub OnOpening(e As System.ComponentModel.CancelEventArgs)
        ' The base call raises Opening first, then the items are refreshed. The result is not used
        ' here, so this drop-down opens even with no visible item.
        MyBase.OnOpening(e)
        modToolStripManagement.ProcessToolStrip(Me, Me.m_CmdItemVibility)
    End Sub

End Class

''' <summary>
''' Used to describe clickable titles and their links.
''' </summary>
Class CLinkDesc

    Friend m_sText As String = ""
    Friend m_sLink As String = ""

    Public Sub New(ByVal sText As String, ByVal sLink As String)
        Me.m_sText = sText
        Me.m_sLink = sLink
    End Sub

End Class

''' <summary>
''' Command for Help Menu Items.
''' Very costumized cmd.
''' </summary>
Class CCmd_Help
    Inherits CCmd

    Friend m_ldHelp As CLinkDesc

    Public Sub New(ByVal cmdManager As CCmdManager, ByVal idCmd As Integer, ByVal ldHelp As CLinkDesc, Optional ByVal sSubMenu As String = "")
        ' The text is built from the link text, for example "Search" gives "Help with Search...".
        ' Help commands have no icon (-1) and no shortcut.
        MyBase.New(cmdManager, "Help with " + ldHelp.m_sText + "...", idCmd, -1, ECmdType.Click, Keys.None, sSubMenu)
        Me.m_ldHelp = ldHelp
    End Sub

    Public Overrides Property p_bMenuItemVisible() As Boolean
        Get
            Return MyBase.p_bMenuItemVisible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.p_bMenuItemVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' True makes CCmd.Execute skip the handler and OnCmdIssued and return False. The menu item
    ''' does the work instead.
    ''' </summary>
    Public Overrides Function IsDealtWith() As Boolean
        Return True
    End Function

    ''' <value>True since available even when no file is opened.</value>
    Friend Overrides ReadOnly Property p_bAllwaysEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class

''' <summary>
'''     Represents an implementation of the command design pattern.
'''     
'''     Associates a command id to its 
'''         state: enabled or not,
'''         process-method: of which only one is enabled at a given time
'''         Receiver: of the command: Document, MainApp, etc...
'''     in a repositore defining app specific commands w/.
''' One CCmdManager object is associated with each command manager object.
''' </summary>
Friend Class CCmd
    Implements IEnable

    ''' <summary>
    ''' The command manager of this cmd
    ''' </summary>
    Friend m_CmdManager As CCmdManager

    ''' <summary>
    ''' Unique command id
    ''' </summary>
    Friend m_idCmd As Integer = -1

    ''' <summary>
    ''' Unique icon id
    ''' </summary>
    Friend m_idIcon As Integer = -1

    ''' <summary>
    ''' Cmd text, used in menu items.
    ''' </summary>
    Friend m_text As String = ""

    ''' <summary>
    ''' Shortcut
    ''' </summary>
    Friend m_shortcut As Keys = Keys.None

    ''' <summary>
    ''' True if the command is enabled
    ''' </summary>
    Private m_bEnabled As Boolean = False

    ''' <summary>
    ''' Cmd type.
    ''' </summary>
    Friend m_type As ECmdType = ECmdType.Separator

    ''' <summary>
    ''' True when the menu item should be visible.
    ''' </summary>
    Protected m_bMenuItemVisible As Boolean = True

    ''' <summary>
    ''' Used to assign a command to a file explorer node in the main form.
    ''' Must be the name of a file explorer node
    ''' </summary>
    Friend m_sSubMenu As String = ""

    ''' <summary>
    ''' To hand down any arguments (specify in the using the command).
    ''' </summary>
    Friend m_arg As Object

    Public Function IsEnabled() As Boolean Implements IEnable.IsEnabled
        Return Me.p_bEnabled
    End Function

    Public Overrides Function ToString() As String
        Return Me.m_text
    End Function

    ''' <summary>
    ''' Executes the command only if enabled
    ''' </summary>
    ''' <returns>True if the command was executed</returns>
    Friend Function Execute() As Boolean
        'let it RunTime error if not found...
        Dim res As Boolean = False
        If Not Me.IsDealtWith() Then
            ' Both a handler and the enabled state are required. OnCmdIssued below still runs when
            ' the command is not executed.
            If Not Me.m_CmdManager.p_CmdHandler Is Nothing And Me.p_bEnabled Then
                Me.Execute(Me.m_CmdManager.p_CmdHandler)
                res = True
            End If
            Me.OnCmdIssued()
        End If
        Return res
    End Function

    ''' <summary>
    ''' To be called directly only when forsing an execute, such as when a diferent handler is
    ''' doing the cmd whos command manager is active.
    ''' </summary>
    ''' <param name="CmdHandler">Object implementing the method for this command.</param>
    Public Sub Execute(ByVal CmdHandler As ICmdHandler)
        ' The toggle flips before the handler runs, so the handler sees the new state. This
        ' overload does not check p_bEnabled.
        If Me.m_type = ECmdType.Toggle Then Me.m_bToggled = Not Me.m_bToggled
        CmdHandler.DoCommand_Val(Me)
    End Sub

    ''' <summary>
    ''' Forms an string based on all data identifying this cmd.
    ''' </summary>
    ''' <returns>String.</returns>
    Public ReadOnly Property p_sToolTip() As String
        Get
            Dim s As String = Me.m_text
            If Me.m_shortcut <> Keys.None Then
                ' The name comes from the Shortcut enum, whose members equal Keys combinations, so
                ' Control+S gives "Save(CtrlS)". A combination with no Shortcut member gives
                ' Nothing, and the text ends in "()".
                s += "(" + System.Enum.GetName(GetType(System.Windows.Forms.Shortcut), Me.m_shortcut) + ")"
            End If
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Added to avoid multiple and stalled acknotledgment of incoming messages when receiving
    ''' messahges with objects likely to crash (raise exceptions).
    ''' </summary>
    Public Property p_bAck() As Boolean
        Get
            Return Me.m_bAck
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bAck = Value
        End Set
    End Property

    Private m_bAck As Boolean = True

    ''' <value>True if cmd is not supposed to be dependent of any file or app state.</value>
    Friend Overridable ReadOnly Property p_bAllwaysEnabled() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overridable Function IsDealtWith() As Boolean
        Return False
    End Function

    Public Overridable Property p_bMenuItemVisible() As Boolean
        Get
            Return Me.m_bMenuItemVisible
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bMenuItemVisible = Value
        End Set
    End Property

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="CmdManager">The command Manager of the command.</param>
    ''' <param name="idCmd">A unique num within this command manager.
    ''' Other command managers should not share this number.
    ''' One acceptable method is to create a command enum in
    ''' each managed class with the first entry being the number-
    ''' of-commands element, so that next class commands will get the
    ''' first command id larger than the command enums in the classes
    ''' they supersede.</param>
    ''' <param name="idIcon">Id of the icon in the image list to be
    ''' displayed for this command.  Forced assignment in order for
    ''' associating future coincident icons.</param>
    Public Sub New(ByVal CmdManager As CCmdManager, ByVal sText As String, ByVal idCmd As Integer, ByVal idIcon As Integer, ByVal CmdType As ECmdType, ByVal shortcut As Keys, Optional ByVal sSubMenu As String = "")
        Me.m_type = CmdType
        Me.m_CmdManager = CmdManager
        Me.m_idCmd = idCmd
        Me.m_idIcon = idIcon
        Me.m_shortcut = shortcut
        Me.m_text = sText
        Me.m_sSubMenu = sSubMenu
        ' This writes only the command's own flag. The manager's state is read in the getter.
        Me.p_bEnabled = False
    End Sub

    ''' <summary>
    ''' Be also sure to call OnCmdIssued( result = False ) on the CmdManager if not previously called.
    ''' </summary>
    Friend Shadows Sub OnCmdIssued()
        ' The manager's OnCmdIssued raises no event, to avoid re-entering menu redrawing.
        Me.m_CmdManager.OnCmdIssued()
    End Sub

    ''' <summary>
    ''' True if the command is enabled
    ''' </summary>
    Public Property p_bEnabled() As Boolean
        Get
            Dim bRet As Boolean = Me.m_bEnabled
            ' The command is enabled only if its own flag and its manager are both enabled. A
            ' command without a manager uses its own flag alone.
            If Not Me.m_CmdManager Is Nothing And bRet Then bRet = Me.m_CmdManager.p_bEnabled
            Return bRet
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bEnabled = Value
        End Set
    End Property

    Friend m_bToggled As Boolean = False

End Class

''' <summary>
''' Extends the shortcut menu standar control
''' </summary>
Class CContextMenuStrip
    Inherits ContextMenuStrip

    Private m_CmdItemVibility As ECmdItemVibility = ECmdItemVibility.Managed
    ''' <summary>
    ''' Should always have the reference of only one CContextMenuStrip
    ''' </summary>
    Friend m_iRefs As Integer = 0

    Public Shared Shadows Sub SetGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip, ByVal value As CContextMenuStrip)
        ' The variable is released from its old strip (count decremented, variable set to Nothing)
        ' before it is bound to value. Passing the same strip leaves the count unchanged, and a
        ' value of Nothing leaves the variable Nothing.
        If Not refContextMenuStrip Is Nothing Then refContextMenuStrip.ClearGeneralRef(refContextMenuStrip)
        If Not value Is Nothing Then value.SetGeneralRef(refContextMenuStrip)
    End Sub

    Private Shadows Sub ClearGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip)
        If Not refContextMenuStrip Is Nothing Then
            ' ByRef, so the caller's variable is cleared.
            refContextMenuStrip = Nothing
            Me.DecRef()
        End If
    End Sub

    Private Shadows Sub SetGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip)
        refContextMenuStrip = Me
        Me.IncRef()
    End Sub

    Public Sub New(ByVal CmdItemVibility As ECmdItemVibility)
        MyBase.New()
        Me.m_CmdItemVibility = CmdItemVibility
    End Sub

    ''' <summary>
    ''' The empty constructor the default constructor is overloaded.
    ''' this is padding, otherwise VB will not generate it.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub IncRef()
        Me.m_iRefs = Me.m_iRefs + 1
    End Sub

    Public Sub DecRef()
        Me.m_iRefs = Me.m_iRefs - 1
    End Sub

    ''' <summary>
    ''' Disconnets any  previous m_cmsTV from the ToolStrips and sets this one
    ''' </summary>
    Public Overloads Sub SetRef(ByVal c As Control)
        If Not c Is Nothing Then
            With c
                ' Passing the property ByRef copies the result back, so this clears it and
                ' decrements the old strip's count. Setting the same strip again gives a net count
                ' change of zero.
                SetToNothing(.ContextMenuStrip)
                c.ContextMenuStrip = Me
                Me.IncRef()
            End With
        End If
    End Sub

    'Dissable per XP standards.
    Protected Overrides Sub OnOpening(e As System.ComponentModel.CancelEventArgs)
        MyBase.OnOpening(e)
        ' Opening is cancelled when no item would be visible, which also overrides any Cancel
        ' value set by Opening handlers.
        e.Cancel = Not modToolStripManagement.ProcessToolStrip(Me, Me.m_CmdItemVibility)
    End Sub

End Class

End Namespace
