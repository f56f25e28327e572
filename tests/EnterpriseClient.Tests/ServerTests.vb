' Tests of the server stand-in's jobs through the program's own joins: DB.DataAccessor loaded by path,
' edit states (EditFacade) and views (ViewFacade), on the Order business object.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Security

''' <summary>
''' ServerFixture resets the database before each test, so the deletes, locks and new numbers made
''' here never carry over, and each test sees the same seven seeded orders, 100001 to 100007.
''' </summary>
<TestFixture>
Public Class ServerTests
    Inherits ServerFixture

    <Test>
    Public Sub LogInChecksThePassword()
        ' A failed login ends the ADMIN session the fixture opened, so the session reports logged
        ' out and Order is not accessible until a correct login.
        Assert.IsFalse(LogIn("ADMIN", "wrong"))
        Assert.IsFalse(SessionData.ActiveInstance.LoggedIn)
        Assert.IsFalse(DB.IsAccessible("Order"))
        Assert.IsTrue(LogIn())
        ' A good login sets the session filters to the company and the per-object permissions that
        ' DB.IsAccessible reads.
        Assert.AreEqual("DEMO", SessionData.ActiveInstance.SessionFilters("CompanyID"))
        Assert.IsTrue(SessionData.ActiveInstance.Permissions("Order"))
        Assert.IsTrue(DB.IsAccessible("Order"))
    End Sub

    <Test>
    Public Sub ListIsPagedAndSorted()
        Dim list As IDataEditState = OpenList("Order", "OrderHeader")
        Dim view As IView = ViewFacade.CreateView(list, "OrderHeader")
        Dim approx As Integer
        ' ExecuteSelect takes a sort, a start row and a row count. Descending, rows 0 to 2 are
        ' 100007 to 100005, and starting at row 3 gives 100004 to 100002. The approx argument
        ' receives the total count, 7.
        Assert.AreEqual({"100007", "100006", "100005"}, ColumnValues(view.ExecuteSelect("OrderNumber DESC", 0, 3, approx), "OrderNumber"))
        Assert.AreEqual({"100004", "100003", "100002"}, ColumnValues(view.ExecuteSelect("OrderNumber DESC", 3, 3, approx), "OrderNumber"))
        Assert.AreEqual({"100001", "100002", "100003"}, ColumnValues(view.ExecuteSelect("OrderNumber", 0, 3, approx), "OrderNumber"))
        Assert.AreEqual(7, approx)
        Assert.AreEqual({"100001"}, ColumnValues(view.ExecuteSelect("OrderNumber", 0, 1, approx), "OrderNumber"))
    End Sub

    <Test>
    Public Sub EditedOrderIsSavedAndReadBack()
        Dim order As IDataEditState = OpenOrder("100003")
        Dim tables As DataTableCollection = order.BusinessObject.DataSet.Tables
        ' Reloading the lines alone keeps the header.
        order.BusinessObject.Fill("OrderDetail")
        Assert.AreEqual({1, 3}, {tables("OrderHeader").Rows.Count, tables("OrderDetail").Rows.Count})
        order.RowView("Notes") = "call before delivery"
        ' With validation suppressed, a line's pending edit is still saved.
        order.BusinessObject.SupressValidation = True
        ' The line is left in BeginEdit with no EndEdit, and Accept must still carry that pending
        ' edit to the server.
        Dim line As DataRowView = tables("OrderDetail").DefaultView(0)
        line.BeginEdit()
        line("Description") = "Blue widget, boxed"
        order.Accept()
        ' LoadRecord reads from the server rather than from the edit state, so these asserts see
        ' what was actually stored.
        Dim again As IBusinessObject = LoadRecord("Order", RecordKey("OrderNumber", "100003"))
        Assert.AreEqual("call before delivery", again.DataSet.Tables("OrderHeader").Rows(0)("Notes"))
        Assert.AreEqual("Blue widget, boxed", again.DataSet.Tables("OrderDetail").Select("OrderLineNumber = 1")(0)("Description"))
    End Sub

    <Test>
    Public Sub NewOrderGetsTheNextNumber()
        Dim order As IDataEditState = OpenOrder()
        ' A new order shows the placeholder number "DEFAULT" until Flush. The server then assigns
        ' the next number after 100007, and the state's key is updated to it.
        Assert.AreEqual("DEFAULT", order.RowView("OrderNumber"))
        Assert.AreEqual(DateTime.Today, order.RowView("OrderDate"))
        order.RowView("CustomerID") = "ACME"
        Dim line As New Hashtable From {{"ItemID", "WIDGET"}, {"OrderQty", 2.0}, {"ItemUnitPrice", 12.5D}}
        ViewFacade.CreateView(order, "OrderDetail").AddNew(line)
        order.Flush()
        Assert.AreEqual("100008", order.Key.FilterSet("OrderNumber"))
        Dim saved As IBusinessObject = LoadRecord("Order", RecordKey("OrderNumber", "100008"))
        Assert.AreEqual("ACME", saved.DataSet.Tables("OrderHeader").Rows(0)("CustomerID"))
        Assert.AreEqual("WIDGET", saved.DataSet.Tables("OrderDetail").Rows(0)("ItemID"))
    End Sub

    <Test>
    Public Sub DeletedOrderIsGone()
        Dim list As IDataEditState = OpenList("Order", "OrderHeader")
        Dim view As IView = ViewFacade.CreateView(list, "OrderHeader")
        Dim approx As Integer
        ' Rows are selected before the delete, as a page would. ExecuteDelete returns the number
        ' of rows removed, and after that the deleted order cannot be opened.
        view.ExecuteSelect("OrderNumber", 0, 3, approx)
        Assert.AreEqual(1, view.ExecuteDelete(RecordKey("OrderNumber", "100001")))
        Assert.AreEqual({"100002", "100003", "100004"}, ColumnValues(view.ExecuteSelect("OrderNumber", 0, 3, approx), "OrderNumber"))
        Assert.Throws(Of DataException)(Sub() OpenOrder("100001"))
    End Sub

    <Test>
    Public Sub LockHeldByAnotherUserIsRefused()
        Dim order As IDataEditState = OpenOrder("100003")
        ' Locking again as the holder succeeds, another user is refused, and once the holder
        ' releases the lock (False), CLERK can take it.
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", True))
        Assert.IsFalse(order.Lock("CLERK", "OrderHeader", True))
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", True))
        Assert.IsTrue(order.Lock("ADMIN", "OrderHeader", False))
        Assert.IsTrue(order.Lock("CLERK", "OrderHeader", True))
    End Sub

    <Test>
    Public Sub ObjectWithoutPermissionIsRefused()
        ' Logging in as CLERK replaces the ADMIN session, so opening an order is refused with an
        ' exception instead of being hidden.
        Assert.IsTrue(LogIn("CLERK", "clerk"))
        Assert.IsFalse(DB.IsAccessible("Order"))
        Assert.Throws(Of EnterpriseCommon.Security.AccessDeniedException)(Sub() OpenOrder("100003"))
    End Sub

    ' CLERK may read customers, not change them; a list writes without an edit state's check.
    <Test>
    Public Sub ReadOnlyObjectIsNotUpdatedThroughItsList()
        Assert.IsTrue(LogIn("CLERK", "clerk"))
        Dim view As IView = ViewFacade.CreateView(OpenList("Customer", "CustomerInformation"), "CustomerInformation")
        Dim approx As Integer
        view.ExecuteSelect("CustomerID", 0, 3, approx)
        ' The exception's Access property names the refused kind of access, here Update, even
        ' though reading the list was allowed.
        Dim ex As AccessDeniedException = Assert.Throws(Of AccessDeniedException)(Sub() view.ExecuteUpdate(RecordKey("CustomerID", "ACME"), Pairs("CustomerName", "Renamed")))
        Assert.AreEqual(AccessType.Update, ex.Access)
    End Sub
End Class
