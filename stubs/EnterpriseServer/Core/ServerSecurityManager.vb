' Stand-in for the product's server: its security manager (log-in against PayrollEmployees, rights from
' AccessPermissions).
Imports EnterpriseCommon.Core

Namespace Core
    ''' <summary>
    ''' Logs an employee of a company/division/department in and out of SessionData.ActiveInstance.
    ''' An AccessPermissions row with ObjectName "*" gives its right on every business object; rows naming
    ''' an object override it.
    ''' </summary>
    Public Class ServerSecurityManager
        Implements ISecurityManager

        Private ReadOnly m_Accessor As IDataAccessor

        Public Sub New(ByVal accessor As IDataAccessor)
            m_Accessor = accessor
        End Sub

        Private Shared Function List(ByVal sql As String, ByVal ParamArray args() As Object) As String()
            Using cn As SqliteConnection = Database.Open()
                Dim rows As DataTable = Database.Query(cn, Nothing, sql, args)
                Dim result(rows.Rows.Count - 1) As String
                For i As Integer = 0 To rows.Rows.Count - 1
                    result(i) = CStr(rows.Rows(i)(0))
                Next
                Return result
            End Using
        End Function

        Public Function GetCompanies() As String() Implements ISecurityManager.GetCompanies
            Return List("SELECT DISTINCT CompanyID FROM Companies ORDER BY CompanyID")
        End Function

        Public Function GetDivisions(ByVal company As String) As String() Implements ISecurityManager.GetDivisions
            Return List("SELECT DISTINCT DivisionID FROM Companies WHERE CompanyID = @p0 ORDER BY DivisionID", company)
        End Function

        Public Function GetDepartments(ByVal company As String, ByVal division As String) As String() Implements ISecurityManager.GetDepartments
            Return List("SELECT DISTINCT DepartmentID FROM Companies WHERE CompanyID = @p0 AND DivisionID = @p1 ORDER BY DepartmentID", company, division)
        End Function

        Public Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean Implements ISecurityManager.LogIn
            LogOut()
            Dim found As String() = List("SELECT EmployeeID FROM PayrollEmployees WHERE CompanyID = @p0 AND DivisionID = @p1 AND DepartmentID = @p2 AND EmployeeID = @p3 AND EmployeePassword = @p4",
                                         company, division, department, username, IIf(password Is Nothing, "", password))
            If found.Length = 0 Then Return False
            Dim s As SessionData = SessionData.ActiveInstance
            s.EmployeeID = found(0)
            s.EmployeePassword = password
            s.Permissions = GetPermissions(company, division, department, found(0))
            Dim filters As New FilterSet
            filters("CompanyID") = company
            filters("DivisionID") = division
            filters("DepartmentID") = department
            s.SessionFilters = filters
            s.LoggedIn = True
            Return True
        End Function

        Public Sub LogOut() Implements ISecurityManager.LogOut
            Dim s As SessionData = SessionData.ActiveInstance
            s.LoggedIn = False
            s.EmployeeID = Nothing
            s.EmployeePassword = Nothing
            s.Permissions = Nothing
            s.SessionFilters = Nothing
        End Sub

        ''' <summary>Object name to right: True may change the object, False may only read it.</summary>
        Public Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As IDictionary(Of String, Boolean) Implements ISecurityManager.GetPermissions
            Dim result As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            Using cn As SqliteConnection = Database.Open()
                Dim rows As DataTable = Database.Query(cn, Nothing, "SELECT ObjectName, CanUpdate FROM AccessPermissions WHERE CompanyID = @p0 AND DivisionID = @p1 AND DepartmentID = @p2 AND EmployeeID = @p3",
                                                       company, division, department, username)
                For Each r As DataRow In rows.Select("ObjectName = '*'")
                    For Each name As String In m_Accessor.GetObjectNames()
                        result(name) = CBool(r("CanUpdate"))
                    Next
                Next
                For Each r As DataRow In rows.Select("ObjectName <> '*'")
                    result(CStr(r("ObjectName"))) = CBool(r("CanUpdate"))
                Next
            End Using
            Return result
        End Function

        Public ReadOnly Property AccessGranted As Boolean Implements ISecurityManager.AccessGranted
            Get
                Return SessionData.ActiveInstance.LoggedIn
            End Get
        End Property
    End Class
End Namespace
