Imports EnterpriseCommon.Util

Namespace Core
    ''' <summary>
    ''' The logged-in user of the current session: one per ASP.NET session when there is one,
    ''' else one per process.
    ''' </summary>
    <Serializable()> _
    Public Class SessionData
        Public Shared ReadOnly Property ActiveInstance() As SessionData
            Get
                Return InterningSessionWrapper(Of SessionData).Item
            End Get
        End Property

        Public Property LoggedIn As Boolean
        Public Property EmployeeID As String
        Public Property EmployeePassword As String
        ''' <summary>Object name to right: True may change the object, False may only read it.</summary>
        Public Property Permissions As IDictionary(Of String, Boolean)
        ''' <summary>CompanyID, DivisionID and DepartmentID after log-in.</summary>
        Public Property SessionFilters As FilterSet
    End Class
End Namespace
