''' <summary>
''' Edit command IDs: clipboard actions, Find, FindNext and Properties.
''' </summary>
Friend Enum ECmdsEdit
	Cut
	Copy
	Paste
	Find
	FindNext
	Properties
   End Enum
