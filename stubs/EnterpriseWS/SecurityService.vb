' Stand-in for the product's SecurityService web service (proxy: src/WsSecurityNS). The login lives in the
' ASP.NET session, so every service the client calls with the same cookie sees it.
<WebService(Namespace:=ServerLink.SecurityNs)>
Public Class SecurityService
    Inherits WebService

    <WebMethod(EnableSession:=True)>
    Public Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean
        Try
            Return Accessor.GetSecurityManager().LogIn(company, division, department, username, password, machine, ip)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Sub LogOut()
        Try
            Accessor.GetSecurityManager().LogOut()
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Sub

    ''' <summary>Rows {name, "True"/"False"}, as WsSecurityManager.GetPermissions reads them.</summary>
    <WebMethod(EnableSession:=True)>
    Public Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As String()()
        Try
            Dim rows As New List(Of String())
            For Each p As KeyValuePair(Of String, Boolean) In Accessor.GetSecurityManager().GetPermissions(company, division, department, username)
                rows.Add(New String() {p.Key, p.Value.ToString()})
            Next
            Return rows.ToArray()
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetCompanies() As String()
        Try
            Return Accessor.GetSecurityManager().GetCompanies()
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetDivisions(ByVal company As String) As String()
        Try
            Return Accessor.GetSecurityManager().GetDivisions(company)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetDepartments(ByVal company As String, ByVal division As String) As String()
        Try
            Return Accessor.GetSecurityManager().GetDepartments(company, division)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function IsAccessGranted() As Boolean
        Try
            Return Accessor.GetSecurityManager().AccessGranted
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function
End Class
