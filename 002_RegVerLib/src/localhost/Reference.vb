' Client proxy for a SOAP web service with six string-returning operations. Each operation has a
' blocking method that calls Invoke and casts the first response value. Each also has Async
' overloads that call InvokeAsync and route completion through a private handler to a public
' Completed event. That handler wraps the framework's completion args in a per-operation EventArgs
' class, whose Result property rethrows any error or cancellation before returning the string. The
' Url and UseDefaultCredentials properties share one flag that decides whether automatically
' enabled credentials are dropped when the endpoint leaves a local server.
Option Strict On
Option Explicit On


Namespace localhost
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://TorriTia.com/")>  _
    Partial Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for ActivateAsync, created on first use and reused for every later
        ''' async Activate call. The other OperationCompleted fields below follow the same pattern
        ''' for their operations.
        ''' </summary>
        Private ActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UninstallQuestinaireOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CalculateOrderCostOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor's automatic credential choice for a localhost URL is in
        ''' force, which lets the Url setter undo it. It becomes True once the caller sets
        ''' UseDefaultCredentials, or when the starting URL is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Takes the endpoint from the RegVerLib_localhost_Service application setting and then
        ''' chooses credentials from it.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.RegVerLib_localhost_Service
            ' For a localhost endpoint on port 1024 or above, default credentials are switched on
            ' automatically. The flag stays False so that a later move to a non-local URL can turn
            ' them back off.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other starting endpoint counts as explicitly configured, so the Url setter
                ' never changes credentials for this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can also reset credentials that were
        ''' enabled automatically.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False and the automatic
                    ' behaviour remains in place.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment by the caller, even of the current value, marks credentials as explicit
        ''' and stops the Url setter from overriding them.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised when an ActivateAsync call completes, whether it succeeded, failed or was
        ''' cancelled. The events below play the same role for their operations.
        ''' </summary>
        Public Event ActivateCompleted As ActivateCompletedEventHandler
        
        Public Event DeActivateCompleted As DeActivateCompletedEventHandler
        
        Public Event RegisterCompleted As RegisterCompletedEventHandler
        
        Public Event UninstallQuestinaireCompleted As UninstallQuestinaireCompletedEventHandler
        
        Public Event CheckVersionCompleted As CheckVersionCompletedEventHandler
        
        Public Event CalculateOrderCostCompleted As CalculateOrderCostCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call: Invoke sends the three arguments in this order as a wrapped, literal SOAP
        ''' request to the Activate action. Of the response values it returns, the first is the
        ''' string result. Service faults and transport errors surface as exceptions from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/Activate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Activate(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String) As String
            Dim results() As Object = Me.Invoke("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the call with no user state, so the completion event's UserState is Nothing.
        ''' </summary>
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String)
            Me.ActivateAsync(sLicenceKey, sActivationRequestKey, sComment, Nothing)
        End Sub
        
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String, ByVal userState As Object)
            ' The callback delegate is created once and cached, so repeated async calls do not
            ' allocate a new one.
            If (Me.ActivateOperationCompleted Is Nothing) Then
                Me.ActivateOperationCompleted = AddressOf Me.OnActivateOperationCompleted
            End If
            ' Returns at once. InvokeAsync later calls OnActivateOperationCompleted with the
            ' results, any error, the cancelled flag and userState.
            Me.InvokeAsync("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment}, Me.ActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateOperationCompleted(ByVal arg As Object)
            ' With no subscribers the completion is dropped, so an async result or error is only
            ' seen if a handler is attached before the call completes.
            If (Not (Me.ActivateCompletedEvent) Is Nothing) Then
                ' SendOrPostCallback types the argument as Object, so it is cast back to the
                ' framework's completion args before its parts are copied into the
                ' operation-specific class.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Follows the same blocking pattern as Activate, sending the licence key and deactivation
        ''' code and returning the first response value as a string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/DeActivate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeActivate(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As String
            Dim results() As Object = Me.Invoke("DeActivate", New Object() {sLicenceKey, sDeactivationCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String)
            Me.DeActivateAsync(sLicenceKey, sDeactivationCode, Nothing)
        End Sub
        
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String, ByVal userState As Object)
            If (Me.DeActivateOperationCompleted Is Nothing) Then
                Me.DeActivateOperationCompleted = AddressOf Me.OnDeActivateOperationCompleted
            End If
            ' Runs without blocking and reports through OnDeActivateOperationCompleted and the
            ' DeActivateCompleted event.
            Me.InvokeAsync("DeActivate", New Object() {sLicenceKey, sDeactivationCode}, Me.DeActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeActivateOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeActivateCompleted(Me, New DeActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one string to the Register action unchanged and returns the first response value.
        ''' Any formatting of the request text is left to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/Register", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Register(ByVal textstreamRegistartionRequest As String) As String
            Dim results() As Object = Me.Invoke("Register", New Object() {textstreamRegistartionRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RegisterAsync(ByVal textstreamRegistartionRequest As String)
            Me.RegisterAsync(textstreamRegistartionRequest, Nothing)
        End Sub
        
        Public Overloads Sub RegisterAsync(ByVal textstreamRegistartionRequest As String, ByVal userState As Object)
            If (Me.RegisterOperationCompleted Is Nothing) Then
                Me.RegisterOperationCompleted = AddressOf Me.OnRegisterOperationCompleted
            End If
            ' Completion arrives through OnRegisterOperationCompleted, which raises
            ' RegisterCompleted only if it has handlers.
            Me.InvokeAsync("Register", New Object() {textstreamRegistartionRequest}, Me.RegisterOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterCompleted(Me, New RegisterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one string to the UninstallQuestinaire action. The operation name used here and in
        ''' the SOAP action must keep this exact spelling to match the service.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/UninstallQuestinaire", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UninstallQuestinaire(ByVal textstreamUnquestRequest As String) As String
            Dim results() As Object = Me.Invoke("UninstallQuestinaire", New Object() {textstreamUnquestRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UninstallQuestinaireAsync(ByVal textstreamUnquestRequest As String)
            Me.UninstallQuestinaireAsync(textstreamUnquestRequest, Nothing)
        End Sub
        
        Public Overloads Sub UninstallQuestinaireAsync(ByVal textstreamUnquestRequest As String, ByVal userState As Object)
            If (Me.UninstallQuestinaireOperationCompleted Is Nothing) Then
                Me.UninstallQuestinaireOperationCompleted = AddressOf Me.OnUninstallQuestinaireOperationCompleted
            End If
            Me.InvokeAsync("UninstallQuestinaire", New Object() {textstreamUnquestRequest}, Me.UninstallQuestinaireOperationCompleted, userState)
        End Sub
        
        Private Sub OnUninstallQuestinaireOperationCompleted(ByVal arg As Object)
            If (Not (Me.UninstallQuestinaireCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UninstallQuestinaireCompleted(Me, New UninstallQuestinaireCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one string to the CheckVersion action and returns the service's reply from the
        ''' first response value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/CheckVersion", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckVersion(ByVal textstreamNewsRequest As String) As String
            Dim results() As Object = Me.Invoke("CheckVersion", New Object() {textstreamNewsRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CheckVersionAsync(ByVal textstreamNewsRequest As String)
            Me.CheckVersionAsync(textstreamNewsRequest, Nothing)
        End Sub
        
        Public Overloads Sub CheckVersionAsync(ByVal textstreamNewsRequest As String, ByVal userState As Object)
            If (Me.CheckVersionOperationCompleted Is Nothing) Then
                Me.CheckVersionOperationCompleted = AddressOf Me.OnCheckVersionOperationCompleted
            End If
            Me.InvokeAsync("CheckVersion", New Object() {textstreamNewsRequest}, Me.CheckVersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckVersionOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckVersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckVersionCompleted(Me, New CheckVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' All four arguments, seat counts included, travel as strings in this order, and no
        ''' numeric conversion is done here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/CalculateOrderCost", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CalculateOrderCost(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String) As String
            Dim results() As Object = Me.Invoke("CalculateOrderCost", New Object() {sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CalculateOrderCostAsync(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String)
            Me.CalculateOrderCostAsync(sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode, Nothing)
        End Sub
        
        Public Overloads Sub CalculateOrderCostAsync(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String, ByVal userState As Object)
            If (Me.CalculateOrderCostOperationCompleted Is Nothing) Then
                Me.CalculateOrderCostOperationCompleted = AddressOf Me.OnCalculateOrderCostOperationCompleted
            End If
            ' Starts the cost request without blocking; the result arrives through
            ' CalculateOrderCostCompleted.
            Me.InvokeAsync("CalculateOrderCost", New Object() {sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode}, Me.CalculateOrderCostOperationCompleted, userState)
        End Sub
        
        Private Sub OnCalculateOrderCostOperationCompleted(ByVal arg As Object)
            ' As with the other operations, no event is raised when CalculateOrderCostCompleted
            ' has no handlers.
            If (Not (Me.CalculateOrderCostCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CalculateOrderCostCompleted(Me, New CalculateOrderCostCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels a pending async call that was started with the same userState object. Its
        ''' Completed event then reports Cancelled as True, and reading Result throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A missing URL counts as not local, which keeps the Uri constructor from being
                ' reached with Nothing.
                Return false
            End If
            ' A relative or malformed URL makes the Uri constructor throw, and that exception
            ' propagates out of the caller, the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class ActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Response values from the SOAP call; the first element is the operation's string result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend so only this assembly can build these args. The base class stores the
        ''' error, the cancelled flag and the user state.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' RaiseExceptionIfNecessary throws when the call was cancelled or failed, wrapping the
        ''' error in a TargetInvocationException. Results is therefore only indexed after a
        ''' successful completion.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DeActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the DeActivate response values. Result reads the first one after the same error
        ''' and cancellation check as ActivateCompletedEventArgs.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws for a failed or cancelled call instead of returning a value.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RegisterCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' A failed or cancelled Register call throws here rather than returning Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class UninstallQuestinaireCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading this after a failed or cancelled UninstallQuestinaire call throws; otherwise it
        ''' returns the first response value as a string.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the CheckVersion reply once the base class has confirmed the call neither failed
        ''' nor was cancelled.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CalculateOrderCostCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the cost reply as the string the service sent. A failed or cancelled call throws
        ''' before the results array is touched.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
