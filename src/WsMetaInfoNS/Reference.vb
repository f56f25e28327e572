' Client for a remote SOAP metadata service with three operations: GetObjectInfo returns an
' XmlElement, GetSchema returns a DataSet and GetObjectNames returns a string array. Each
' operation has a blocking method and a pair of Async overloads. Each Async call reports back
' through a completion handler that raises its own event with a matching event-args class, and
' Result on that class rethrows any failure. The endpoint is read from application settings in the
' constructor. A shared flag lets the Url setter switch off default credentials that were turned
' on automatically for localhost, while leaving a value the caller set untouched.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsMetaInfoNS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="MetaInfoServiceSoap", [Namespace]:="http://www.enterprise.example/enterprise-web-services")>  _
    Public Class MetaInfoService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of the three operations keeps its own completion delegate, created lazily by its
        ''' Async overload, so completions are never routed to the wrong handler.
        ''' </summary>
        Private GetObjectInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetSchemaOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetObjectNamesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has assigned UseDefaultCredentials, or when the configured URL is
        ''' not local. False only while the constructor's automatic choice stands.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The shadowed Url setter runs here while MyBase.Url is still Nothing, so
            ' IsLocalFileSystemWebService returns False for the old URL and nothing is reset.
            Me.Url = Global.EnterpriseClient.Settings.Default.EnterpriseClient_WsMetaInfoNS_MetaInfoService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Clearing the flag has to follow the assignment above, since the shadowed setter
                ' has just marked it explicit.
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
                ' Resetting needs all three conditions together. Moving from one localhost
                ' endpoint to another keeps the credentials. Moving away after the caller set
                ' UseDefaultCredentials also keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Assigning through MyBase instead of the shadowed property keeps the flag
                    ' False, so switching back to a local URL later does not turn credentials on
                    ' again.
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
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter treats the caller's value as final.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetObjectInfoCompleted As GetObjectInfoCompletedEventHandler
        
        '''<remarks/>
        Public Event GetSchemaCompleted As GetSchemaCompletedEventHandler
        
        '''<remarks/>
        Public Event GetObjectNamesCompleted As GetObjectNamesCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetObjectInfo", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetObjectInfo(ByVal objectName As String) As System.Xml.XmlElement
            ' The object array holds the arguments in the operation's parameter order. Element
            ' zero of the response is the returned XML, passed back as an XmlElement without
            ' further parsing.
            Dim results() As Object = Me.Invoke("GetObjectInfo", New Object() {objectName})
            Return CType(results(0),System.Xml.XmlElement)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetObjectInfoAsync(ByVal objectName As String)
            ' Passing Nothing as userState means this call cannot be singled out later by
            ' CancelAsync with a particular state object.
            Me.GetObjectInfoAsync(objectName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetObjectInfoAsync(ByVal objectName As String, ByVal userState As Object)
            If (Me.GetObjectInfoOperationCompleted Is Nothing) Then
                ' AddressOf is evaluated once; later calls reuse the stored delegate instead of
                ' allocating a new one.
                Me.GetObjectInfoOperationCompleted = AddressOf Me.OnGetObjectInfoOperationCompleted
            End If
            Me.InvokeAsync("GetObjectInfo", New Object() {objectName}, Me.GetObjectInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetObjectInfoOperationCompleted(ByVal arg As Object)
            ' GetObjectInfoCompletedEvent is the implicit backing field of the event; it is
            ' Nothing when no handler is attached, and then the outcome is discarded.
            If (Not (Me.GetObjectInfoCompletedEvent) Is Nothing) Then
                ' The base class always hands this callback an InvokeCompletedEventArgs, so the
                ' cast cannot fail here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetObjectInfoCompleted(Me, New GetObjectInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetSchema", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSchema(ByVal objectName As String, ByVal isList As Boolean) As System.Data.DataSet
            ' objectName and isList are sent in that order. The service's reply is deserialized
            ' into a DataSet, which CType returns.
            Dim results() As Object = Me.Invoke("GetSchema", New Object() {objectName, isList})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetSchemaAsync(ByVal objectName As String, ByVal isList As Boolean)
            Me.GetSchemaAsync(objectName, isList, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetSchemaAsync(ByVal objectName As String, ByVal isList As Boolean, ByVal userState As Object)
            If (Me.GetSchemaOperationCompleted Is Nothing) Then
                Me.GetSchemaOperationCompleted = AddressOf Me.OnGetSchemaOperationCompleted
            End If
            ' The same parameter order as the blocking GetSchema call is required, because the
            ' request is built from this array by position.
            Me.InvokeAsync("GetSchema", New Object() {objectName, isList}, Me.GetSchemaOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetSchemaOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetSchemaCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed args; Result
                ' is only read later, when a handler asks for it.
                RaiseEvent GetSchemaCompleted(Me, New GetSchemaCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetObjectNames", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetObjectNames() As String()
            ' New Object(-1) {} is an empty array, because the operation takes no parameters.
            Dim results() As Object = Me.Invoke("GetObjectNames", New Object(-1) {})
            ' Element zero is converted to a string array; if the response carries no value the
            ' CType result is Nothing.
            Return CType(results(0),String())
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetObjectNamesAsync()
            Me.GetObjectNamesAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetObjectNamesAsync(ByVal userState As Object)
            If (Me.GetObjectNamesOperationCompleted Is Nothing) Then
                Me.GetObjectNamesOperationCompleted = AddressOf Me.OnGetObjectNamesOperationCompleted
            End If
            ' The empty argument array matches the parameterless blocking call.
            Me.InvokeAsync("GetObjectNames", New Object(-1) {}, Me.GetObjectNamesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetObjectNamesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetObjectNamesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers run with this client as sender and can read UserState to match the
                ' completion to the call that started it.
                RaiseEvent GetObjectNamesCompleted(Me, New GetObjectNamesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Only a pending call started with this exact userState object is cancelled; its
            ' handler then sees Cancelled True.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetObjectInfoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend constructor, called only by the matching completion handler with the finished
        ''' call's raw results array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Xml.XmlElement
            Get
                ' If the call failed or was cancelled, this throws before results(0) is read, so
                ' callers never get a half-filled XmlElement.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Xml.XmlElement)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetSchemaCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' On a failed call the exception surfaces wrapped in a TargetInvocationException;
                ' on cancellation an InvalidOperationException is thrown.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetObjectNamesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                ' Check Error and Cancelled first to avoid the exception thrown here when the call
                ' did not complete normally.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
End Namespace
