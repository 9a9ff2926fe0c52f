' An event-argument type that adds nothing to System.EventArgs.
Namespace general
Friend Class CEVentArgs_ExtSigUsrAct
    Inherits System.EventArgs
End Class
End Namespace
