''' <summary>
''' Command IDs for selection and node actions, from Indent through AddColumn.
''' </summary>
Friend Enum ECmdsSelection
	Indent
	Outdent
       DeleteNodes
       EnlargeList
       ShrinkList
       MoveNodeUp
       MoveNodeDown
       SortSublistUp
       SortSublistDown
       Focus
       FocusOnRoot
       AddColumn
   End Enum
