' Runs index creation as a CThreadSearch whose DoSearch is redirected to a walk. After a short
' pause, the walk reads the input context as a CStringCol and runs a CSearcher over each location,
' passing this thread as the callback.
Imports System.Threading

Namespace Data
Class CThreadIndexCreation : Inherits CThreadSearch
	Implements IThreadIndexCreation

	Public Sub New(ByVal sLocations As String, ByVal SpecificExtensions As CExtensions, ByVal bSearchSubFolders As Boolean)
		MyBase.New(sLocations, SpecificExtensions, bSearchSubFolders)
	End Sub

#Region "Overrid referennce thread"
	Protected Overrides Sub DoSearch()
		DoIndexCreation()
	End Sub


	Private Sub DoIndexCreation()
		Try
			' Prepare
			Thread.Sleep(500)
			' Search some locations
			Dim c_Locations As CStringCol = CType(m_oContextIn, CStringCol)
			Dim s As String
			' Only a thread abort is caught here; any other failure in the loop propagates.
			For Each s In c_Locations.p_zoStrings
				' Search a location
				Dim searcher As New CSearcher(s, Me)
				searcher.Search()
			Next
		Catch zEX As System.Threading.ThreadAbortException
			' ResetAbort cancels the automatic rethrow, so the thread ends normally with no output
			' and an Aborted status.
			m_oContextOut = Nothing
			Thread.Sleep(500)
			Thread.ResetAbort()
			p_TerminationStatus = EProgressStatus.Aborted
		End Try
	End Sub

	Public Overloads Overrides Function OnExitValidation() As Boolean
		Return True
	End Function

#End Region


End Class
End Namespace
