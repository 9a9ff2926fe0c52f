''' <summary>
''' Holds the referral-source choices shown to the user, each pairing display text with an
''' EReferedFrom value. The choices sit in a VB Collection keyed by CStr of that value, in insertion
''' order. CReferedFrom.ToString returns the text so a list control displays it.
''' </summary>
Public Class CReferedFroms
	Public						m_zReferedFroms As New Collection()				' of CReferedFrom

	Sub New()
		Add("Please select one.", EReferedFrom.None)
		Add("Personal Recomendation.", EReferedFrom.PersonalRecomendation)
		Add("Google.", EReferedFrom.Google)
		Add("Another search engine.", EReferedFrom.OtherSearchEngine)
		Add("A download site.", EReferedFrom.DownloadSite)
		Add("A link from some other kind of web page.", EReferedFrom.LinkFromOtherWebPage)
	End Sub

	Public Sub Add(ByVal sName As String, ByVal ReferedFrom As EReferedFrom)
		' Adding the same value twice makes Collection.Add throw on the duplicate key.
		m_zReferedFroms.Add(New CReferedFrom(sName, ReferedFrom), CStr(ReferedFrom))
	End Sub

End Class

Public Class CReferedFrom
	Public						m_sName As String
	Public 						m_Value As EReferedFrom = EReferedFrom.None

	Sub New(ByVal sName As String, ByVal ReferedFrom As EReferedFrom)
		m_sName = sName
		m_Value = ReferedFrom
	End Sub

	Public Overrides Function ToString() As String
		Return m_sName
	End Function

	Public ReadOnly Property p_ReferedFrom As EReferedFrom
		Get
			Return m_Value
		End Get
	End Property
End Class
