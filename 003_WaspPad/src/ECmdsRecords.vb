''' <summary>
''' Undo and redo command IDs, with values 0 and 1.
''' </summary>
Friend Enum ECmdsRecords
	Undo
	Redo
   End Enum
