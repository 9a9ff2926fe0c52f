' Contract for any object that reports whether it is currently enabled.
Namespace Cmds
	Friend Interface IEnable
		Function IsEnabled() As Boolean
	End Interface
End Namespace
