' Base search thread whose constructor wraps the single location string in a one-entry CStringCol
' through MakeLocations and passes it, with the extensions, to CThread. Its IDelegateSearcher
' callbacks are empty, so file and directory notifications do nothing at this level.
Namespace Data
Class CThreadSearch : Inherits CThread
	Implements IDelegateSearcher

	Public Sub New(ByVal sLocations As String, ByVal SpecificExtensions As CExtensions, ByVal bSearchSubFolders As Boolean)
		MyBase.New(MakeLocations(sLocations), SpecificExtensions)
	End Sub

	Private Shared Function MakeLocations(ByVal sLocations As String) As CStringCol
		Dim cLocations As New CStringCol
		cLocations.AddString(sLocations)
		Return cLocations
	End Function


#Region "Implements IDelegateSearcher"
	Public Sub OnAddFile(ByVal sFilePath As String) Implements IDelegateSearcher.OnAddFile
	End Sub
	Public Sub OnAddDirectory(ByVal sDirectoryPath As String, ByVal bHasAccess As Boolean, ByVal bIsEmpty As Boolean) Implements IDelegateSearcher.OnAddDirectory
	End Sub
#End Region

End Class
End Namespace
