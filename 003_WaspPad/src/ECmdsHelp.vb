''' <summary>
''' Help command IDs; Contents to MenuHelps are 0 to 2, AboutWasppad 50, Tutorial 100.
''' </summary>
Friend Enum ECmdsHelp
	Contents
	Index
	MenuHelps
	AboutWasppad = 50
	Tutorial = 100
   End Enum
