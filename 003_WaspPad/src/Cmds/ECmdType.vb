' Kinds of command item: Toggle, Click or Separator.
Namespace Cmds

	Friend Enum ECmdType
		Toggle
		Click
		Separator
	End Enum
End Namespace
