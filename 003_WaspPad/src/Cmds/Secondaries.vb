' Provides tool-strip menu items bound to commands or help topics, and a repository that holds
' command managers by id. Registering a manager gives it the repository as its container and, when
' the manager has a toolbar, adds that toolbar to the toolbar window under a group. Enabling or
' disabling a manager attaches or detaches its command handler and then shows or hides its
' toolbar. Command menu items listen to their manager's events to refresh their enabled, checked,
' visible and text state, and run their command when clicked. Shortcut keys are offered to the
' enabled managers until one of them handles the key.
Option Explicit On 
Option Strict On

Imports System.Windows.Forms.Design
Imports WaspPad.general
Imports  WaspPad.Cmds

Namespace Cmds
	
	''' <summary>
	''' Menu item with an id and an empty policy. Subclasses decide visibility and enabling by
	''' overriding InherentlyVisible and InherentlyEnabled, which OnReviewVisibility applies.
	''' </summary>
	Friend Class CTSMenuItem
		Inherits ToolStripMenuItem
		Implements ITsiControlled
		
		''' <summary>
		''' Set only by the full constructor, which also uses it as the control Name; it stays ""
		''' for items built with the parameterless constructor.
		''' </summary>
		Friend m_sId As String = ""
		Friend m_EmptyPolicy As EEmptyPolicy = EEmptyPolicy.Visible
		''' <summary>
		''' Only CTSMenuItem_Cmd reads this flag, and it keeps the item visible even when the
		''' command hides its menu item.
		''' </summary>
		Friend m_bAllwaysVisible As Boolean = False
        ''' <summary>
        ''' Holds the text given to the constructor, which p_sText returns even if Text is changed
        ''' later.
        ''' </summary>
        Friend m_sText As String = ""
		
        Sub New()
			
		End Sub
		
		Protected Overrides Sub OnClick(ByVal e As EventArgs)
			MyBase.OnClick(e)
		End Sub
		
		Public Overrides Function ToString() As String
			Return Me.Text
		End Function
		
		
		''' <summary>
		''' Subclasses call the parameterless constructor instead, so their policy keeps its default
		''' of Visible.
		''' </summary>
		Public Sub New(ByVal sId As String, ByVal sText As String, ByVal EmptyPolicy As EEmptyPolicy)
			MyBase.New(sText)
			m_sId = sId
			m_EmptyPolicy = EmptyPolicy
			Me.Enabled = Not (EmptyPolicy = EEmptyPolicy.Enabled)
			' The item starts hidden only under the Invisible policy.
			Me.Visible = Not (EmptyPolicy = EEmptyPolicy.Invisible)
			Me.Name = sId
			m_sText = sText
		End Sub
		
		
		Friend Overridable Function InherentlyVisible() As Boolean
			Return True
		End Function
		
		
		Friend Overridable Function InherentlyEnabled() As Boolean
			Return True
		End Function
		
		
		''' <summary>
		''' Reapplies the overridable rules to the control; in this base class both rules return
		''' True, so any starting policy is replaced by visible and enabled.
		''' </summary>
		Friend Overridable Sub OnReviewVisibility()
			Me.Visible = InherentlyVisible
			Me.Enabled = InherentlyEnabled
		End Sub
		
		
		''' <summary>
		''' The interface reports the inherent rules, not the control's current Enabled or Visible
		''' values.
		''' </summary>
		Public Overridable ReadOnly Property p_bIsEnabled() As Boolean Implements ITsiControlled.p_bIsEnabled
			Get
				Return InherentlyEnabled
			End Get
		End Property
		
		
		Public Overridable ReadOnly Property p_bIsVisible() As Boolean Implements ITsiControlled.p_bIsVisible
			Get
				Return InherentlyVisible
			End Get
		End Property
		
		
        Public Overridable ReadOnly Property p_sText() As String Implements ITsiControlled.p_sText
            Get
                Return m_sText
            End Get
        End Property
		
		
		Public Overridable ReadOnly Property p_Shortcut() As Keys Implements ITsiControlled.p_Shortcut
			Get
				Return Me.ShortcutKeys
			End Get
		End Property
	End Class
	
	Friend Class CTSMenuItem_Help
		Inherits CTSMenuItem
		
		Private m_sHelpLink As String
		Private m_main As Main

        Sub New(ByVal ldHelp As CLinkDesc, ByVal mainForm As Main)
            MyBase.new()
			Setup(ldHelp)
			m_main = mainForm
		End Sub
		
        Sub New()
			MyBase.new()
		End Sub
		
		Public Sub Setup(ByVal ldHelp As CLinkDesc)
			' The link is later passed as a help topic id; a description whose text is "Search"
			' gives the caption "Help with Search...".
			m_sHelpLink = ldHelp.m_sLink
			Me.Text = "Help with " & ldHelp.m_sText & "..."
		End Sub
		
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
			' The Or keeps any flags already set, and the flag is recorded on every click, even
			' when no main form is held.
			RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.kuiDemandOnlineHelp
			If m_main IsNot Nothing Then
                ' Items built without a main form show no help, but the Click event is still
                ' raised below.
                Help.ShowHelp(m_main, m_main.p_sHelpFilePath, HelpNavigator.TopicId, m_sHelpLink)
			End If
            MyBase.OnClick(e)
		End Sub
		
		Friend Overrides Function InherentlyEnabled() As Boolean
			Return True
		End Function
		
		Friend Overrides Function InherentlyVisible() As Boolean
			Return True
		End Function
	End Class
	
	Friend Class CTSMenuItem_SubMenu
		Inherits CTSMenuItem
		
		Public Overrides ReadOnly Property p_bIsEnabled() As Boolean
			Get
                Stop
				Return False
			End Get
		End Property


        Public Overloads Overrides ReadOnly Property p_bIsVisible() As Boolean
            Get
                Stop
                Return False
            End Get
        End Property


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal sText As String)
            MyBase.new()
			Me.Text = sText
		End Sub
	End Class
	
	Friend Class CTSMenuItem_Cmd
		Inherits CTSMenuItem
		
		''' <summary>
		''' WithEvents lets the handlers below respond to this manager's events; Setup assigns it.
		''' </summary>
		Private WithEvents m_CmdManager As CCmdManager
		Private m_cmd As CCmd
		
		''' <summary>
		''' This property and p_sText read the command directly, so they need Setup to have run
		''' first.
		''' </summary>
		Public Overrides ReadOnly Property p_Shortcut() As Keys
			Get
				Return m_cmd.m_shortcut
			End Get
		End Property
		
		
		Public Overrides ReadOnly Property p_sText() As String
			Get
				Return m_cmd.m_text
			End Get
		End Property
		
		
		Friend Overrides Function InherentlyVisible() As Boolean
			Return m_cmd.p_bMenuItemVisible Or m_bAllwaysVisible
		End Function
		
		
		Friend Overrides Function InherentlyEnabled() As Boolean
			Return m_cmd.p_bEnabled Or m_cmd.p_bAllwaysEnabled
		End Function
		
		
        Sub New(ByVal Cmd As CCmd, ByVal sText As String)
            MyBase.new()
			Setup(Cmd, sText)
		End Sub
		
        Sub New()
            MyBase.new()
        End Sub
		
		Public Sub Setup(ByVal Cmd As CCmd, ByVal sText As String)
			m_CmdManager = Cmd.m_CmdManager
			m_cmd = Cmd
			Me.Text = sText
			Me.ShortcutKeys = Cmd.m_shortcut
			' An image is taken only when the manager has an image list and the icon index is not
			' negative.
			If (Not Cmd.m_CmdManager.m_imagelist Is Nothing) And (Cmd.m_idIcon >= 0) Then
				Me.Image = Cmd.m_CmdManager.m_imagelist.Images.Item(Cmd.m_idIcon)
			End If
			' The item starts hidden and enabled; the manager's review events set its real state
			' later.
			Me.Visible = False
			Me.Enabled = True
		End Sub
		
        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            ' The Click event is raised before the command runs; an item that was never set up
            ' only raises Click.
            MyBase.OnClick(e)
			If m_cmd IsNot Nothing Then
				m_cmd.Execute()
			End If
		End Sub
		
		Private Sub m_CmdManager_Event_EnablingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CmdManager.Event_EnablingChanged
			' Checked mirrors the command's toggle state, and OnReviewVisibility then applies both
			' visibility and enabling through the overridable rules.
			Me.Enabled = (m_cmd.p_bEnabled Or m_cmd.p_bAllwaysEnabled)
			Me.Checked = m_cmd.m_bToggled
			OnReviewVisibility()
		End Sub
		
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			' Clearing the WithEvents field detaches the handlers, so the manager's later events
			' no longer reach this disposed item.
			m_CmdManager = Nothing
			MyBase.Dispose(disposing)
		End Sub
		
		
		Private Sub m_CmdManager_Event_MenuItemsNeedReview(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CmdManager.Event_MenuItemsNeedReview
			OnReviewVisibility()
			' A review also refreshes the caption from the command's current text.
			Me.Text = m_cmd.m_text
		End Sub
	End Class
	
	Friend Class CCmdManager_Repository
		
		''' <summary>
		''' Command managers are looked up by their id string.
		''' </summary>
		Private m_zCmdManagers As New CHashtable
		Friend m_ToolBarWindow As WToolBarWindow
		Private m_MainMenu As MenuStrip
		
		Friend Event Event_CmdIssued As EventType_NoArgs
		
		Friend Sub InitToolStrip(ByVal sIdCmdManager As String, ByVal ts As ToolStrip, ByVal mainForm As Main)
			Dim cm As CCmdManager = GetCmdManager(sIdCmdManager)
			If cm IsNot Nothing Then
				cm.InitToolStrip(ts, mainForm)
			Else
				' An unknown id goes to the debug stop and no tool strip is set up.
				modDebuging.gStop()
			End If
		End Sub
		
		''' <summary>
		''' Managers are tried in table order; disabled ones are skipped, the first enabled manager
		''' that handles the key ends the search, and False means none did, including when the table
		''' is empty.
		''' </summary>
		Public Function ProcessCmdKeys(ByVal keyData As Keys) As Boolean
			Dim cm As CCmdManager
			Dim en As IDictionaryEnumerator = m_zCmdManagers.GetEnumerator()
			While en.MoveNext()
				cm = CType(en.Current, CCmdManager)
				If cm.p_bEnabled AndAlso cm.ProcessCmdKeys(keyData) Then
					Return True
				End If
			End While
			Return False
		End Function
		
		Friend Sub OnCmdIssued()
			RaiseEvent Event_CmdIssued(Me, New EventArgs())
		End Sub
		
		''' <summary>
		''' Works like RegisterCmdManager but never touches the toolbar window, so the manager
		''' belongs to no toolbar group.
		''' </summary>
		Friend Sub RegisterCmdManagerWithoutToolBar(ByVal cm As CCmdManager)
			cm.SetContainer(Me)
			m_zCmdManagers.Add(cm, cm.m_sID)
		End Sub
		
		Friend Sub RegisterCmdManager(ByVal cm As CCmdManager, ByVal sGroup As String)
			cm.SetContainer(Me)
			m_zCmdManagers.Add(cm, cm.m_sID)
			If cm.GetToolBar() IsNot Nothing Then
				' This needs the toolbar window passed to the constructor.
				m_ToolBarWindow.RegisterToolBar(cm.GetToolBar(), sGroup)
			End If
		End Sub
		
		Public Sub New(ByVal ToolBarWindow As WToolBarWindow)
			m_ToolBarWindow = ToolBarWindow
		End Sub
		
		Public Function GetCmdManager(ByVal sID As String) As CCmdManager
			Return CType(m_zCmdManagers(sID), CCmdManager)
		End Function
		
		Public Function DisableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager
			Dim cm As CCmdManager = GetCmdManager(sID)
			' Only the handler currently attached can disable the manager; a call made with any
			' other handler changes nothing.
			If cm IsNot Nothing AndAlso CmdHandler Is cm.p_CmdHandler Then
				cm.p_CmdHandler = Nothing
				cm.p_bEnabled = False
				EnsureCmdManagerVisibility(sID)
			End If
			Return Nothing
		End Function
		
		Public Function EnableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager
			Dim cm As CCmdManager = GetCmdManager(sID)
			If cm IsNot Nothing Then
				' Any previously attached handler is replaced.
				cm.p_CmdHandler = CmdHandler
				cm.p_bEnabled = True
				EnsureCmdManagerVisibility(sID)
			End If
			Return cm
		End Function
		
		''' <summary>
		''' The toolbar registered under the same id is shown or hidden to match p_bVisibleToUser,
		''' and nothing happens when either the manager or the toolbar window is missing.
		''' </summary>
		Friend Sub EnsureCmdManagerVisibility(ByVal sId As String)
			Dim cm As CCmdManager = GetCmdManager(sId)
			If Not (cm Is Nothing) And Not (m_ToolBarWindow Is Nothing) Then
				If cm.p_bVisibleToUser Then
					m_ToolBarWindow.ShowToolBar(sId)
				Else
					m_ToolBarWindow.HideToolBar(sId)
				End If
			End If
		End Sub
	End Class
End Namespace
