' Event data that tells, read-only, which toolbar a change is for, the command or separator id
' involved, and the kind of toolbar action. All three values are fixed when the object is built.
Namespace Cmds
	Friend Class CEventArgs_ToolBar : Inherits System.EventArgs

		Friend Sub New(ByVal toolbarID As String, ByVal CmdOrSepId As Integer, ByVal ToolBarAction As EToolBarAction)
			m_sToolBarId = toolbarID
			m_iCmdOrSepId = CmdOrSepId
			m_ToolBarAction = ToolBarAction
		End Sub

		Public Readonly Property p_sToolBarID() As String
			Get
				Return m_sToolBarId
			End Get
		End Property

		Public ReadOnly Property p_iCmdOrSepId() As Integer
			Get
				Return m_iCmdOrSepId
			End Get
		End Property

		Public ReadOnly Property p_ToolBarAction() As EToolBarAction
			Get
				Return m_ToolBarAction
			End Get
		End Property

#Region "Data"
		Dim m_sToolBarId As String
		Dim m_iCmdOrSepId As Integer
		Dim m_ToolBarAction As EToolBarAction
#End Region

	End Class

End Namespace
