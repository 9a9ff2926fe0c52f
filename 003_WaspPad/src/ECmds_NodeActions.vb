''' <summary>
''' Node action command IDs for sorting or clearing a sublist.
''' </summary>
Friend Enum ECmds_NodeActions
       SortSublist
       ClearSublist
   End Enum
