' Wraps a SOAP security service behind a client class whose methods log a user in and out, fetch
' company, division and department lists, read a permission table and ask whether access is
' granted. Each operation comes as a blocking call that returns the decoded result, plus an Async
' pair that starts the call and later raises a matching Completed event carrying one of the
' event-argument classes below. On the async path, the Async method calls InvokeAsync, which calls
' a private On...OperationCompleted callback, which turns the framework's InvokeCompletedEventArgs
' into the typed event. The endpoint comes from application settings at construction. The Url and
' UseDefaultCredentials properties share one flag that decides whether default credentials are
' dropped when the endpoint moves off a local server.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsSecurityNS
    
    ''' <summary>
    ''' The base SoapHttpClientProtocol does the XML serialization and HTTP transport, and the
    ''' binding attribute names the SOAP binding these operations belong to. DebuggerStepThrough
    ''' makes the debugger step over these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SecurityServiceSoap", [Namespace]:="http://services.example/enterprise-web-services")>  _
    Public Class SecurityService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached callback handed to InvokeAsync for LogIn. It is created on the first async call
        ''' and reused afterwards, and each of the six fields below follows the same pattern for its
        ''' own operation.
        ''' </summary>
        Private LogInOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogOutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPermissionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCompaniesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDivisionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDepartmentsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private IsAccessGrantedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only when the constructor itself switched on default credentials because
        ''' the endpoint was a local server. Any assignment through the UseDefaultCredentials
        ''' property sets it True, and the Url setter reads it to decide whether to undo the
        ''' automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowing Url property, so the setter's credential rule runs
            ' here too.
            Me.Url = Global.EnterpriseClient.Settings.Default.EnterpriseClient_WsSecurityNS_SecurityService
            ' When the host is localhost on port 1024 or above, default credentials are turned on.
            ' The shadowed setter marks that as explicit, so the flag is reset to False straight
            ' after to record the choice as automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other endpoint leaves credentials untouched and marks the choice as
                ' explicit, so later Url changes never alter credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when all three conditions hold: the current
                ' endpoint is local, credentials were enabled automatically, and the new endpoint
                ' is not local. Example: a client built against localhost on port 8080 and then
                ' pointed at a remote host ends with UseDefaultCredentials False. If the caller
                ' had set UseDefaultCredentials first, it stays as set.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the flag stays False; going through the
                    ' shadowed property would mark the choice explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned after the check, because the check must see the old endpoint in
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property only to record that the caller chose the credential setting,
        ''' which stops the Url setter from overriding it.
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
        ''' Completion events for the async methods. Each is raised from the matching
        ''' On...OperationCompleted callback, and only when at least one handler is attached.
        ''' </summary>
        Public Event LogInCompleted As LogInCompletedEventHandler
        
        Public Event LogOutCompleted As LogOutCompletedEventHandler
        
        Public Event GetPermissionsCompleted As GetPermissionsCompletedEventHandler
        
        Public Event GetCompaniesCompleted As GetCompaniesCompletedEventHandler
        
        Public Event GetDivisionsCompleted As GetDivisionsCompletedEventHandler
        
        Public Event GetDepartmentsCompleted As GetDepartmentsCompletedEventHandler
        
        Public Event IsAccessGrantedCompleted As IsAccessGrantedCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal wrapped style: the arguments are serialized as child elements of one
        ''' element named after the operation, in the namespace and with the SOAP action given here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/LogIn", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean
            ' Invoke finds this method by the name string to read its SOAP attributes, so the
            ' string must match the method name. The argument order must match the parameter list,
            ' and results(0) holds the decoded return value.
            Dim results() As Object = Me.Invoke("LogIn", New Object() {company, division, department, username, password, machine, ip})
            ' CType from Object turns a Nothing result into False.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub LogInAsync(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String)
            ' Passes Nothing as userState, so the completion event reports Nothing in UserState.
            Me.LogInAsync(company, division, department, username, password, machine, ip, Nothing)
        End Sub
        
        Public Overloads Sub LogInAsync(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String, ByVal userState As Object)
            ' Lazily creates the callback delegate once and reuses it for later calls.
            If (Me.LogInOperationCompleted Is Nothing) Then
                Me.LogInOperationCompleted = AddressOf Me.OnLogInOperationCompleted
            End If
            ' Starts the request and returns at once. The base class calls the callback when the
            ' request finishes, fails or is cancelled, passing an InvokeCompletedEventArgs as arg.
            Me.InvokeAsync("LogIn", New Object() {company, division, department, username, password, machine, ip}, Me.LogInOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogInOperationCompleted(ByVal arg As Object)
            ' LogInCompletedEvent is the backing delegate Visual Basic declares for the
            ' LogInCompleted event. It is Nothing when no handler is attached, and in that case
            ' the outcome is dropped.
            If (Not (Me.LogInCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed args. A
                ' failure is not thrown here; it surfaces only when a handler reads Result.
                RaiseEvent LogInCompleted(Me, New LogInCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/LogOut", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub LogOut()
            ' An empty array, since the operation takes no parameters; Invoke's return value is
            ' ignored.
            Me.Invoke("LogOut", New Object(-1) {})
        End Sub
        
        Public Overloads Sub LogOutAsync()
            Me.LogOutAsync(Nothing)
        End Sub
        
        Public Overloads Sub LogOutAsync(ByVal userState As Object)
            If (Me.LogOutOperationCompleted Is Nothing) Then
                Me.LogOutOperationCompleted = AddressOf Me.OnLogOutOperationCompleted
            End If
            Me.InvokeAsync("LogOut", New Object(-1) {}, Me.LogOutOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogOutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogOutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' With no return value, the plain AsyncCompletedEventArgs is used instead of a
                ' typed class.
                RaiseEvent LogOutCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The two XmlArrayItem attributes on the return type describe the jagged array. Each outer
        ''' item is an element named ArrayOfString, and the strings inside it use the default item
        ''' name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/GetPermissions", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As <System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1),  _
            System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString")> String()()
            Dim results() As Object = Me.Invoke("GetPermissions", New Object() {company, division, department, username})
            ' Being jagged, the inner arrays may differ in length.
            Return CType(results(0),String()())
        End Function
        
        Public Overloads Sub GetPermissionsAsync(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String)
            Me.GetPermissionsAsync(company, division, department, username, Nothing)
        End Sub
        
        Public Overloads Sub GetPermissionsAsync(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal userState As Object)
            If (Me.GetPermissionsOperationCompleted Is Nothing) Then
                Me.GetPermissionsOperationCompleted = AddressOf Me.OnGetPermissionsOperationCompleted
            End If
            ' The four values travel in the same order as in the synchronous GetPermissions call.
            Me.InvokeAsync("GetPermissions", New Object() {company, division, department, username}, Me.GetPermissionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPermissionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPermissionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPermissionsCompleted(Me, New GetPermissionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/GetCompanies", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCompanies() As String()
            ' Sends no arguments and reads the company list as a flat string array from
            ' results(0).
            Dim results() As Object = Me.Invoke("GetCompanies", New Object(-1) {})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub GetCompaniesAsync()
            Me.GetCompaniesAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetCompaniesAsync(ByVal userState As Object)
            If (Me.GetCompaniesOperationCompleted Is Nothing) Then
                Me.GetCompaniesOperationCompleted = AddressOf Me.OnGetCompaniesOperationCompleted
            End If
            Me.InvokeAsync("GetCompanies", New Object(-1) {}, Me.GetCompaniesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCompaniesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetCompaniesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCompaniesCompleted(Me, New GetCompaniesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/GetDivisions", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDivisions(ByVal company As String) As String()
            ' The company is sent as the single wrapped child element.
            Dim results() As Object = Me.Invoke("GetDivisions", New Object() {company})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub GetDivisionsAsync(ByVal company As String)
            Me.GetDivisionsAsync(company, Nothing)
        End Sub
        
        Public Overloads Sub GetDivisionsAsync(ByVal company As String, ByVal userState As Object)
            If (Me.GetDivisionsOperationCompleted Is Nothing) Then
                Me.GetDivisionsOperationCompleted = AddressOf Me.OnGetDivisionsOperationCompleted
            End If
            Me.InvokeAsync("GetDivisions", New Object() {company}, Me.GetDivisionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDivisionsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDivisionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDivisionsCompleted(Me, New GetDivisionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/GetDepartments", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDepartments(ByVal company As String, ByVal division As String) As String()
            ' Company and division are sent in this order, matching the parameter list.
            Dim results() As Object = Me.Invoke("GetDepartments", New Object() {company, division})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub GetDepartmentsAsync(ByVal company As String, ByVal division As String)
            Me.GetDepartmentsAsync(company, division, Nothing)
        End Sub
        
        Public Overloads Sub GetDepartmentsAsync(ByVal company As String, ByVal division As String, ByVal userState As Object)
            If (Me.GetDepartmentsOperationCompleted Is Nothing) Then
                Me.GetDepartmentsOperationCompleted = AddressOf Me.OnGetDepartmentsOperationCompleted
            End If
            Me.InvokeAsync("GetDepartments", New Object() {company, division}, Me.GetDepartmentsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDepartmentsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDepartmentsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDepartmentsCompleted(Me, New GetDepartmentsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.example/enterprise-web-services/IsAccessGranted", RequestNamespace:="http://services.example/enterprise-web-services", ResponseNamespace:="http://services.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsAccessGranted() As Boolean
            ' Sends no arguments and reads the Boolean answer from results(0), as LogIn does.
            Dim results() As Object = Me.Invoke("IsAccessGranted", New Object(-1) {})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub IsAccessGrantedAsync()
            Me.IsAccessGrantedAsync(Nothing)
        End Sub
        
        Public Overloads Sub IsAccessGrantedAsync(ByVal userState As Object)
            If (Me.IsAccessGrantedOperationCompleted Is Nothing) Then
                Me.IsAccessGrantedOperationCompleted = AddressOf Me.OnIsAccessGrantedOperationCompleted
            End If
            Me.InvokeAsync("IsAccessGranted", New Object(-1) {}, Me.IsAccessGrantedOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsAccessGrantedOperationCompleted(ByVal arg As Object)
            If (Not (Me.IsAccessGrantedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsAccessGrantedCompleted(Me, New IsAccessGrantedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base, which cancels the pending call started with this userState. The
        ''' completion event then arrives with Cancelled set, and reading Result throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as a local server when its host is localhost, compared without regard
        ''' to case, and its port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returns False for Nothing before any parsing takes place.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for a string that is not an absolute URI, so
            ' such a value fails here, including when it is assigned through the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: host LOCALHOST on port 8080 gives True. localhost with no port gets the
            ' http default of 80 and so gives False, and a loopback IP address gives False because
            ' only the host name is compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Typed result for LogInCompleted. It keeps the raw results array from
    ''' InvokeCompletedEventArgs and decodes it only when Result is read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LogInCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw Invoke results; element 0 holds the operation's return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only this assembly, through the completion callbacks, can create it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping Error if it failed. Handlers should therefore
                ' check Cancelled and Error before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Reached only after a successful call, so a Nothing value here converts to False.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as LogInCompletedEventArgs, with Result typed as the jagged permission array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetPermissionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String()()
            Get
                ' Throws on cancellation or error, as in the LogIn args, before the array is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String()())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the company list from GetCompaniesAsync; Result throws on cancellation or error.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetCompaniesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the division list for the company passed to GetDivisionsAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDivisionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the department list for the company and division passed to GetDepartmentsAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDepartmentsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the Boolean answer from IsAccessGrantedAsync.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IsAccessGrantedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Cancellation or an error raises here, so the cast below runs only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                ' A Nothing value in results(0) converts to False, as in the synchronous call.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
End Namespace
