''' <summary>
''' View command IDs: AllwaysOnTop, ZoomIn and ZoomOut.
''' </summary>
Friend Enum ECmdsView
	AllwaysOnTop
	ZoomIn
	ZoomOut
   End Enum
