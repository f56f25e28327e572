' Stand-in for the product's web services: the link from the services to the server stand-in
' (stubs/EnterpriseServer), and the conversions every service shares.
Imports System.Web.Services.Protocols
Imports EnterpriseCommon.Core

Friend Module ServerLink
    ''' <summary>The SOAP namespaces of the client's proxies (src/Ws*NS).</summary>
    Public Const DataNs As String = "http://www.enterprise.example/enterprise-web-services"
    Public Const SecurityNs As String = "http://services.example/enterprise-web-services"

    ''' <summary>
    ''' ServerDataAccessor wrapped in RestrictedDataAccessor, as src/Core/DB.vb builds it for direct access;
    ''' one for the site. Its checks read SessionData, which is kept per ASP.NET session.
    ''' </summary>
    Public ReadOnly Accessor As IDataAccessor = New EnterpriseServer.Security.RestrictedDataAccessor With {
        .DataAccessor = New EnterpriseServer.Core.ServerDataAccessor}

    ''' <summary>The fault a web method throws for an exception; the client's UnwrapException reverses it.</summary>
    Public Function Fault(ByVal ex As Exception) As SoapException
        Return EnterpriseCommon.ErrorHandling.ExceptionTransport.CreateSoapException(ex)
    End Function

    ''' <summary>isList on the wire is "type = DBTableType.Table" (src/WS/WsDataAccessor.vb).</summary>
    Public Function TableType(ByVal isList As Boolean) As DBTableType
        If isList Then Return DBTableType.Table
        Return DBTableType.EditView
    End Function

    Public Function ToFilterSet(ByVal jagged As String()()) As FilterSet
        If jagged Is Nothing Then Return Nothing
        Return FilterSet.CreateFromJaggedArray(jagged)
    End Function
End Module
