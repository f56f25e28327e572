' The web-service data path (UseDirectDataAccessor "false"): the client's WS classes call the web-service
' stand-in (stubs/EnterpriseWS) over SOAP, served by its host on a free localhost port, in front of the server
' stand-in. Same data as ServerTests; the site keeps its own database, created anew for this fixture.
Imports System.Configuration
Imports System.Reflection
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

<TestFixture>
Public Class WebServiceTests
    Private m_Host As System.Diagnostics.Process
    Private ReadOnly m_Saved As New Dictionary(Of String, String)

    <OneTimeSetUp>
    Public Sub StartHost()
        ' tests/EnterpriseClient.Tests/bin/<Configuration>/net48 -> stubs/EnterpriseWS/Host/bin/<Configuration>/net48
        Dim testDir As String = TestContext.CurrentContext.TestDirectory
        Dim hostDir As String = IO.Path.GetFullPath(IO.Path.Combine(testDir, "..", "..", "..", "..", "..", "stubs", "EnterpriseWS", "Host", "bin",
                                                                    IO.Path.GetFileName(IO.Path.GetDirectoryName(testDir)), "net48"))
        Dim site As String = IO.Path.Combine(hostDir, "site")
        IO.File.Delete(IO.Path.Combine(site, "enterprise.db"))
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim info As New System.Diagnostics.ProcessStartInfo("mono", String.Format("""{0}"" ""{1}"" {2}", IO.Path.Combine(hostDir, "EnterpriseWSHost.exe"), site, port))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        m_Host = System.Diagnostics.Process.Start(info)
        Assert.IsNotNull(m_Host.StandardOutput.ReadLine(), "web-service host did not start")
        SetSetting("UseDirectDataAccessor", "false")
        SetSetting("WebServicesBase", "http://localhost:" & port & "/")
        DB.DataAccessor = Nothing
    End Sub

    <OneTimeTearDown>
    Public Sub StopHost()
        For Each kv As KeyValuePair(Of String, String) In m_Saved.ToList()
            SetSetting(kv.Key, kv.Value)
        Next
        DB.DataAccessor = Nothing
        EditFacade.Reset()
        m_Host.Kill()
        m_Host.WaitForExit()
    End Sub

    ''' <summary>
    ''' Sets an appSetting (Nothing removes it) and keeps its first value for StopHost. AppSettings is read-only,
    ''' but Mono builds it anew on every read from the Configuration it keeps, whose settings can be changed.
    ''' </summary>
    Private Sub SetSetting(ByVal key As String, ByVal value As String)
        If Not m_Saved.ContainsKey(key) Then m_Saved(key) = ConfigurationManager.AppSettings(key)
        Dim system As Object = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Dim settings As KeyValueConfigurationCollection = CType(system.GetType().GetField("cfg", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), Configuration).AppSettings.Settings
        settings.Remove(key)
        If value IsNot Nothing Then settings.Add(key, value)
    End Sub

    <SetUp>
    Public Sub SetUp()
        EditFacade.Reset()
        Assert.IsTrue(LogIn())
    End Sub

    <Test>
    Public Sub LogInHoldsForEveryServiceUntilLogOut()
        Dim security As ISecurityManager = DB.DataAccessor.GetSecurityManager()
        Assert.AreEqual("WsSecurityManager", security.GetType().Name)
        Assert.IsTrue(SessionData.ActiveInstance.Permissions("Order"))
        Assert.IsTrue(security.AccessGranted)
        Assert.IsTrue(DB.IsAccessible("Order"))
        security.LogOut()
        Assert.IsFalse(security.AccessGranted)
        Assert.Throws(Of EnterpriseCommon.Security.AccessDeniedException)(Sub() OpenOrder("100003"))
        Assert.IsFalse(LogIn("ADMIN", "wrong"))
    End Sub

    <Test>
    Public Sub OrdersAreListedAndPaged()
        Dim view As IView = ViewFacade.CreateView(OpenList("Order", "OrderHeader"), "OrderHeader")
        Dim approx As Integer
        Dim numbers = Function(rows As IEnumerable) rows.Cast(Of DataRowView)().Select(Function(r) CStr(r("OrderNumber"))).ToArray()
        Assert.AreEqual({"100001", "100002", "100003"}, numbers(view.ExecuteSelect("OrderNumber", 0, 3, approx)))
        Assert.AreEqual({"100004", "100005", "100006"}, numbers(view.ExecuteSelect("OrderNumber", 3, 3, approx)))
    End Sub

    <Test>
    Public Sub OrdersAreEditedAndAdded()
        Dim order As IDataEditState = OpenOrder("100003")
        Assert.AreEqual(3, order.BusinessObject.DataSet.Tables("OrderDetail").Rows.Count)
        order.RowView("Notes") = "sent by SOAP"
        order.Accept()
        Dim again As IBusinessObject = DB.GetBusinessObject("Order", RecordKey("OrderNumber", "100003"), DBTableType.EditView, DBTableMode.Existing)
        Assert.AreEqual("sent by SOAP", again.DataSet.Tables("OrderHeader").Rows(0)("Notes"))

        Dim added As IDataEditState = OpenOrder()
        Assert.AreEqual("DEFAULT", added.RowView("OrderNumber"))
        Assert.AreEqual(DateTime.Today, added.RowView("OrderDate"))
        added.RowView("CustomerID") = "ACME"
        added.Flush()
        Assert.AreEqual("100008", added.Key.FilterSet("OrderNumber"))
    End Sub

    <Test>
    Public Sub StoredProcedureRunsOnTheServer()
        Dim bo As IBusinessObject = DB.GetBusinessObject("Order", RecordKey("OrderNumber", "100003"), DBTableType.EditView, DBTableMode.Existing)
        Dim args As FilterSet = RecordKey("OrderNumber", "100003")
        args("CommandText") = "UPDATE [OrderHeader] SET Memorize=1 WHERE " & FilterSet.CreateFromPrimaryKey(bo.DataSet.Tables(0).Rows(0)).ToSqlFilter()
        bo.DataPump.ExecuteStoredProc("enterprise.SysExec", Nothing, Nothing, args, Nothing, Nothing, True, 0)
        bo.Fill(Nothing)
        Assert.IsTrue(bo.DataSet.Tables(0).Rows(0)("Memorize"))
        Assert.Throws(Of StoredProcedureException)(Sub() bo.DataPump.ExecuteStoredProc("enterprise.NoSuchProcedure", Nothing, Nothing, args, Nothing, Nothing, True, 0))
    End Sub

    <Test>
    Public Sub LockAndTranslationGoThroughTheirServices()
        Dim order As IDataEditState = OpenOrder("100003")
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", True))
        Assert.IsFalse(order.Lock("CLERK", "OrderHeader", True))
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", False))

        Dim t As ITranslator = DB.DataAccessor.GetTranslator()
        Assert.AreEqual("Sales Order", t.Translate("Order"))
        Assert.AreEqual("fallback", t.Translate("NoSuchText", "fallback"))
        Dim ds As New DataSet
        ds.Tables.Add("Translation").Columns.AddRange({New DataColumn("ObjectID"), New DataColumn("TranslatedText")})
        t.Translate(ds)
        Assert.AreEqual("Sales Order", ds.Tables("Translation").Select("ObjectID = 'Order'")(0)("TranslatedText"))
    End Sub
End Class
