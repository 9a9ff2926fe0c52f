' Enums for the node view, covering hit testing, selection, drawing passes, expansion, row-list
' results and node flags.
Namespace NodeView
	Friend Enum EActualBlockHit
		Unkown
		Yes
		No
	End Enum

	Friend Enum EBackgroundStatus
		Empty
		Highlighted
		Filled
	End Enum

	Friend Enum EDeletionType
		Delete
		Create
	End Enum

	Friend Enum EExpansionType
		Open
		Close
	End Enum

	Friend Enum EFirstOnLine
		Yes
		No
	End Enum

	Friend Enum EFontStyle
		None
		Bold
		Italic
	End Enum

	Friend Enum EHeaderSelectionType
		NotSelected
		Before
		WholeNode
		WholeContent
		After
		PartialContent
	End Enum

	Friend Enum ELineHitType
		OffTop
		OnFace
		OffBottom
	End Enum

	''' <summary>
	''' Values are the separate bits 8, 16 and 32, so they combine: ForcedExpansion Or Invallid is
	''' 24.
	''' </summary>
	Friend Enum ENodeFlags
		ForcedExpansion = 8
		Invallid = 16
		SizeComporomized = 32
	End Enum

	Friend Enum ENodeHitBit
		None
		Face
		Expander
		Handle
		Body
	End Enum

	Friend Enum EPartialSelectinDir
		None
		ContentStart
		ContentEnd
		ContentBoth
		Node
	End Enum

	Friend Enum EPass
		Background
		MiddleGround
		ForeGround
	End Enum

	Friend Enum EPostSelection
		No
		Yes
	End Enum

	''' <summary>
	''' Policy for resuming at zero: always, never, or only if missed.
	''' </summary>
	Friend Enum EResumeAtZeroPolicy
		Allways
		Never
		IfMissed
	End Enum

	''' <summary>
	''' Outcomes of a row-list point lookup; the render result has no Miss.
	''' </summary>
	Friend Enum ERowListGetPointResult
		Miss
		Hit
		RanOffTheBottom
	End Enum

	Friend Enum ERowListRenderResult
		OK
		RanOffTheBottom
	End Enum
End Namespace
