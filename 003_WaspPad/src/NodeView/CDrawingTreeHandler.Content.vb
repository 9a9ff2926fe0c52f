' The part of CDrawingTreeHandler that builds content objects by type. Only Text yields a
' CContent_Text; any other type throws inside the Try. The throw is caught there, so the method
' fails a debug assertion and returns Nothing instead of raising an exception.
Imports System.Math
Imports WaspPad.NoteTree
Imports System.Windows.Forms
Imports WaspPad.NodeView
Namespace NodeView
Partial Class CDrawingTreeHandler

#Region "Cache"
	Private Shared m_szUnderline As New Size(0, 1)
#End Region

	
	Friend Function CreateNewContent(ByVal eContent As NoteTree.EContentType) As IContent
		Try
			Select Case eContent
				Case NoteTree.EContentType.Text : Return New NoteTree.CContent_Text
				Case Else : Throw New System.ArgumentOutOfRangeException
			End Select
		Catch ex As System.ArgumentOutOfRangeException
			Debug.Fail(ex.Message)
			Return Nothing
		End Try
	End Function

End Class
End Namespace
