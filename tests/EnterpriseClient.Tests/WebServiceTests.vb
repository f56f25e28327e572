' The web-service data path: the client's WS classes call the web-service stand-in (stubs/EnterpriseWS) over SOAP,
' served by its host on a free localhost port, in front of the server stand-in (same data as ServerTests; the site
' keeps its own database, made anew here). The client runs in an AppDomain of its own whose config file sets
' UseDirectDataAccessor "false" and WebServicesBase (AppSettings cannot be changed at run time), so the tests
' that use the direct accessor in this domain are not touched.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

<TestFixture>
Public Class WebServiceTests
    Private m_Host As System.Diagnostics.Process
    Private m_Client As AppDomain
    Private m_Config As String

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
        Dim first = m_Host.StandardOutput.ReadLine()
        TestContext.Progress.WriteLine("DBG host: " & first)
        Assert.IsNotNull(first, "web-service host did not start")

        Dim config As XDocument = XDocument.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        config.Root.<appSettings>.<add>.Where(Function(a) a.@key = "UseDirectDataAccessor").Remove()
        config.Root.<appSettings>(0).Add(<add key="UseDirectDataAccessor" value="false"/>, <add key="WebServicesBase" value=<%= "http://localhost:" & port & "/" %>/>)
        m_Config = IO.Path.GetTempFileName()
        config.Save(m_Config)
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = testDir
        setup.ConfigurationFile = m_Config
        m_Client = AppDomain.CreateDomain("ws-client", Nothing, setup)
    End Sub

    <OneTimeTearDown>
    Public Sub StopHost()
        m_Host.Kill()
        m_Host.WaitForExit()
        AppDomain.Unload(m_Client)
        IO.File.Delete(m_Config)
    End Sub

    ''' <summary>Runs a test in the client's domain, logged in (through WsSecurityManager) as ADMIN.</summary>
    Private Sub InClient(ByVal test As CrossAppDomainDelegate)
        m_Client.DoCallBack(Sub()
                                EditFacade.Reset()
                                Console.WriteLine("DBG client: " & EnterpriseCommon.Configuration.Config.GetSetting("WebServicesBase") & " " & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile & " " & System.Configuration.ConfigurationManager.AppSettings("UseDirectDataAccessor"))
                                Assert.IsTrue(LogIn())
                            End Sub)
        m_Client.DoCallBack(test)
    End Sub

    <Test>
    Public Sub LogInHoldsForEveryServiceUntilLogOut()
        InClient(Sub()
                     Dim security As ISecurityManager = DB.DataAccessor.GetSecurityManager()
                     Assert.AreEqual("WsSecurityManager", security.GetType().Name)
                     Assert.IsTrue(SessionData.ActiveInstance.Permissions("Order"))
                     Assert.IsTrue(security.AccessGranted)
                     Assert.IsTrue(DB.IsAccessible("Order"))
                     security.LogOut()
                     Assert.IsFalse(security.AccessGranted)
                     Assert.Throws(Of EnterpriseCommon.Security.AccessDeniedException)(Sub() OpenOrder("100003"))
                     Assert.IsFalse(LogIn("ADMIN", "wrong"))
                 End Sub)
    End Sub

    <Test>
    Public Sub OrdersAreListedAndPaged()
        InClient(Sub()
                     Dim view As IView = ViewFacade.CreateView(OpenList("Order", "OrderHeader"), "OrderHeader")
                     Dim approx As Integer
                     Dim numbers = Function(rows As IEnumerable) rows.Cast(Of DataRowView)().Select(Function(r) CStr(r("OrderNumber"))).ToArray()
                     Assert.AreEqual({"100001", "100002", "100003"}, numbers(view.ExecuteSelect("OrderNumber", 0, 3, approx)))
                     Assert.AreEqual({"100004", "100005", "100006"}, numbers(view.ExecuteSelect("OrderNumber", 3, 3, approx)))
                 End Sub)
    End Sub

    <Test>
    Public Sub OrdersAreEditedAndAdded()
        InClient(Sub()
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
                 End Sub)
    End Sub

    <Test>
    Public Sub StoredProcedureRunsOnTheServer()
        InClient(Sub()
                     Dim bo As IBusinessObject = DB.GetBusinessObject("Order", RecordKey("OrderNumber", "100003"), DBTableType.EditView, DBTableMode.Existing)
                     Dim args As FilterSet = RecordKey("OrderNumber", "100003")
                     args("CommandText") = "UPDATE [OrderHeader] SET Memorize=1 WHERE " & FilterSet.CreateFromPrimaryKey(bo.DataSet.Tables(0).Rows(0)).ToSqlFilter()
                     bo.DataPump.ExecuteStoredProc("enterprise.SysExec", Nothing, Nothing, args, Nothing, Nothing, True, 0)
                     bo.Fill(Nothing)
                     Assert.IsTrue(bo.DataSet.Tables(0).Rows(0)("Memorize"))
                     Assert.Throws(Of StoredProcedureException)(Sub() bo.DataPump.ExecuteStoredProc("enterprise.NoSuchProcedure", Nothing, Nothing, args, Nothing, Nothing, True, 0))
                 End Sub)
    End Sub

    <Test>
    Public Sub LockAndTranslationGoThroughTheirServices()
        InClient(Sub()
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
                 End Sub)
    End Sub
End Class
