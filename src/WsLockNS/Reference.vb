' Calls a remote SOAP Lock operation, either blocking through Lock or in the background through
' LockAsync, whose outcome reaches callers as the LockCompleted event carrying a
' LockCompletedEventArgs. The endpoint comes from application settings at construction. The Url
' and UseDefaultCredentials properties share a flag: default credentials switched on automatically
' for a localhost endpoint are switched off again when the endpoint moves elsewhere, unless the
' caller set credentials themselves.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WsLockNS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="LockServiceSoap", [Namespace]:="http://www.enterprise.example/enterprise-web-services")>  _
    Public Class LockService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion delegate that stays Nothing until the first LockAsync call creates it, then
        ''' is reused by every later call.
        ''' </summary>
        Private LockOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while UseDefaultCredentials still holds the value the constructor picked for
        ''' a localhost URL; any assignment through the shadowed UseDefaultCredentials setter makes
        ''' it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            Me.Url = Global.EnterpriseClient.Settings.Default.EnterpriseClient_WsLockNS_LockService
            ' The Url assignment above ran while MyBase.Url was still Nothing, so the setter's
            ' reset test could not fire.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the assignment above, because that setter has just set the flag
                ' to True; clearing it marks the value as automatic rather than chosen by the
                ' caller.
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
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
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
                ' Once set here, later Url changes no longer touch the credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event LockCompleted As LockCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/Lock", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Lock(<System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1),  _
         System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString")> ByVal key()() As String, ByVal objectName As String, ByVal tableName As String, ByVal userName As String, ByVal lockOn As Boolean) As Boolean
            ' Arguments go in the operation's parameter order. The first element of the returned
            ' array is the operation's result, which CType converts to Boolean under Option Strict
            ' Off.
            Dim results() As Object = Me.Invoke("Lock", New Object() {key, objectName, tableName, userName, lockOn})
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub LockAsync(ByVal key()() As String, ByVal objectName As String, ByVal tableName As String, ByVal userName As String, ByVal lockOn As Boolean)
            Me.LockAsync(key, objectName, tableName, userName, lockOn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub LockAsync(ByVal key()() As String, ByVal objectName As String, ByVal tableName As String, ByVal userName As String, ByVal lockOn As Boolean, ByVal userState As Object)
            If (Me.LockOperationCompleted Is Nothing) Then
                Me.LockOperationCompleted = AddressOf Me.OnLockOperationCompleted
            End If
            Me.InvokeAsync("Lock", New Object() {key, objectName, tableName, userName, lockOn}, Me.LockOperationCompleted, userState)
        End Sub
        
        Private Sub OnLockOperationCompleted(ByVal arg As Object)
            ' LockCompletedEvent is the hidden delegate behind the LockCompleted event; with no
            ' handler attached, the finished call's result is dropped.
            If (Not (Me.LockCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LockCompleted(Me, New LockCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous call that was started with this same userState
            ' object.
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
    Public Class LockCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only the completion handler builds it from the raw results array of the
        ''' finished call.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws the stored error wrapped in a TargetInvocationException, or an
                ' InvalidOperationException if the call was cancelled, before results(0) is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
End Namespace
