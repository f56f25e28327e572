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
        If number Is Nothing Then Return OpenRecord("Order", "OrderHeader")
        Return OpenRecord("Order", "OrderHeader", RecordKey("OrderNumber", number))
    End Function

    ''' <summary>Opens the list of an object, paged by the BlockSize of App.config.</summary>
    Public Function OpenList(ByVal objectName As String, ByVal table As String) As IDataEditState
        Return EditFacade.Root.GetChildState(New DBDataKey(objectName, table, DBTableType.List))
    End Function

    ''' <summary>A stored record as DB.GetBusinessObject loads it for editing (the first record when key is Nothing).</summary>
    Public Function LoadRecord(ByVal objectName As String, ByVal key As FilterSet) As IBusinessObject
        Return DB.GetBusinessObject(objectName, key, DBTableType.EditView, DBTableMode.Existing)
    End Function

    ''' <summary>Column values for a view's AddNew/ExecuteUpdate, given as name, value, name, value, ...</summary>
    Public Function Pairs(ByVal ParamArray kv() As Object) As Hashtable
        Dim h As New Hashtable
        For i As Integer = 0 To kv.Length - 1 Step 2
            h(kv(i)) = kv(i + 1)
        Next
        Return h
    End Function

    ''' <summary>Whether the object's action would be enabled on the row (by default its first header row).</summary>
    Public Function ActionEnabled(ByVal bo As IBusinessObject, ByVal action As String, Optional ByVal row As DataRow = Nothing) As Boolean
        If row Is Nothing Then row = bo.DataSet.Tables(0).Rows(0)
        Dim found As IAction = Nothing
        For Each a As IAction In bo.Actions
            If a.Name = action Then found = a
        Next
        Return found.ShouldEnable(bo, row)
    End Function

    ''' <summary>The values of a column in rows (DataRows or DataRowViews), in their order.</summary>
    Public Function ColumnValues(ByVal rows As IEnumerable, ByVal column As String) As Object()
        Dim values As New List(Of Object)
        For Each r As Object In rows
            values.Add(r(column))
        Next
        Return values.ToArray()
    End Function

    ''' <summary>The values of columns in a row (a DataRow or DataRowView), in their order.</summary>
    Public Function Values(ByVal row As Object, ByVal ParamArray columns() As String) As Object()
        Dim result As New List(Of Object)
        For Each c As String In columns
            result.Add(row(c))
        Next
        Return result.ToArray()
    End Function

    Public Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>Starts a stand-in program under Mono and waits for the line it writes once it listens.</summary>
    Public Function StartStandIn(ByVal exe As String, ByVal args As String, ByVal what As String) As Diagnostics.Process
        Dim info As New Diagnostics.ProcessStartInfo("mono", """" & exe & """ " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Dim p As Diagnostics.Process = Diagnostics.Process.Start(info)
        Assert.IsNotNull(p.StandardOutput.ReadLine(), what & " did not start")
        Return p
    End Function

    ''' <summary>
    ''' Lays out an ASP.NET site in folder as the client's web pages run in - the test's assemblies in bin, a web.config
    ''' with UseDirectDataAccessor "false", WebServicesBase and the extra appSettings - and makes a T in its domain.
    ''' </summary>
    Public Function ClientSite(Of T)(ByVal folder As String, ByVal webServicesBase As String, ByVal ParamArray extra() As Xml.Linq.XElement) As T
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "bin"))
        For Each f As String In IO.Directory.GetFiles(TestContext.CurrentContext.TestDirectory, "*.dll")
            IO.File.Copy(f, IO.Path.Combine(folder, "bin", IO.Path.GetFileName(f)))
        Next
        Dim config As Xml.Linq.XElement = <configuration><appSettings>
                                                             <add key="UseDirectDataAccessor" value="false"/>
                                                             <add key="WebServicesBase" value=<%= webServicesBase %>/>
                                                             <%= extra %>
                                                         </appSettings></configuration>
        config.Save(IO.Path.Combine(folder, "web.config"))
        Return CType(System.Web.Hosting.ApplicationHost.CreateApplicationHost(GetType(T), "/", folder), T)
    End Function
End Module

''' <summary>A fixture whose every test starts on a new database, logged in as ADMIN.</summary>
Public MustInherit Class ServerFixture
    <SetUp>
    Public Sub ResetAndLogIn()
        ResetDatabase()
        Assert.IsTrue(LogIn())
    End Sub
End Class
