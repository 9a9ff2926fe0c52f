' Handler signature for navigation events carrying a CEventArgs_Navigate.
Namespace Navigate
	Friend Delegate Sub EventType_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate)
End Namespace
