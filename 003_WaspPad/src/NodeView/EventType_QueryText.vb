' Delegate for QueryText handlers taking a sender and CEventArgs_QueryText; Friend keeps it inside
' this assembly.
Option Explicit On
Option Strict On
Namespace NodeView
  Friend Delegate Sub EventType_QueryText(ByVal sender As Object, _
                           ByVal e As CEventArgs_QueryText)
End Namespace
