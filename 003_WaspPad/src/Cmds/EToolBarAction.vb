' Toolbar actions: MadeAgailable, Withdrawn, StartGroup and EndGroup.
Namespace Cmds
	Friend Enum EToolBarAction
		MadeAgailable
		Withdrawn
		StartGroup
		EndGroup
	End Enum
End Namespace
