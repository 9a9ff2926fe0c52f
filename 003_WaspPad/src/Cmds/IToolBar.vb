' Contract a toolbar offers the command system: its control, string ID and button collection, a
' CCmdManager setter, and methods to add commands or separators.
Namespace Cmds
Friend Interface IToolBar
    ReadOnly Property p_Control() As System.Windows.Forms.Control
    ReadOnly Property p_sID() As String
    Sub SetCmdManager(ByVal CmdManager As CCmdManager)
    ReadOnly Property p_buttons() As ToolBar.ToolBarButtonCollection
    ' For RegularToolBars
    Sub AddCommand(ByVal cmd As CCmd)
    Sub AddSeparator()
End Interface
End Namespace
