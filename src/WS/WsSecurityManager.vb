' Implements ISecurityManager by calling a SOAP security service. The division and department
' lists are fetched with their parent company and division as arguments. LogIn authenticates and,
' on success, fills SessionData.ActiveInstance with the user, permissions and organisation
' filters. AccessGranted asks the service again on every read. Each request reattaches session
' cookies through WsHelper.InitSession and rethrows SOAP faults as the exception
' ExceptionTransport unwraps.
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.ErrorHandling
Imports WsSecurityNS = EnterpriseClient.WsSecurityNS
Imports System.Web.Services.Protocols

Namespace WS
    Friend Class WsSecurityManager
        Implements ISecurityManager

        Sub New()
            m_WS = New WsSecurityNS.SecurityService()
            WsHelper.PrepareWebService(m_WS)
        End Sub

        Private m_WS As WsSecurityNS.SecurityService

        Public Function GetCompanies() As String() Implements ISecurityManager.GetCompanies
            Diag.Trace()

            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.GetCompanies()
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        Public Function GetDepartments(ByVal company As String, ByVal division As String) As String() Implements ISecurityManager.GetDepartments
            Diag.Trace(company, division)

            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.GetDepartments(company, division)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        Public Function GetDivisions(ByVal company As String) As String() Implements ISecurityManager.GetDivisions
            Diag.Trace(company)

            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.GetDivisions(company)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns the service's answer, and False leaves session data untouched. On True,
        ''' permissions come from a second service call made after LoggedIn, EmployeeID and
        ''' EmployeePassword are already set, so if that call fails those stay set while the
        ''' exception propagates.
        ''' </summary>
        Public Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean _
            Implements EnterpriseCommon.Core.ISecurityManager.LogIn
            ' The trace replaces the password with a fixed placeholder and leaves out machine and
            ' ip.
            Diag.Trace(company, division, department, username, "***HIDDEN***")

            WsHelper.InitSession(m_WS)
            Try
                If m_WS.LogIn(company, division, department, username, password, machine, ip) Then
                    SessionData.ActiveInstance.LoggedIn = True
                    SessionData.ActiveInstance.EmployeeID = username
                    SessionData.ActiveInstance.EmployeePassword = password
                    SessionData.ActiveInstance.Permissions = GetPermissions(company, division, department, username)
                    ' A new FilterSet replaces any earlier session filters and holds only the
                    ' three organisation IDs from this login.
                    SessionData.ActiveInstance.SessionFilters = New FilterSet
                    SessionData.ActiveInstance.SessionFilters("CompanyID") = company
                    SessionData.ActiveInstance.SessionFilters("DivisionID") = division
                    SessionData.ActiveInstance.SessionFilters("DepartmentID") = department
                    Return True
                Else
                    Return False
                End If
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        Public Sub LogOut() Implements EnterpriseCommon.Core.ISecurityManager.LogOut
            Diag.Trace()

            WsHelper.InitSession(m_WS)
            Try
                m_WS.LogOut()
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a name-to-flag dictionary from the service's rows. Rows with fewer than two
        ''' elements are skipped, extra elements are ignored, and a repeated name keeps its last
        ''' value. Convert.ToBoolean accepts "True" or "false" in any case and maps Nothing to
        ''' False, while a value such as "1" throws FormatException, which is logged and the row
        ''' skipped.
        ''' </summary>
        Public Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As System.Collections.Generic.IDictionary(Of String, Boolean) Implements EnterpriseCommon.Core.ISecurityManager.GetPermissions
            Diag.Trace(company, division, department, username)

            Dim res As New Dictionary(Of String, Boolean)
            Dim data As String()()

            WsHelper.InitSession(m_WS)
            Try
                data = m_WS.GetPermissions(company, division, department, username)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

            For Each row As String() In data
                If row.Length >= 2 Then
                    Try
                        res(row(0)) = Convert.ToBoolean(row(1))
                    Catch ex As System.FormatException
                        Diag.Dbg("unable value to parse as Boolean: <{0}> = <{1}>", row(0), row(1))
                    End Try
                End If
            Next

            Return res
        End Function

        ''' <summary>
        ''' Not cached: every read makes a service call and writes the result to the debug log.
        ''' </summary>
        Public ReadOnly Property AccessGranted() As Boolean Implements ISecurityManager.AccessGranted
            Get
                WsHelper.InitSession(m_WS)

                Dim res As Boolean
                Try
                    res = m_WS.IsAccessGranted()
                Catch ex As SoapException
                    Throw ExceptionTransport.UnwrapException(ex)
                End Try
                Diag.Dbg("{0}", res)
                Return res
            End Get

        End Property
    End Class
End Namespace
