Imports System.CodeDom.Compiler

Namespace WsDataPumpNS
    ''' <summary>
    ''' Tagged as tool-generated so code analysis can tell these delegates from hand-written code;
    ''' hand edits here can be lost if the service proxies are regenerated.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub ExecuteStoredProcCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteStoredProcCompletedEventArgs)

    ''' <summary>
    ''' Each delegate takes the sender plus a typed event-args class declared further down in this
    ''' namespace; a handler that reads anything beyond the AsyncCompletedEventArgs members depends
    ''' on that matching type.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub ExecuteStoredProcReturningDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteStoredProcReturningDataSetCompletedEventArgs)

    ''' <summary>
    ''' The event-args type named here is a separate class from the one for the GetDataSet method.
    ''' Renaming either the delegate or the class means changing the other to match.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSetCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDefaultValuesCompletedEventHandler(ByVal sender As Object, ByVal e As GetDefaultValuesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetFiltersCompletedEventHandler(ByVal sender As Object, ByVal e As GetFiltersCompletedEventArgs)

    ''' <summary>
    ''' The handler for Update follows the same pattern, and UpdateCompletedEventArgs below carries
    ''' no result of its own.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCompletedEventArgs)

    ''' <summary>
    ''' SOAP client proxy for the data pump service, written by hand in the style of the other proxies.
    ''' The four ByRef parameters travel both ways: the server's values come back in results(1) and (2).
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="DataPumpServiceSoap", [Namespace]:="http://www.enterprise.example/enterprise-web-services")>  _
    Public Class DataPumpService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Records whether UseDefaultCredentials was chosen by the caller (True) or switched on
        ''' automatically for a local service URL (False). The shadowed Url setter reads it to
        ''' decide whether it may undo that automatic choice.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <summary>
        ''' Construction reads the endpoint from application settings and decides the credential
        ''' mode once. The later Url and UseDefaultCredentials setters keep that decision consistent
        ''' when either is changed.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This goes through the shadowed Url setter below, so its credential check runs
            ' against whatever URL the base class held before.
            Me.Url = Global.EnterpriseClient.Settings.Default.EnterpriseClient_WsDataPumpNS_DataPumpService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property sets the flag to True as a side effect.
                ' The next line must come after it to mark the credentials as automatic, not
                ' caller-chosen.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' With a non-local URL the flag is True from the start, so no later Url change
                ' will turn default credentials off on the caller's behalf.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        ''' <summary>
        ''' Shadows only hides the base member. Code holding the object as a SoapHttpClientProtocol
        ''' reference sets the base Url directly and skips the credential check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are turned off only when three things hold: the old URL is
                ' local, they were enabled automatically, and the new URL is not local. Example:
                ' starting at localhost port 8080 and then moving to a remote host turns them off.
                ' Moving the other way never turns them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes the base property directly, so the flag stays False and is not
                    ' marked as caller-chosen.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The URL is replaced only after the check, because the check has to read the old
                ' value from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment counts as explicit, even one with the value already in place.
                ' From then on the Url setter leaves credentials alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        ''' <summary>
        ''' The SOAP action and namespaces must match the service's binding exactly.
        ''' Document/literal wrapped style puts the parameters, by name, inside one element named
        ''' after the method.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetFilters", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFilters(ByVal objectName As String, ByVal isList As Boolean) As System.Xml.XmlElement
            ' Invoke sends the array entries in the same order as the method's parameters.
            ' results(0) holds the return value, cast without any check of its type.
            Dim results() As Object = Me.Invoke("GetFilters", New Object() {objectName, isList})
            Return CType(results(0),System.Xml.XmlElement)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetDataSet", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDataSet(ByVal objectName As String, ByVal isList As Boolean, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal sessionFilters As String()(), <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal formFilters As String()(), ByVal lookupOnly As Boolean, ByVal searchExpr As System.Xml.XmlElement, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByRef defValues As String()(), <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal extraFilters As String()(), ByVal tableToFill As String, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByRef positionHeader As String()(), ByVal deltaDS As System.Data.DataSet) As System.Data.DataSet
            ' defValues and positionHeader are sent with their current contents as well as
            ' received. A caller passing Nothing sends an empty or absent element for them.
            Dim results() As Object = Me.Invoke("GetDataSet", New Object() {objectName, isList, sessionFilters, formFilters, lookupOnly, searchExpr, defValues, extraFilters, tableToFill, positionHeader, deltaDS})
            ' The slots after results(0) follow the order in which the ByRef parameters appear:
            ' defValues comes first, so it is results(1). The caller's variables are replaced with
            ' new arrays, not filled in place.
            defValues = CType(results(1),String()())
            positionHeader = CType(results(2),String()())
            Return CType(results(0),System.Data.DataSet)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/GetDefaultValues", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDefaultValues(ByVal objectName As String, ByVal isList As Boolean, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal sessionFilters As String()()) As <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> String()()
            ' The response is a jagged string array, with each inner array being one row of
            ' values.
            Dim results() As Object = Me.Invoke("GetDefaultValues", New Object() {objectName, isList, sessionFilters})
            Return CType(results(0),String()())
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/Update", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Update(ByVal objectName As String, ByVal isList As Boolean, ByVal deltaDS As System.Data.DataSet) As System.Data.DataSet
            ' The DataSet sent as deltaDS is serialized whole. The server's reply comes back as a
            ' separate DataSet, not merged into the caller's.
            Dim results() As Object = Me.Invoke("Update", New Object() {objectName, isList, deltaDS})
            Return CType(results(0),System.Data.DataSet)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/ExecuteStoredProc", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteStoredProc(ByVal objectName As String, ByVal isList As Boolean, ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal args As String()(), <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByRef outputArgs As String()(), ByVal deltaDS As System.Data.DataSet, ByVal commandTimeout As Integer) As System.Data.DataSet
            ' messageParamOut and outputArgs are sent with their incoming values and are
            ' overwritten from the response.
            Dim results() As Object = Me.Invoke("ExecuteStoredProc", New Object() {objectName, isList, name, messageParamName, messageParamOut, args, outputArgs, deltaDS, commandTimeout})
            ' messageParamOut precedes outputArgs in the parameter list, so it takes results(1)
            ' and outputArgs takes results(2).
            messageParamOut = CType(results(1),String)
            outputArgs = CType(results(2),String()())
            Return CType(results(0),System.Data.DataSet)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.enterprise.example/enterprise-web-services/ExecuteStoredProcReturningDataSet", RequestNamespace:="http://www.enterprise.example/enterprise-web-services", ResponseNamespace:="http://www.enterprise.example/enterprise-web-services", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteStoredProcReturningDataSet(ByVal objectName As String, ByVal isList As Boolean, ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByVal args As String()(), <System.Xml.Serialization.XmlArrayItemAttribute("ArrayOfString"), System.Xml.Serialization.XmlArrayItemAttribute(NestingLevel:=1)> ByRef outputArgs As String()(), ByVal deltaDS As System.Data.DataSet) As System.Data.DataSet
            ' The argument list is the same as ExecuteStoredProc minus commandTimeout. The index
            ' positions for the ByRef results are unchanged.
            Dim results() As Object = Me.Invoke("ExecuteStoredProcReturningDataSet", New Object() {objectName, isList, name, messageParamName, messageParamOut, args, outputArgs, deltaDS})
            messageParamOut = CType(results(1),String)
            outputArgs = CType(results(2),String()())
            Return CType(results(0),System.Data.DataSet)
        End Function

        ''' <summary>
        ''' Returns True only for a URL whose host equals localhost (ignoring case) and whose port
        ''' is 1024 or above. A URL for localhost with no port uses port 80 and returns False. A
        ''' loopback IP address returns False, because the host is compared as text.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' "Is" compares references, so this check catches Nothing and the shared String.Empty
            ' instance.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' System.Uri throws UriFormatException for a relative or malformed string, so a bad
            ' URL fails here rather than returning False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    ' The six classes below exist because the delegates at the top name them; the proxy makes no asynchronous calls.
    Public Class GetFiltersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The Friend constructor limits creation to this assembly. The class adds no Result
        ''' property, so a handler sees only Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' This has the same shape as the other event-args classes here; no result DataSet is
        ''' exposed.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetDefaultValuesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' No default-values array is exposed; only the AsyncCompletedEventArgs members are
        ''' available.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    Public Class UpdateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' These arguments pass straight to AsyncCompletedEventArgs with nothing stored locally.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    Public Class ExecuteStoredProcCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' ExecuteStoredProcCompletedEventArgs stores nothing of its own; the output arguments and
        ''' message are not carried.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class

    Public Class ExecuteStoredProcReturningDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Like the others, this only forwards the exception, the cancel flag and the user state to
        ''' the base class.
        ''' </summary>
        Friend Sub New(ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
        End Sub
    End Class
End Namespace

Namespace WsLockNS
    ''' <summary>
    ''' This delegate lives in its own namespace, so its event-args type has to be visible from
    ''' WsLockNS under this exact name.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LockCompletedEventHandler(ByVal sender As Object, ByVal e As LockCompletedEventArgs)
End Namespace

Namespace WsMetaInfoNS
    ''' <summary>
    ''' The three WsMetaInfoNS delegates follow the same sender-plus-typed-args pattern as the data
    ''' pump ones.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetObjectInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetObjectInfoCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetObjectNamesCompletedEventHandler(ByVal sender As Object, ByVal e As GetObjectNamesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetSchemaCompletedEventHandler(ByVal sender As Object, ByVal e As GetSchemaCompletedEventArgs)
End Namespace

Namespace WsSecurityNS
    ''' <summary>
    ''' The WsSecurityNS handlers each name their own event-args type, except
    ''' LogOutCompletedEventHandler further down.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompaniesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDepartmentsCompletedEventHandler(ByVal sender As Object, ByVal e As GetDepartmentsCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDivisionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetDivisionsCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetPermissionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetPermissionsCompletedEventArgs)

    ''' <summary>
    ''' The event-args type named here is IsAccessGrantedCompletedEventArgs, referenced under this
    ''' exact name from WsSecurityNS.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub IsAccessGrantedCompletedEventHandler(ByVal sender As Object, ByVal e As IsAccessGrantedCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LogInCompletedEventHandler(ByVal sender As Object, ByVal e As LogInCompletedEventArgs)

    ''' <summary>
    ''' Only this handler takes the base AsyncCompletedEventArgs, because log out returns no result;
    ''' a handler can inspect only Error, Cancelled and UserState.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LogOutCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
End Namespace

Namespace WsTranslationNS
    ''' <summary>
    ''' The WsTranslationNS delegates keep the same two-parameter shape, so one handler method can
    ''' serve several of them only if its second parameter is a shared base type.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetLanguageListCompletedEventHandler(ByVal sender As Object, ByVal e As GetLanguageListCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateDataSetCompletedEventArgs)

    ''' <summary>
    ''' TranslateLabelCompletedEventHandler names TranslateLabelCompletedEventArgs, so that type has
    ''' to be reachable under this name from WsTranslationNS.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateLabelCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateLabelCompletedEventArgs)
End Namespace
