' Wraps a SOAP web service behind a client class with six remote operations, and each operation
' can be called in a blocking form or in two asynchronous forms. A blocking call hands its
' arguments to the base Invoke and returns the first element of the reply as a String. An
' asynchronous call caches a completion delegate and passes it to InvokeAsync. When that call
' finishes, the matching OnXxxOperationCompleted method wraps the outcome in a typed event-args
' class and raises the XxxCompleted event, and that class's Result rethrows any error or
' cancellation before it returns the String. The Url and UseDefaultCredentials properties share a
' flag so that default credentials switched on for a local endpoint are switched off again when
' the endpoint moves elsewhere.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.brabevik.www
    
    ''' <summary>
    ''' Its operations are bound to the SOAP binding and XML namespace named in this attribute, and
    ''' each method's own attribute adds the SOAP action and wrapped literal message style.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://TorriTia.com/")>  _
    Public Class Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion delegate for asynchronous Activate calls. It stays Nothing until
        ''' the first ActivateAsync, and that one instance is then reused, as is the case for the
        ''' five fields that follow.
        ''' </summary>
        Private ActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UninstallQuestinaireOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckVersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CalculateOrderCostOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Is False only when the constructor turned default credentials on by itself for a local
        ''' endpoint. Any assignment through the UseDefaultCredentials property sets it to True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Takes the endpoint from the application settings and assigns it through the shadowed
            ' Url setter below, so the setter's reset check runs before the flag is decided here.
            Me.Url = My.MySettings.Default.RegVerLib_com_brabevik_www_Service
            ' Suppose the settings URL has host localhost and port 8080. That URL counts as local,
            ' so default credentials are turned on and the flag stays False. A remote host, or
            ' localhost on port 80, takes the Else branch instead.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' With the flag True, later Url changes never touch UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' The check must run before MyBase.Url is overwritten, because it tests the old
                ' URL. Suppose the constructor picked localhost:8080 and later code sets a remote
                ' URL: all three conditions hold, so default credentials are switched off.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Goes through MyBase rather than Me so that the flag is not marked explicit
                    ' by this automatic reset.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment marks the choice as explicit, even one that repeats the current value.
        ''' After that, the Url setter leaves credentials alone.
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
        ''' These events are raised only from the On…OperationCompleted methods, once per
        ''' asynchronous call, and only when a handler is attached.
        ''' </summary>
        Public Event ActivateCompleted As ActivateCompletedEventHandler
        
        Public Event DeActivateCompleted As DeActivateCompletedEventHandler
        
        Public Event RegisterCompleted As RegisterCompletedEventHandler
        
        Public Event UninstallQuestinaireCompleted As UninstallQuestinaireCompletedEventHandler
        
        Public Event CheckVersionCompleted As CheckVersionCompletedEventHandler
        
        Public Event CalculateOrderCostCompleted As CalculateOrderCostCompletedEventHandler
        
        ''' <summary>
        ''' Sends the three strings in the wrapped request, blocks until the reply arrives, and
        ''' returns the reply's first value. Invoke locates this method's SOAP metadata by the name
        ''' "Activate", so that string and the argument order must match this method. A server fault
        ''' surfaces as an exception from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/Activate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Activate(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String) As String
            Dim results() As Object = Me.Invoke("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as user state, so the handler gets no token to tell this call apart from
        ''' others.
        ''' </summary>
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String)
            Me.ActivateAsync(sLicenceKey, sActivationRequestKey, sComment, Nothing)
        End Sub
        
        ''' <summary>
        ''' The argument array follows the parameter order of Activate, because InvokeAsync
        ''' serializes the array against that method's metadata. The callback runs on the thread or
        ''' context that InvokeAsync captured when the call started.
        ''' </summary>
        Public Overloads Sub ActivateAsync(ByVal sLicenceKey As String, ByVal sActivationRequestKey As String, ByVal sComment As String, ByVal userState As Object)
            If (Me.ActivateOperationCompleted Is Nothing) Then
                Me.ActivateOperationCompleted = AddressOf Me.OnActivateOperationCompleted
            End If
            Me.InvokeAsync("Activate", New Object() {sLicenceKey, sActivationRequestKey, sComment}, Me.ActivateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs built by the base class. ActivateCompletedEvent is
        ''' the hidden backing field of the ActivateCompleted event. With no handler attached, the
        ''' outcome is dropped, and any error goes unobserved.
        ''' </summary>
        Private Sub OnActivateOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies results, error, cancellation flag and user state into the typed args, so
                ' the handler reads a String instead of the raw object array.
                RaiseEvent ActivateCompleted(Me, New ActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/DeActivate", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeActivate(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As String
            Dim results() As Object = Me.Invoke("DeActivate", New Object() {sLicenceKey, sDeactivationCode})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards to the overload below with Nothing as user state.
        ''' </summary>
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String)
            Me.DeActivateAsync(sLicenceKey, sDeactivationCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates the completion delegate once, then starts the call.
        ''' </summary>
        Public Overloads Sub DeActivateAsync(ByVal sLicenceKey As String, ByVal sDeactivationCode As String, ByVal userState As Object)
            If (Me.DeActivateOperationCompleted Is Nothing) Then
                Me.DeActivateOperationCompleted = AddressOf Me.OnDeActivateOperationCompleted
            End If
            Me.InvokeAsync("DeActivate", New Object() {sLicenceKey, sDeactivationCode}, Me.DeActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeActivateOperationCompleted(ByVal arg As Object)
            ' Raises DeActivateCompleted only if a handler is attached.
            If (Not (Me.DeActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeActivateCompleted(Me, New DeActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/Register", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Register(ByVal textstreamRegistartionRequest As String) As String
            Dim results() As Object = Me.Invoke("Register", New Object() {textstreamRegistartionRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RegisterAsync(ByVal textstreamRegistartionRequest As String)
            Me.RegisterAsync(textstreamRegistartionRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Register arguments travel in a one-element array.
        ''' </summary>
        Public Overloads Sub RegisterAsync(ByVal textstreamRegistartionRequest As String, ByVal userState As Object)
            If (Me.RegisterOperationCompleted Is Nothing) Then
                Me.RegisterOperationCompleted = AddressOf Me.OnRegisterOperationCompleted
            End If
            Me.InvokeAsync("Register", New Object() {textstreamRegistartionRequest}, Me.RegisterOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterOperationCompleted(ByVal arg As Object)
            ' Raises RegisterCompleted only if a handler is attached.
            If (Not (Me.RegisterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterCompleted(Me, New RegisterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/UninstallQuestinaire", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UninstallQuestinaire(ByVal textstreamUnquestRequest As String) As String
            Dim results() As Object = Me.Invoke("UninstallQuestinaire", New Object() {textstreamUnquestRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub UninstallQuestinaireAsync(ByVal textstreamUnquestRequest As String)
            Me.UninstallQuestinaireAsync(textstreamUnquestRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates the completion delegate for this operation once, then starts the call.
        ''' </summary>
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/CheckVersion", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckVersion(ByVal textstreamNewsRequest As String) As String
            Dim results() As Object = Me.Invoke("CheckVersion", New Object() {textstreamNewsRequest})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CheckVersionAsync(ByVal textstreamNewsRequest As String)
            Me.CheckVersionAsync(textstreamNewsRequest, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts CheckVersion asynchronously with the cached completion delegate.
        ''' </summary>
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
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://TorriTia.com/CalculateOrderCost", RequestNamespace:="http://TorriTia.com/", ResponseNamespace:="http://TorriTia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CalculateOrderCost(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String) As String
            Dim results() As Object = Me.Invoke("CalculateOrderCost", New Object() {sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CalculateOrderCostAsync(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String)
            Me.CalculateOrderCostAsync(sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' The four arguments keep the same order as in the blocking CalculateOrderCost.
        ''' </summary>
        Public Overloads Sub CalculateOrderCostAsync(ByVal sProductId As String, ByVal sExistingSeats As String, ByVal sAdditionalSeats As String, ByVal sFreebeeCode As String, ByVal userState As Object)
            If (Me.CalculateOrderCostOperationCompleted Is Nothing) Then
                Me.CalculateOrderCostOperationCompleted = AddressOf Me.OnCalculateOrderCostOperationCompleted
            End If
            Me.InvokeAsync("CalculateOrderCost", New Object() {sProductId, sExistingSeats, sAdditionalSeats, sFreebeeCode}, Me.CalculateOrderCostOperationCompleted, userState)
        End Sub
        
        Private Sub OnCalculateOrderCostOperationCompleted(ByVal arg As Object)
            ' Raises CalculateOrderCostCompleted only if a handler is attached.
            If (Not (Me.CalculateOrderCostCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CalculateOrderCostCompleted(Me, New CalculateOrderCostCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call started with this same userState. Its completion still fires,
        ''' with Cancelled set, so reading Result in the handler then throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL counts as a local service for the credential logic above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A Nothing or empty URL counts as not local, so no Uri is built from it.
                Return false
            End If
            ' A relative or malformed string makes this constructor throw, and the exception
            ' reaches the constructor or the Url setter that called it.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Carries the outcome of one asynchronous Activate call to ActivateCompleted handlers. The
    ''' constructor is Friend, so only code in this assembly builds instances.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Keeps the array reference exactly as handed over by the completion callback.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reads the first reply value, typed as String.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' When the call failed, this throws a TargetInvocationException that wraps the
                ' error. When it was cancelled, it throws an InvalidOperationException. Both
                ' checks happen before the array is indexed.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same shape as ActivateCompletedEventArgs, for DeActivate results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DeActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Error and cancellation checks run before results(0) is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion args for Register.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RegisterCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Error and cancellation checks run first, so a failed call never reaches the cast
                ' below.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion args for UninstallQuestinaire.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UninstallQuestinaireCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Error and cancellation checks run before the reply value is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion args for CheckVersion.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckVersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Error and cancellation checks run before the reply value is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Typed completion args for CalculateOrderCost, whose Result is the cost text as the server
    ''' returned it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CalculateOrderCostCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Error and cancellation checks run before the reply value is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
