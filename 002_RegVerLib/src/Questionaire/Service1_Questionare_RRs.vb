' Builds the lists of rejection reasons that a questionnaire offers, each entry pairing display
' text with an ERejectionReason value. The base class keeps the entries in a VB Collection in the
' order they are added. Each product's subclass fills it in its constructor.
Namespace Questionaire
''' <summary>
''' Full reason list for BrabeVik. It includes the TooExpensive and DevloperConcernes entries that
''' WaspPad does not offer.
''' </summary>
Public Class CRejectionReasons_BrabeVik
  Inherits					CRejectionReasons


	Public Sub New()
		' The None entry comes first as the prompt shown before a choice is made.
		Add("Please select one.", ERejectionReason.None)
		Add("Couldn't understand it.", ERejectionReason.CouldntUnderstandIt)
		Add("Lacks one or more features that I need.", ERejectionReason.DidntHaveOneOrMoreSpecificFeaturesThatIWanted)
		Add("I don't have any use for it.", ERejectionReason.DontHaveAnApplicationForIt)
		Add("I'm not confident of its reliability.", ERejectionReason.NotConfidentOfItsReliability)
		Add("Its not what I expected.", ERejectionReason.NotWhatIExpected)
		Add("Its too expensive.", ERejectionReason.TooExpensive)
		Add("I have concernes about the developer/publisher.", ERejectionReason.DevloperConcernes)
		Add("Other.", ERejectionReason.Other)
	End Sub
End Class

Public Class CRejectionReasons
	''' <summary>
	''' Keyed by CStr of the enum value, so each reason can appear only once. A second Add of the
	''' same value makes Collection.Add throw an ArgumentException.
	''' </summary>
	Public 						m_zRejectionReasons As New Collection()				' of CRejectionReason

	Sub New()
	End Sub

	''' <summary>
	''' Friend, so lists can be filled only from within this assembly.
	''' </summary>
	Friend Sub Add(ByVal sName As String, ByVal RejectionReason As ERejectionReason)
		m_zRejectionReasons.Add(New CRejectionReason(sName, RejectionReason), CStr(RejectionReason))
	End Sub

End Class

''' <summary>
''' WaspPad list: the BrabeVik entries without TooExpensive and DevloperConcernes, in the same order.
''' </summary>
Public Class CRejectionReasons_WaspPad
  Inherits					CRejectionReasons


	Public Sub New()
		Add("Please select one.", ERejectionReason.None)
		Add("Couldn't understand it.", ERejectionReason.CouldntUnderstandIt)
		Add("Lacks one or more features that I need.", ERejectionReason.DidntHaveOneOrMoreSpecificFeaturesThatIWanted)
		Add("I don't have any use for it.", ERejectionReason.DontHaveAnApplicationForIt)
		Add("I'm not confident of its reliability.", ERejectionReason.NotConfidentOfItsReliability)
		Add("Its not what I expected.", ERejectionReason.NotWhatIExpected)
		Add("Other.", ERejectionReason.Other)
	End Sub
End Class

''' <summary>
''' ToString returns the display text so a list control shows it, while p_RejectionReason gives the
''' value to store.
''' </summary>
Public Class CRejectionReason
	Public						m_sName As String
	Public 						m_Value As ERejectionReason = ERejectionReason.None

	Sub New(ByVal sName As String, ByVal RejectionReason As ERejectionReason)
		m_sName = sName
		m_Value = RejectionReason
	End Sub

	Public Overrides Function ToString() As String
		Return m_sName
	End Function

	Public ReadOnly Property p_RejectionReason As ERejectionReason
		Get
			Return m_Value
		End Get
	End Property
End Class
End Namespace
