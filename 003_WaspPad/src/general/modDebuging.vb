' Gives code a single call that breaks into the debugger.
Namespace general
Module modDebuging
    Public Sub gStop()
        System.Diagnostics.Debugger.Break()
    End Sub

End Module
End Namespace
