' Delegate for handlers taking a sender and a CEVentArgs_ExtSigUsrAct; Friend keeps it inside this
' assembly.
Option Explicit On
Option Strict On
Imports WaspPad.general
Namespace general
  Friend Delegate Sub EventType_ExtSigUsrAct(ByVal sender As Object, _
                           ByVal e As CEVentArgs_ExtSigUsrAct)
End Namespace
