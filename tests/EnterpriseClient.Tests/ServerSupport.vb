' Test support for the server stand-in (stubs/EnterpriseServer), which DB.DataAccessor loads by the path in
' App.config (ServerAssemblyPath) and which keeps its data in the SQLite file ServerDatabasePath.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Core

Public Module TestServer
    ''' <summary>Forgets every edit state and deletes the database, which the server then creates anew from its Sql/ files.</summary>
    Public Sub ResetDatabase()
        EditFacade.Reset()
        Dim file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationManager.AppSettings("ServerDatabasePath"))
        If IO.File.Exists(file) Then IO.File.Delete(file)
    End Sub

    ''' <summary>Logs an employee of DEMO/DEFAULT/DEFAULT in (ADMIN may do everything; CLERK has no right on Order).</summary>
    Public Function LogIn(Optional ByVal employee As String = "ADMIN", Optional ByVal password As String = "admin") As Boolean
        Return DB.DataAccessor.GetSecurityManager().LogIn("DEMO", "DEFAULT", "DEFAULT", employee, password, "test", "localhost")
    End Function

    ''' <summary>The key of a record of DEMO/DEFAULT/DEFAULT, e.g. RecordKey("OrderNumber", "100003").</summary>
    Public Function RecordKey(ByVal column As String, ByVal value As Object) As FilterSet
        Dim fs As New FilterSet
        fs("CompanyID") = "DEMO"
        fs("DivisionID") = "DEFAULT"
        fs("DepartmentID") = "DEFAULT"
        fs(column) = value
        Return fs
    End Function

    ''' <summary>Opens a record of an object for editing as a page does (a new one when key is Nothing).</summary>
    Public Function OpenRecord(ByVal objectName As String, ByVal table As String, Optional ByVal key As FilterSet = Nothing) As IDataEditState
        Dim k As New DBDataKey(objectName, table, DBTableType.EditView)
        If key IsNot Nothing Then k.FilterSet = key
        Return EditFacade.Root.GetChildState(k)
    End Function

    ''' <summary>Opens an order for editing (a new one when number is Nothing).</summary>
    Public Function OpenOrder(Optional ByVal number As String = Nothing) As IDataEditState
        Return OpenRecord("Order", "OrderHeader", If(number Is Nothing, Nothing, RecordKey("OrderNumber", number)))
    End Function

    ''' <summary>Opens the list of an object, paged by the BlockSize of App.config.</summary>
    Public Function OpenList(ByVal objectName As String, ByVal table As String) As IDataEditState
        Return EditFacade.Root.GetChildState(New DBDataKey(objectName, table, DBTableType.List))
    End Function
End Module
