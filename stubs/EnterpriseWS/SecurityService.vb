' Stand-in for the product's SecurityService web service (proxy: src/WsSecurityNS). The login lives in the
' ASP.NET session, so every service the client calls with the same cookie sees it.
<WebService(Namespace:=ServerLink.SecurityNs)>
Public Class SecurityService
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean
        Return Run(Function() Accessor.GetSecurityManager().LogIn(company, division, department, username, password, machine, ip))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Sub LogOut()
        Run(Sub() Accessor.GetSecurityManager().LogOut())
    End Sub

    ''' <summary>Rows {name, "True"/"False"}, as WsSecurityManager.GetPermissions reads them.</summary>
    <WebMethod(EnableSession:=True)>
    Public Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As String()()
        Return Run(Function() Accessor.GetSecurityManager().GetPermissions(company, division, department, username) _
                       .Select(Function(p) New String() {p.Key, p.Value.ToString()}).ToArray())
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetCompanies() As String()
        Return Run(Function() Accessor.GetSecurityManager().GetCompanies())
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetDivisions(ByVal company As String) As String()
        Return Run(Function() Accessor.GetSecurityManager().GetDivisions(company))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetDepartments(ByVal company As String, ByVal division As String) As String()
        Return Run(Function() Accessor.GetSecurityManager().GetDepartments(company, division))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function IsAccessGranted() As Boolean
        Return Run(Function() Accessor.GetSecurityManager().AccessGranted)
    End Function
End Class
