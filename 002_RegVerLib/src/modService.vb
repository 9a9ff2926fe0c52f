Imports System.Web.Services.Protocols

Module modService
''' <summary>
''' Returns a new proxy on each call.
''' </summary>
Function GetActiveService() As  SoapHttpClientProtocol
Return New RegVerLib.com.brabevik.www.Service
End Function
End Module
