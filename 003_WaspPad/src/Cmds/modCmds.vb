' A module-wide registry of command managers, keyed by id. Key presses and shortcut checks are
' offered to the registered managers. EnableCmdManager binds a manager to a command handler and
' turns it on. DisableCmdManager undoes that only for the handler that holds it now. OnCmdIssued
' raises the shared Event_CmdIssued for any listeners.
Imports WaspPad.general

Namespace Cmds
Friend Module modCmds
    Private m_zCmdManagers As New CHashtable

    Friend Const k_sCheckType_CmdMngrReposatry As String = "CmdMngrReposatry"
    Friend Event Event_CmdIssued As EventType_NoArgs
    Private m_MainMenu As MenuStrip

    Public Function IsSeparator(ByVal tsi As ToolStripItem) As Boolean
        Return tsi.GetType() Is GetType(ToolStripSeparator)
    End Function
    Friend Function IsShortcut(ByVal sc As Keys) As Boolean
        Dim cmdm As CCmdManager

        ' This counts every registered manager, enabled or not, when deciding whether a key is a
        ' shortcut.
        For Each cmdm In m_zCmdManagers
            If cmdm.IsShortcut(sc) Then
                Return True
            End If
        Next
        Return False
    End Function
    Friend Sub InitToolStrip(ByVal sIdCmdManager As String, ByVal ts As ToolStrip, ByVal main As Main)
        Dim cm As CCmdManager = GetCmdManager(sIdCmdManager)
        If cm IsNot Nothing Then
            cm.InitToolStrip(ts, main)
        Else
            ' An id with no registered manager hits Stop, which breaks into the debugger.
            Stop
        End If
    End Sub
    Public Function ProcessCmdKeys(ByVal keys As System.Windows.Forms.Keys) As Boolean
        Dim cmdm As CCmdManager

        ' Disabled managers are skipped, and the first manager that handles the keys ends the
        ' search.
        For Each cmdm In m_zCmdManagers
            If cmdm.p_bEnabled Then
                If cmdm.ProcessCmdKeys(keys) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Friend Sub OnCmdIssued()
        RaiseEvent Event_CmdIssued(Nothing, New EventArgs())
    End Sub

    Friend Sub RegisterCmdManagerWithoutToolBar(ByVal cm As CCmdManager)
        m_zCmdManagers.Add(cm, cm.m_sID)
    End Sub
    Friend Sub RegisterCmdManager(ByVal cm As CCmdManager, ByVal sGroup As String)
        m_zCmdManagers.Add(cm, cm.m_sID)
    End Sub
    Public Function GetCmdManager(ByVal sID As String) As CCmdManager
        Return CType(m_zCmdManagers.Item(sID), CCmdManager)
    End Function

    Public Function DisableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager
        Dim cm As CCmdManager

        cm = GetCmdManager(sID)
        If Not cm Is Nothing Then
            ' Only the handler the manager is bound to can disable it, so a handler that is
            ' leaving cannot turn off a manager another handler has since taken.
            If cm.p_CmdHandler Is CmdHandler Then
                cm.p_CmdHandler = Nothing
                cm.p_bEnabled = False
                EnsureCmdManagerVisibility(sID)
            End If
        End If
        Return Nothing
    End Function
    Public Function EnableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager
        Dim cm As CCmdManager

        cm = GetCmdManager(sID)
        If cm IsNot Nothing Then
            ' Any handler bound before is replaced without notice.
            cm.p_CmdHandler = CmdHandler
            cm.p_bEnabled = True
            EnsureCmdManagerVisibility(sID)
        End If
        Return cm
    End Function

    Friend Sub EnsureCmdManagerVisibility(ByVal sId As String)
        Dim cm As CCmdManager

        cm = GetCmdManager(sId)
    End Sub


End Module
End Namespace
