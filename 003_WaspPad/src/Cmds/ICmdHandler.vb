' Contract for running a command, given either as a CCmd or as string ID, command number and
' context.
Namespace Cmds
	Friend Interface ICmdHandler
		Sub DoCommand_Val(ByVal cmd As CCmd)
		Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object)

	End Interface
End Namespace
