' Registration dialog. The constructor fills the referral list from RegVerLib.CReferedFroms and
' the reason list from fixed strings, then selects the first item of each. OK reads the chosen
' referral type, joins the purpose text and reason into one string, calls RegVerLib registration
' with the email and closes. Cancel sets a Cancel result and closes.
Namespace Registration
Friend Class WRegisterNow

	''' <summary>
	''' Set by the constructor; the product name also fills the "where did you hear" label.
	''' </summary>
	Friend m_sProductName As String = ""
	Friend m_idProduct As Integer = 0
	Friend m_sVersion As String = ""

	Public Sub New(ByVal idProduct As Integer, ByVal sProductName As String, ByVal sVersion As String)
		InitializeComponent()
		m_sProductName = sProductName
		m_idProduct = idProduct
		m_sVersion = sVersion
		c_lblWhereHear.Text = "Where did you hear about " & m_sProductName

		' Refreal sources
		Dim tcol As New RegVerLib.CReferedFroms
		For Each r As RegVerLib.CReferedFrom In tcol.m_zReferedFroms
			c_cbReferredFrom.Items.Add(r)
		Next
		' Assumes at least one referral source, since Items(0) throws on an empty list.
		c_cbReferredFrom.SelectedItem = c_cbReferredFrom.Items(0)

		' Download reasons
		c_cbDownloadReasons.Items.Add("Please select one.")
		c_cbDownloadReasons.Items.Add("Too complicated.")
		c_cbDownloadReasons.Items.Add("Too slow to develop solutions with.")
		c_cbDownloadReasons.Items.Add("Too expensive.")
		c_cbDownloadReasons.Items.Add("Not powerful enough.")
		c_cbDownloadReasons.Items.Add("No particular disatisfaction.")
		c_cbDownloadReasons.Items.Add("I was just browsing around different free software in general.")
		' Preselects the "Please select one." prompt, so an untouched box sends that prompt text
		' as the reason.
		c_cbDownloadReasons.SelectedItem = c_cbDownloadReasons.Items(0)

	End Sub

	Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
		' Da Regg job
		Dim ereferralType As New RegVerLib.EReferedFrom
		' Starts at 0 and stays 0 when no referral item is selected.
		ereferralType = 0
		Dim refral As RegVerLib.CReferedFrom
		refral = CType(c_cbReferredFrom.SelectedItem, RegVerLib.CReferedFrom)
		If Not refral Is Nothing Then
			ereferralType = refral.p_ReferedFrom
		End If

		' Pourpose registeration information.
		Dim sInfo As String = c_tbPurpose.Text & " : " & c_cbDownloadReasons.Text

		' sInfo joins purpose and reason; for example, "notes" and "Too expensive." give "notes :
		' Too expensive.".
		RegVerLib.Registration.modRegestration.Register(Me, 2, "1.0.0", c_tbEmail.Text, ereferralType, sInfo)

		' DialogResult is left unchanged here, while Cancel sets it explicitly.
		Me.Close()
	End Sub

	Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
		Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub Label4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lblWhereHear.Click

	End Sub

	Private Sub WRegisterNow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

	End Sub

	Private Sub c_cbAllowEmails_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
	End Sub

End Class
End Namespace
