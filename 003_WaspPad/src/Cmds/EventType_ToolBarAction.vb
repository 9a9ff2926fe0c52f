' Handler signature for toolbar action events carrying a CEventArgs_ToolBar.
Namespace Cmds
	Friend Delegate Sub EventType_ToolBarAction(ByVal sender As Object, ByVal e As CEventArgs_ToolBar)
End Namespace
