''' <summary>
''' Insert command IDs for URL, Chckbox, Picture and Clip.
''' </summary>
Friend Enum ECmdsInsert
	URL
	Chckbox
	Picture
	Clip
   End Enum
