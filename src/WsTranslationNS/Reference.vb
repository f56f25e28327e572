' A SOAP client for a translation service with four operations: TranslateLabel, Translate,
' TranslateDataSet and GetLanguageList. Each synchronous method passes the operation name and an
' argument array to Invoke and casts element 0 of the returned array. Each asynchronous overload
' hands the same arguments to InvokeAsync with a completion delegate; that delegate wraps the
' outcome in an operation-specific event args class and raises the matching public event. The
' constructor reads the endpoint from application settings. The shadowed Url and
' UseDefaultCredentials properties share a flag, so Windows credentials turned on automatically
' for a localhost endpoint are dropped when the URL moves elsewhere.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace WsTranslationNS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TranslationServiceSoap", [Namespace]:="http://www.miveno.net/enterprise-web-services")>  _
    Public Class TranslationService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegates, one per operation. Each is created on the first asynchronous call
        ''' of its operation and reused by later calls.
        ''' </summary>
        Private TranslateLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private TranslateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private TranslateDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLanguageListOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor turned default credentials on by itself for a local URL.
        ''' It becomes true once a caller sets UseDefaultCredentials, or when the configured URL is
        ''' not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' For a configured URL with host localhost and port 8080, IsLocalFileSystemWebService
        ''' returns true, so default credentials are enabled and marked as not explicit. For a
        ''' remote host they are left at the base default and marked explicit.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = Global.EnterpriseClient.Settings.Default.EnterpriseClient_WsTranslationNS_TranslationService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' MyBase.Url is read before the assignment below, so the test compares the old
                ' endpoint with the new one. Default credentials are cleared only when all three
                ' conditions hold. Example: the URL changes from localhost port 8080 to a remote
                ' host and no caller ever set credentials, so UseDefaultCredentials becomes false.
                ' If a caller had set it, the value is kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' The base property is written directly, so the explicit flag stays false and
                    ' a later move between endpoints is still judged as automatic.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Setting credentials through this property marks them explicit, so later Url
                ' changes leave them alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event TranslateLabelCompleted As TranslateLabelCompletedEventHandler
        
        Public Event TranslateCompleted As TranslateCompletedEventHandler
        
        Public Event TranslateDataSetCompleted As TranslateDataSetCompletedEventHandler
        
        Public Event GetLanguageListCompleted As GetLanguageListCompletedEventHandler
        
        ''' <summary>
        ''' Blocks until the response arrives. A SOAP fault surfaces as a SoapException from Invoke,
        ''' and element 0 of the result array holds the returned label string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.miveno.net/enterprise-web-services/TranslateLabel", RequestNamespace:="http://www.miveno.net/enterprise-web-services", ResponseNamespace:="http://www.miveno.net/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TranslateLabel(ByVal language As String, ByVal labelName As String) As String
            Dim results() As Object = Me.Invoke("TranslateLabel", New Object() {language, labelName})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub TranslateLabelAsync(ByVal language As String, ByVal labelName As String)
            Me.TranslateLabelAsync(language, labelName, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState tags this call for the completion event and for CancelAsync. Passing Nothing,
        ''' as the shorter overload does, makes the call impossible to single out for cancellation.
        ''' </summary>
        Public Overloads Sub TranslateLabelAsync(ByVal language As String, ByVal labelName As String, ByVal userState As Object)
            If (Me.TranslateLabelOperationCompleted Is Nothing) Then
                Me.TranslateLabelOperationCompleted = AddressOf Me.OnTranslateLabelOperationCompleted
            End If
            Me.InvokeAsync("TranslateLabel", New Object() {language, labelName}, Me.TranslateLabelOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when InvokeAsync finishes, with an InvokeCompletedEventArgs as arg.
        ''' TranslateLabelCompletedEvent is the backing delegate of the event, so the args object is
        ''' built only when at least one handler is attached.
        ''' </summary>
        Private Sub OnTranslateLabelOperationCompleted(ByVal arg As Object)
            If (Not (Me.TranslateLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TranslateLabelCompleted(Me, New TranslateLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.miveno.net/enterprise-web-services/Translate", RequestNamespace:="http://www.miveno.net/enterprise-web-services", ResponseNamespace:="http://www.miveno.net/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Translate(ByVal language As String, ByVal ObjID As String, ByVal DefValue As String) As String
            ' The three arguments are sent in the order language, ObjID, DefValue. The service's
            ' response supplies the single string result.
            Dim results() As Object = Me.Invoke("Translate", New Object() {language, ObjID, DefValue})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub TranslateAsync(ByVal language As String, ByVal ObjID As String, ByVal DefValue As String)
            Me.TranslateAsync(language, ObjID, DefValue, Nothing)
        End Sub
        
        Public Overloads Sub TranslateAsync(ByVal language As String, ByVal ObjID As String, ByVal DefValue As String, ByVal userState As Object)
            If (Me.TranslateOperationCompleted Is Nothing) Then
                Me.TranslateOperationCompleted = AddressOf Me.OnTranslateOperationCompleted
            End If
            Me.InvokeAsync("Translate", New Object() {language, ObjID, DefValue}, Me.TranslateOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same pattern as the label completion handler; if no handler is attached, the result and
        ''' any error are discarded.
        ''' </summary>
        Private Sub OnTranslateOperationCompleted(ByVal arg As Object)
            If (Not (Me.TranslateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TranslateCompleted(Me, New TranslateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.miveno.net/enterprise-web-services/TranslateDataSet", RequestNamespace:="http://www.miveno.net/enterprise-web-services", ResponseNamespace:="http://www.miveno.net/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TranslateDataSet(ByVal language As String, ByVal ds As System.Data.DataSet) As System.Data.DataSet
            ' The DataSet is serialized into the request, and the DataSet in the response is
            ' returned to the caller.
            Dim results() As Object = Me.Invoke("TranslateDataSet", New Object() {language, ds})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub TranslateDataSetAsync(ByVal language As String, ByVal ds As System.Data.DataSet)
            Me.TranslateDataSetAsync(language, ds, Nothing)
        End Sub
        
        Public Overloads Sub TranslateDataSetAsync(ByVal language As String, ByVal ds As System.Data.DataSet, ByVal userState As Object)
            If (Me.TranslateDataSetOperationCompleted Is Nothing) Then
                Me.TranslateDataSetOperationCompleted = AddressOf Me.OnTranslateDataSetOperationCompleted
            End If
            Me.InvokeAsync("TranslateDataSet", New Object() {language, ds}, Me.TranslateDataSetOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises TranslateDataSetCompleted only when a handler is attached, carrying any error or
        ''' cancellation in the args.
        ''' </summary>
        Private Sub OnTranslateDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.TranslateDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TranslateDataSetCompleted(Me, New TranslateDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.miveno.net/enterprise-web-services/GetLanguageList", RequestNamespace:="http://www.miveno.net/enterprise-web-services", ResponseNamespace:="http://www.miveno.net/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLanguageList() As System.Data.DataSet
            ' New Object(-1) {} is an array with upper bound -1, meaning zero elements, because
            ' this operation takes no parameters.
            Dim results() As Object = Me.Invoke("GetLanguageList", New Object(-1) {})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetLanguageListAsync()
            Me.GetLanguageListAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetLanguageListAsync(ByVal userState As Object)
            If (Me.GetLanguageListOperationCompleted Is Nothing) Then
                Me.GetLanguageListOperationCompleted = AddressOf Me.OnGetLanguageListOperationCompleted
            End If
            ' Uses the same empty argument array as the synchronous call, plus the lazily created
            ' completion delegate.
            Me.InvokeAsync("GetLanguageList", New Object(-1) {}, Me.GetLanguageListOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLanguageListOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLanguageListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLanguageListCompleted(Me, New GetLanguageListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels a pending asynchronous call started with the same userState. Its completion
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL counts as a local endpoint. It requires the host to equal
        ''' localhost (ordinal, case-insensitive, so LOCALHOST matches) and a port of at least 1024.
        ''' A Nothing URL returns false.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw
            ' UriFormatException. The exception propagates out of the constructor or the Url
            ' setter that called this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' A localhost URL without an explicit port uses the HTTP default of 80. That is below
            ' 1024, so it returns false.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TranslateLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The result array from InvokeCompletedEventArgs; element 0 holds the operation's return
        ''' value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only the completion handler in this namespace builds these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled, or a TargetInvocationException wrapping the error. The cast below
                ' therefore runs only after a successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TranslateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same guard as TranslateLabelCompletedEventArgs.Result. Reading Result after a failed or
        ''' cancelled Translate throws instead of returning Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TranslateDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the response DataSet only after RaiseExceptionIfNecessary finds no error and no
        ''' cancellation.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLanguageListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Guarded like the other Result properties. Handlers should check Error or Cancelled first
        ''' to avoid an exception here.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
End Namespace
