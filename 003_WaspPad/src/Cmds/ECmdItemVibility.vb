' Lists two visibility modes for a command item: AllwaysVisible or Managed.
Namespace Cmds
	Friend Enum ECmdItemVibility
		AllwaysVisible
		Managed
	End Enum
End Namespace
