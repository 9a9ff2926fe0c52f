' A public delegate for events that pass only a sender and a plain EventArgs.
Namespace general
Public Delegate Sub EventType_NoArgs(ByVal sender As Object, ByVal e As Global.System.EventArgs)
End Namespace
