' The web-service data path: the client's WS classes call the web-service stand-in (stubs/EnterpriseWS) over SOAP,
' served by its host on a free localhost port, in front of the server stand-in (same data as ServerTests; the site
' keeps its own database, made anew here). The client runs as web pages run it, in an ASP.NET application domain
' whose web.config sets UseDirectDataAccessor "false" and WebServicesBase. Not in NUnit's own domain: under Mono the
' first web-service proxy in any domain but the process's first swaps its configuration for machine.config, so the
' AppSettings of the test's App.config vanish for the rest of the run.
Imports System.IO
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

<TestFixture>
Public Class WebServiceTests
    Private m_Host As Diagnostics.Process
    Private m_Site As String
    Private m_Client As Client

    ''' <summary>Lives in the client's domain and runs each test there, logged in as ADMIN through WsSecurityManager.</summary>
    Public Class Client
        Inherits MarshalByRefObject

        ''' <summary>
        ''' Every test runs through here, so each starts from a reset edit facade and a fresh ADMIN
        ''' login. The login matters because the log-out test leaves the session logged out, and
        ''' without it later tests would depend on run order.
        ''' </summary>
        Public Sub Run(ByVal test As CrossAppDomainDelegate)
            EditFacade.Reset()
            Assert.IsTrue(LogIn())
            ' The delegate is a CrossAppDomainDelegate, which is why each test body is a Shared
            ' sub: it carries no fixture instance into the client's domain.
            test()
        End Sub
    End Class

    <OneTimeSetUp>
    Public Sub StartHost()
        ' tests/EnterpriseClient.Tests/bin/<Configuration>/net48 -> stubs/EnterpriseWS/Host/bin/<Configuration>/net48
        Dim testDir As String = TestContext.CurrentContext.TestDirectory
        ' The five ".." steps climb from net48 through the configuration folder, bin, the test
        ' project and tests to the repository root. The configuration name is read back from
        ' testDir, so "…/bin/Debug/net48" gives "Debug".
        Dim hostDir As String = Path.GetFullPath(Path.Combine(testDir, "..", "..", "..", "..", "..", "stubs", "EnterpriseWS", "Host", "bin",
                                                                  Path.GetFileName(Path.GetDirectoryName(testDir)), "net48"))
        ' Removing the database makes the host build it anew, so every run starts from the same
        ' seeded orders.
        File.Delete(Path.Combine(hostDir, "site", "enterprise.db"))
        Dim port As Integer = FreePort()
        ' The site path is quoted because it may contain spaces. The port comes second on the
        ' host's command line.
        m_Host = StartStandIn(Path.Combine(hostDir, "EnterpriseWSHost.exe"), """" & Path.Combine(hostDir, "site") & """ " & port, "web-service host")
        ' Naming the client site after the port keeps concurrent runs on different ports apart.
        ' StopHost deletes this folder.
        m_Site = Path.Combine(Path.GetTempPath(), "ws-client-" & port)
        m_Client = ClientSite(Of Client)(m_Site, "http://localhost:" & port & "/", <add key="BlockSize" value="3"/>)
    End Sub

    <OneTimeTearDown>
    Public Sub StopHost()
        ' WaitForExit follows Kill so the host process has really ended before the fixture
        ' finishes.
        m_Host.Kill()
        m_Host.WaitForExit()
        Directory.Delete(m_Site, True)
    End Sub

    <Test>
    Public Sub LogInHoldsForEveryServiceUntilLogOut()
        m_Client.Run(AddressOf LogInHoldsForEveryServiceUntilLogOutInClient)
    End Sub

    ''' <summary>
    ''' One login has to cover every service until LogOut. After that, opening an order is refused,
    ''' and a wrong password makes LogIn return False rather than throw.
    ''' </summary>
    Private Shared Sub LogInHoldsForEveryServiceUntilLogOutInClient()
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
        m_Client.Run(AddressOf OrdersAreListedAndPagedInClient)
    End Sub

    Private Shared Sub OrdersAreListedAndPagedInClient()
        Dim view As IView = ViewFacade.CreateView(OpenList("Order", "OrderHeader"), "OrderHeader")
        Dim approx As Integer
        ' ExecuteSelect takes a start row and a row count, and approx is filled but unchecked.
        ' Start 0, count 3 yields 100001 to 100003, and start 3, count 3 yields the next three.
        Assert.AreEqual({"100001", "100002", "100003"}, ColumnValues(view.ExecuteSelect("OrderNumber", 0, 3, approx), "OrderNumber"))
        Assert.AreEqual({"100004", "100005", "100006"}, ColumnValues(view.ExecuteSelect("OrderNumber", 3, 3, approx), "OrderNumber"))
    End Sub

    <Test>
    Public Sub OrdersAreEditedAndAdded()
        m_Client.Run(AddressOf OrdersAreEditedAndAddedInClient)
    End Sub

    Private Shared Sub OrdersAreEditedAndAddedInClient()
        Dim order As IDataEditState = OpenOrder("100003")
        Assert.AreEqual(3, order.BusinessObject.DataSet.Tables("OrderDetail").Rows.Count)
        order.RowView("Notes") = "sent by SOAP"
        order.BusinessObject.ReloadLookupTables()
        order.Accept()
        Dim again As IBusinessObject = LoadRecord("Order", RecordKey("OrderNumber", "100003"))
        Assert.AreEqual("sent by SOAP", again.DataSet.Tables("OrderHeader").Rows(0)("Notes"))

        Dim added As IDataEditState = OpenOrder()
        ' A new order carries the placeholder number "DEFAULT" until Flush. The server-assigned
        ' number is then read back from the record's key.
        Assert.AreEqual("DEFAULT", added.RowView("OrderNumber"))
        Assert.AreEqual(DateTime.Today, added.RowView("OrderDate"))
        added.RowView("CustomerID") = "ACME"
        added.Flush()
        Dim number As String = CStr(added.Key.FilterSet("OrderNumber"))
        Assert.AreNotEqual("DEFAULT", number)
        Dim saved As IBusinessObject = LoadRecord("Order", RecordKey("OrderNumber", number))
        Assert.AreEqual("ACME", saved.DataSet.Tables("OrderHeader").Rows(0)("CustomerID"))
    End Sub

    <Test>
    Public Sub PostingActionsRunTheirProceduresOnTheServer()
        m_Client.Run(AddressOf PostingActionsRunTheirProceduresOnTheServerInClient)
    End Sub

    Private Shared Sub PostingActionsRunTheirProceduresOnTheServerInClient()
        Dim order As IDataEditState = OpenOrder("100003")
        ' The second post is expected to fail with the server's message. UnPostOrder then restores
        ' order 100003, because the site database is shared by all tests in the run.
        order.PerformAction("PostAction")
        Assert.IsTrue(order.RowView("Posted"))
        StringAssert.EndsWith("100003 is already posted.", Assert.Throws(Of StoredProcedureException)(Sub() order.PerformAction("PostAction")).Message)
        order.PerformAction("UnPostOrder")
        Assert.IsFalse(order.RowView("Posted"))
    End Sub

    <Test>
    Public Sub LockAndTranslationGoThroughTheirServices()
        m_Client.Run(AddressOf LockAndTranslationGoThroughTheirServicesInClient)
    End Sub

    Private Shared Sub LockAndTranslationGoThroughTheirServicesInClient()
        Dim order As IDataEditState = OpenOrder("100003")
        ' ADMIN takes the lock, CLERK is refused while it is held, and passing False releases it.
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", True))
        Assert.IsFalse(order.Lock("CLERK", "OrderHeader", True))
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", False))

        Dim t As ITranslator = DB.DataAccessor.GetTranslator()
        Assert.AreEqual("Sales Order", t.Translate("Order"))
        Assert.AreEqual("fallback", t.Translate("NoSuchText", "fallback"))
        ' The DataSet needs only the ObjectID and TranslatedText columns. Translate fills
        ' TranslatedText in place for each row.
        Dim ds As New DataSet
        ds.Tables.Add("Translation").Columns.AddRange({New DataColumn("ObjectID"), New DataColumn("TranslatedText")})
        t.Translate(ds)
        Assert.AreEqual("Sales Order", ds.Tables("Translation").Select("ObjectID = 'Order'")(0)("TranslatedText"))
    End Sub
End Class
