''' <summary>
''' Stored value IDs numbered from 13: LastSavePath is 13, LastLoadPicturePath 18.
''' </summary>
Friend Enum ERegValues
	LastSavePath = 13
	DefaultFileMode
	DefaultFilePath
	LastLoadPath
	SystemFileCreated
	LastLoadPicturePath
End Enum
