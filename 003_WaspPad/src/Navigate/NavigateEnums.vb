' Navigation enums: action source, nav source, key or wheel move, modifiers.
Namespace Navigate
	Friend Enum EActionSource
		User
		Application
	End Enum

	Friend Enum ENavSource
		NonSpecific
		EditControl
	End Enum

	Friend Enum ENavType
		Tab
		Ret
		Esc
		Up
		Down
		Left
		Right
		PgUp
		PgDown
		None
		Home
		Nd
		MouseWheel
	End Enum

	''' <summary>
	''' Qualifiers are single bits, so Shift and Cntrl together make 3.
	''' </summary>
	Friend Enum EQualifiers
		None = 0
		Shift = 1
		Cntrl = 2
		Alt = 4
	End Enum
End Namespace
