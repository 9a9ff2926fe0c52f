Imports System.Windows.Forms
Imports RegVerLib.News
Public Class CFeedbackInstrumentation
Public m_timeStarted As Date
Private m_sVersion As String = ""
Private m_idProduct As Integer = 0
Private m_idNewsChannel As Integer = 0
Public Sub New(ByVal idProduct As Integer, ByVal idNewsChannel As Integer, ByVal sVersion As String)
MyBase.new()
m_idProduct = idProduct
m_idNewsChannel = idNewsChannel
m_sVersion = sVersion
End Sub
''' <summary>
''' Runs on its own thread. Any service error is swallowed, and the result goes to UnDealtwithUpdate
''' for the next startup to show.
''' </summary>
Public Sub Thread_GetUpdate()
Dim wsService As New RegVerLib.com.brabevik.www.Service
Dim siRequest As New CStringWriter
Dim reqUpdate As New CUpdateRequest
reqUpdate.m_iCurrentNewsVersion = g_RegVerLibReg.ReadSetting_int32(ERegVerLib.IdOfLastNewsRecieved, 0)
reqUpdate.m_idProduct = m_idProduct
reqUpdate.m_iNewsId = m_idNewsChannel
Dim sKnownVersion As String = g_RegVerLibReg.ReadSetting_str(ERegVerLib.NewstVersionKnown, "")
' With no stored version (or one cleared by the Debug menu), the running version is sent.
If sKnownVersion = "" Then sKnownVersion = m_sVersion
reqUpdate.m_version.InitFromVersionString(sKnownVersion)
reqUpdate.WriteTo_sw(siRequest)
Dim sReply As String = ""
'If does not maniges an update... 
Try
sReply = wsService.CheckVersion(siRequest.p_sStream)
Catch ex As Exception
'No worries
sReply = ""
End Try
If sReply <> "" Then
Dim repReply As New CUpdateReply
repReply.ReadFrom_sr(New CStringReader(sReply))
' A reply carrying neither a version nor news is stored as empty, so the next startup shows
' nothing.
If repReply.m_version Is Nothing And repReply.m_news Is Nothing Then
sReply = ""
End If
End If
' Always overwrites, so a failed check leaves an empty pending update.
g_RegVerLibReg.WriteSetting(ERegVerLib.UnDealtwithUpdate, sReply)
End Sub
Public Function StartupInstrumentaion(ByVal formParent As Form, ByVal formDoYouWantToRegister As form) As Boolean
Dim bShowRegistrationForm As Boolean = False
'Store the current date, if it has not been stored yet
If g_RegVerLibReg.ReadSetting_date(ERegVerLib.dateInstalationDate, #1/1/1900#).Year < 2000 Then
g_RegVerLibReg.WriteSetting(ERegVerLib.dateInstalationDate, Now)
End If
m_timeStarted = Now
'Chek if this program requires registration
Dim bRegistrationRequiredAndNoRegistration As Boolean = Not g_RegVerLibReg.ReadSetting_bool(ERegVerLib.RegistrationDealtwith, False) And Not p_bIsPaidfor
'Have any events complied with the condition?
If bRegistrationRequiredAndNoRegistration Then
Dim fomrReg As Form = formDoYouWantToRegister
If fomrReg.ShowDialog(formParent) <> DialogResult.Cancel Then
bShowRegistrationForm = True
End If
Else
bShowRegistrationForm = True
End If
'See if there are any news messages to show
Dim sPreviousNews As String = g_RegVerLibReg.ReadSetting_str(ERegVerLib.UnDealtwithUpdate, "")
If sPreviousNews <> "" Then
Dim repPreviousNews As New CUpdateReply
repPreviousNews.ReadFrom_sr(New CStringReader(sPreviousNews))
If Not repPreviousNews.m_news Is Nothing Then
'Show the news messgae
Dim wmNews As New WNews
wmNews.Width = repPreviousNews.m_news.m_width
wmNews.Height = repPreviousNews.m_news.m_height
wmNews.c_lblNews.Text = repPreviousNews.m_news.m_sNews
wmNews.c_btnLink.Text = repPreviousNews.m_news.m_sLinkTitle
wmNews.m_sLink = repPreviousNews.m_news.m_sLink
wmNews.ShowDialog(formParent)
' The service gets this id back as m_iCurrentNewsVersion, so news already shown is not offered
' again.
g_RegVerLibReg.WriteSetting(ERegVerLib.IdOfLastNewsRecieved, repPreviousNews.m_news.m_iNewsVersion)
End If
'Show the upadte news 
If Not repPreviousNews.m_version Is Nothing Then
Dim wmNews As New WNews
wmNews.Width = 400
wmNews.Height = 150
wmNews.c_lblNews.Text = "Version '" & repPreviousNews.m_version.p_sVersion & "'  of Wasp Pad is available for download now."
wmNews.c_btnLink.Text = "Go to download page."
wmNews.m_sLink = repPreviousNews.m_sVersionDownloadPage
wmNews.ShowDialog(formParent)
g_RegVerLibReg.WriteSetting(ERegVerLib.NewstVersionKnown, repPreviousNews.m_version.p_sVersion)
End If
'Cancel the deal with
g_RegVerLibReg.WriteSetting(ERegVerLib.UnDealtwithUpdate, "")
End If
'If its more the 7 days since we last field back get updates
If Now.Subtract(g_RegVerLibReg.ReadSetting_date(ERegVerLib.DateLastUpdated, #1/1/1900#)).TotalDays > 7 And Not g_RegVerLibReg.ReadSetting_bool(ERegVerLib.NeverCheckForNews, False) Then
' The date is stored before asking, so declining the dialog still holds off the next prompt for
' seven days.
g_RegVerLibReg.WriteSetting(ERegVerLib.DateLastUpdated, Now)
'Ask the user if they want to get updates, if no existing action has been carried out aboutit
Dim bUserOKForReportBack As Boolean = g_RegVerLibReg.ReadSetting_bool(ERegVerLib.AutoNewsCheck, False)
' The dialog's answer is not saved here, so only a stored AutoNewsCheck skips it.
If Not bUserOKForReportBack Then
Dim repReportBack As New WUpdateCheck
bUserOKForReportBack = (repReportBack.ShowDialog(formParent) = DialogResult.OK)
End If
If bUserOKForReportBack Then
' A new Thread is a foreground thread by default, so it can keep the process alive until
' CheckVersion returns.
Dim thread As New System.Threading.Thread(AddressOf Me.Thread_GetUpdate)
thread.Start()
End If
End If
'Return true of show the registartion form
Return bShowRegistrationForm
End Function
End Class
