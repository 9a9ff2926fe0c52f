''' <summary>
''' Debug commands, such as resetting registration or opening the temp folder.
''' </summary>
Friend Enum ECmdsDebug
	ResetRegistration
	ResetNewCheck
	TestUninstall
	TestStart
	ClearNewsCheckDate
       OpenTempFolder
       OpenInOldFormat
End Enum
