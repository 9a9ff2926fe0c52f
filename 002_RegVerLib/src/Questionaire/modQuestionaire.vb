' Shows the rejection questionnaire as a modal dialog over a parent form. One entry point shows it
' only while the product is not marked paid for, and the test entry point shows it every time.
Namespace Questionaire
Public Module modQuestionaire

	Public 						g_FeatureFlags As FWaspPadFeatureFlags = FWaspPadFeatureFlags.None

	Public Sub DealWithTerminalQuestionaireOportunity(ByVal formParent As System.Windows.Forms.Form, _
		ByVal RR As CRejectionReasons, _
		 ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)
		' Reads the PaidFor registry flag on each call, so the app name must already be set on
		' g_RegVerLibReg.
		If Not modRegistry.p_bIsPaidfor Then
			Dim	formQuestionaire As New WQuestionaire(RR, idProduct, sProductName, sVersion)
			formQuestionaire.ShowDialog(formParent)
		End If
	End Sub

	Public Sub TestTerminalQuestionaireOportunity(ByVal formParent As System.Windows.Forms.Form, _
		ByVal RR As CRejectionReasons, _
		 ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)
			Dim	formQuestionaire As New WQuestionaire(RR, idProduct, sProductName, sVersion)
			formQuestionaire.ShowDialog(formParent)
	End Sub
End Module
End Namespace
