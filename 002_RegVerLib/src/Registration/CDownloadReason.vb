Namespace Registration
'This file deals with the registration system. Registration is an attempt to identify the uses and the users of ware's.
'The basic ideas are:
'1. Registration information should be kept to a minimum, so that people are NOT frightened of filling it out.
'2. Only peices of registration information should be quesioned which are either:
'  a) Immediately useful to the hardware or software of the user
'  b) Immediately useful to those IT people who are using the metrics to impove hardware and software
Public Class CDownloadReason
''' <summary>
''' Pairs a display name with a download reason; ToString returns the name, so list controls show it
''' while p_DownloadReason gives the value.
''' </summary>
Public m_sName As String
Public m_Value As EDownloadReason = EDownloadReason.None
Public Sub New(ByVal sName As String, ByVal DownloadReason As EDownloadReason)
MyBase.New
m_sName = sName
m_Value = DownloadReason
End Sub
Public Overrides Function ToString() As String
Return m_sName
End Function
Public ReadOnly Property p_DownloadReason() As EDownloadReason
Get
Return m_Value
End Get
End Property
End Class
End Namespace
