' Three policy values for an empty case: Enabled, Visible or Invisible.
Namespace Cmds

	Friend Enum EEmptyPolicy
		Enabled
		Visible
		Invisible
	End Enum
End Namespace
