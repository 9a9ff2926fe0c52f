' Sends one product registration to the web service and records the outcome. The request is
' serialized to a string, and the call blocks while a buttonless message stays on screen. The
' reply is parsed, and only a non-negative registration id is stored, shown with a thank-you and
' marked as dealt with. Any exception counts as an empty reply, so nothing is saved.
Imports RegVerLib.com.brabevik.www

Namespace Registration
Public Module modRegestration

Public Sub Register(ByVal formParent As Form, ByVal idProduct As Integer, ByVal sVersion As String, ByVal sEmail As string, ByVal ReferedFrom As EReferedFrom, ByVal sExpectedUsage As string)
Dim daxService As New com.brabevik.www.Service
Dim sResult As String = ""
Dim reqReg As New CRegistrationRequest
reqReg.m_idProduct = idProduct
reqReg.m_sProductVersion = sVersion
reqReg.m_sEmail = sEmail
' Email contact is allowed exactly when an address was given.
reqReg.m_bAllowEmail = (sEmail <> "")
reqReg.m_ReferedFrom = ReferedFrom
reqReg.m_sExpectedUsage = sExpectedUsage
Dim siRequest As New CStringWriter
reqReg.WriteToSw(siRequest)
Dim wmRegistering As New WNoButtonMessage("Registering on-line. Please wait a moment.", 400, 200)
wmRegistering.Show(formParent)
' Paints the message now, before the blocking call stops the UI thread.
wmRegistering.Update()
Try
sResult = daxService.Register(siRequest.p_sStream)
Catch ex As Exception
sResult = ""
End Try
wmRegistering.Close()
If sResult <> "" Then
Dim repReply As New CRegistrationReply
repReply.ReadFrom_sr(New CStringReader(sResult))
If (repReply.m_iRegestationId >= 0) Then
g_RegVerLibReg.WriteSetting(ERegVerLib.RegistratinId, repReply.m_iRegestationId.ToString)
Dim wmMessage As New WMsg("Registration completed", "Thankyou.", 300, 120)
wmMessage.ShowDialog(formParent)
g_RegVerLibReg.WriteSetting(ERegVerLib.RegistrationDealtwith, True)
End If
End If
End Sub
End Module
End Namespace
