''' <summary>
''' File command IDs; PrevCon_1 to PrevCon_10 take values 1 to 10, so New is 11.
''' </summary>
Friend Enum ECmdsFile
	PrevCon_1 = 1
	PrevCon_2
	PrevCon_3
	PrevCon_4
	PrevCon_5
	PrevCon_6
	PrevCon_7
	PrevCon_8
	PrevCon_9
	PrevCon_10
	[New]
	[Open]
	Close
	Save
	SaveAs
	AbandonChanges
	Quit
	Help
	PrintOption_PageSetup
	PrintPreview
	Print
   End Enum
