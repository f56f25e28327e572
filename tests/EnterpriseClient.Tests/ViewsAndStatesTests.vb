' The views (ViewFacade) and edit states (EditFacade) as pages use them, beside the paths of ServerTests: single-row,
' lookup and one-to-one views, grid updates, detail-detail and list states, child states returning results to their
' parents, Reject/PartialAccept, validation and state keys.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Validation

<TestFixture>
Public Class ViewsAndStatesTests
    Inherits ServerFixture

    Private Shared Function Rows(ByVal view As IView, ByVal column As String, Optional ByVal sort As String = Nothing) As Object()
        Dim approx As Integer
        Return ColumnValues(view.ExecuteSelect(sort, 0, 0, approx), column)
    End Function

    ''' <summary>What PickedCustomerComesBackToTheOrder's states hand back (ReceiveResult's value, the Accepted state), in order.</summary>
    Private m_Results As List(Of Object)

    Private Sub ResultReceived(ByVal state As IDataEditState, ByVal value As Object)
        m_Results.Add(value)
    End Sub

    Private Sub StateAccepted(ByVal state As IDataEditState)
        m_Results.Add(state)
    End Sub

    Private Shared Function No(ByVal number As String) As FilterSet
        Return RecordKey("OrderNumber", number)
    End Function

    ''' <summary>An edit key; ExternalLookup keys name the relation "CustomerID".</summary>
    Private Shared Function Key(ByVal objectName As String, ByVal table As String, ByVal mode As EditMode, Optional ByVal filter As FilterSet = Nothing) As DBDataKey
        Dim k As New DBDataKey(objectName, table, DBTableType.EditView, False, mode) With {.FilterSet = IIf(filter Is Nothing, New FilterSet, filter)}
        If mode = EditMode.ExternalLookup Then k.LookupRelationName = "CustomerID"
        Return k
    End Function

    ' Session columns and document numbers stay disabled, keys only once stored; text takes the column's type.
    <Test>
    Public Sub DetailModeViewEditsTheHeaderRow()
        Dim order As IDataEditState = OpenOrder("100003")
        Dim view As IView = ViewFacade.CreateView(order, "OrderHeader")
        Assert.AreEqual({"100003"}, Rows(view, "OrderNumber"))
        Assert.AreEqual({False, True}, {view.ShouldEnableField("CompanyID"), view.ShouldEnableField("CustomerID")})
        Assert.IsFalse(ViewFacade.CreateView(OpenOrder(), "OrderHeader").ShouldEnableField("OrderNumber"))
        Assert.IsTrue(ViewFacade.CreateView(OpenRecord("Customer", "CustomerInformation"), "CustomerInformation").ShouldEnableField("CustomerID"))
        Assert.AreEqual(0, view.ExecuteUpdate(No("100004"), Pairs("Freight", "5")))
        Assert.AreEqual(1, view.ExecuteUpdate(No("100003"), Pairs("Freight", "12.5", "ShippingName", Nothing)))
        Assert.AreEqual({12.5D, DBNull.Value}, {order.RowView("Freight"), order.RowView("ShippingName")})
        Assert.Throws(Of ValidationException)(Sub() view.ExecuteUpdate(No("100003"), Pairs("Freight", "lots")))
    End Sub

    ' "OrderHeader.CustomerID": every customer under an empty choice; "OrderHeader.ShipToID": the ship-tos of the
    ' order's customer (header view filter). A value missing from the lookup table gets a row of its own.
    <Test>
    Public Sub LookupModeViewListsTheRowsOfTheRelation()
        Dim order As IDataEditState = OpenOrder("100002")
        Dim customers As IView = ViewFacade.CreateView(order, "OrderHeader.CustomerID")
        Assert.AreEqual({DBNull.Value, "ACME", "GLOBEX", "INITECH"}, Rows(customers, "CustomerID", "CustomerID"))
        Assert.AreEqual({DBNull.Value, "HQ"}, Rows(ViewFacade.CreateView(order, "OrderHeader.ShipToID"), "ShipToID"))
        order.RowView("CustomerID") = "NEWCO"
        Assert.AreEqual({DBNull.Value, "NEWCO", "ACME", "GLOBEX", "INITECH"}, Rows(customers, "CustomerID", "CustomerID"))
    End Sub

    ' A lookup table named alone (header view filter "*CustomerInformation") or a "*TABLE" spec: the main row's one row.
    <Test>
    Public Sub EditableLookupModeViewEditsTheRowOfTheMainRow()
        Dim order As IDataEditState = OpenOrder("100002")
        Dim customer As IView = ViewFacade.CreateView(order, "CustomerInformation")
        Assert.AreEqual({"GLOBEX"}, Rows(customer, "CustomerID"))
        Assert.AreEqual({False, True}, {customer.ShouldEnableField("CustomerID"), customer.ShouldEnableField("CustomerName")})
        Assert.AreEqual(1, customer.ExecuteUpdate(RecordKey("CustomerID", "GLOBEX"), Pairs("CustomerName", "Globex Corp.")))
        order.Accept()
        Assert.AreEqual("Globex Corp.", LoadRecord("Customer", RecordKey("CustomerID", "GLOBEX")).DataSet.Tables(0).Rows(0)("CustomerName"))
        Dim financials As IView = ViewFacade.CreateView(OpenRecord("Customer", "CustomerInformation", RecordKey("CustomerID", "GLOBEX")), "*CustomerFinancials")
        Assert.AreEqual({5000D}, Rows(financials, "CreditLimit"))
    End Sub

    ' A list page's row is stored at once; lines of an order's (sorted) grid with the order, while a new line is pending
    ' (last in the view, so a search that matches nothing before reaches it).
    <Test>
    Public Sub GridRowsAreUpdatedInPlace()
        Dim list As IView = ViewFacade.CreateView(OpenList("Order", "OrderHeader"), "OrderHeader")
        Rows(list, "OrderNumber")
        Assert.AreEqual(1, list.ExecuteUpdate(No("100002"), Pairs("Notes", "rush")))
        Assert.AreEqual("rush", LoadRecord("Order", No("100002")).DataSet.Tables(0).Rows(0)("Notes"))
        Dim order As IDataEditState = OpenOrder("100003")
        Dim lines As IView = ViewFacade.CreateView(order, "OrderDetail")
        Assert.AreEqual({"WIDGET", "SERVICE", "GADGET"}, Rows(lines, "ItemID", "ItemID DESC"))
        lines.AddNew(Pairs("ItemID", "MANUAL"))
        Dim line As FilterSet = No("100003")
        line("OrderLineNumber") = 2
        Assert.AreEqual(1, lines.ExecuteDelete(line))
        Assert.AreEqual(0, lines.ExecuteDelete(line))
        line("OrderLineNumber") = 3
        Assert.AreEqual(1, lines.ExecuteUpdate(line, Pairs("OrderQty", 5.0, "Description", Nothing)))
        order.Accept()
        Dim saved As DataRow() = LoadRecord("Order", No("100003")).DataSet.Tables(1).Select("", "OrderLineNumber")
        Assert.AreEqual({"WIDGET", "SERVICE", "MANUAL"}, ColumnValues(saved, "ItemID"))
        Assert.AreEqual({5.0, DBNull.Value}, {saved(1)("OrderQty"), saved(1)("Description")})
    End Sub

    ' A line opened from its order (detail-detail) shares the order's data and is saved with it, as is a new line.
    <Test>
    Public Sub LineOpenedFromItsOrderIsSavedWithIt()
        Dim order As IDataEditState = OpenOrder("100003")
        Dim gadget As FilterSet = FilterSet.CreateFromPrimaryKey(order.BusinessObject.DataSet.Tables("OrderDetail").Rows(1))
        Dim line As IDataEditState = order.GetChildState(Key("Order", "OrderDetail", EditMode.Plain, gadget))
        Assert.AreSame(line, order.GetChildState(Key("Order", "OrderDetail", EditMode.ExternalChild, gadget)))
        Dim view As IView = ViewFacade.CreateView(line, "OrderDetail")
        Assert.AreEqual({"GADGET"}, Rows(view, "ItemID"))
        Assert.AreEqual({False, True}, {view.ShouldEnableField("OrderNumber"), view.ShouldEnableField("OrderQty")})
        view.ExecuteUpdate(New Hashtable, Pairs("OrderQty", "3"))
        Assert.Throws(Of InternalErrorException)(Sub() line.Flush())
        line.Accept()
        Dim added As IDataEditState = order.GetChildState(Key("Order", "OrderDetail", EditMode.Plain))
        added.RowView("ItemID") = "MANUAL"
        added.Accept()
        order.Accept()
        Dim saved As DataRow() = LoadRecord("Order", No("100003")).DataSet.Tables(1).Select("", "OrderLineNumber")
        Assert.AreEqual({"WIDGET", "GADGET", "SERVICE", "MANUAL"}, ColumnValues(saved, "ItemID"))
        Assert.AreEqual(3.0, saved(1)("OrderQty"))
    End Sub

    ' A pick in a lookup list comes back as ReceiveResult; a customer created or opened for the relation "CustomerID"
    ' (ExternalLookup) as a ReturnedRow that sets the order's CustomerID, forced when unchanged.
    <Test>
    Public Sub PickedCustomerComesBackToTheOrder()
        Dim order As IDataEditState = OpenOrder("100003")
        m_Results = New List(Of Object)
        AddHandler order.ReceiveResult, AddressOf ResultReceived
        Dim list As IDataEditState = order.GetChildState(New DBDataKey("Customer", "CustomerInformation", DBTableType.List))
        AddHandler list.Accepted, AddressOf StateAccepted
        list.Parent.ChildResult("GLOBEX")
        list.Accept()
        Assert.AreEqual({"GLOBEX", list}, m_Results)
        Assert.IsEmpty(order.Children)
        Dim created As IDataEditState = order.GetChildState(Key("Customer", "CustomerInformation", EditMode.ExternalLookup))
        created.RowView("CustomerID") = "WAYNE"
        created.RowView("CustomerName") = "Wayne Enterprises"
        created.Accept()
        Assert.AreEqual({"WAYNE", "Wayne Enterprises"}, {order.RowView("CustomerID"), order.RowView("ShippingName")})
        order.RowView("ShippingName") = "Somebody"
        order.GetChildState(Key("Customer", "CustomerInformation", EditMode.ExternalLookup, RecordKey("CustomerID", "WAYNE"))).Accept()
        Assert.AreEqual("Wayne Enterprises", order.RowView("ShippingName"))
    End Sub

    ' A ship-to added from its customer (ExternalChild) takes the customer's key, locked, and joins the customer's table.
    <Test>
    Public Sub NewShipToJoinsItsCustomer()
        Dim cust As IDataEditState = OpenRecord("Customer", "CustomerInformation", RecordKey("CustomerID", "ACME"))
        Dim shipTo As IDataEditState = cust.GetChildState(Key("CustomerShipTo", "CustomerShipToLocations", EditMode.ExternalChild))
        Dim view As IView = ViewFacade.CreateView(shipTo, "CustomerShipToLocations")
        Assert.AreEqual({"ACME", False, True}, {shipTo.RowView("CustomerID"), view.ShouldEnableField("CustomerID"), view.ShouldEnableField("ShipToID")})
        shipTo.RowView("ShipToID") = "DOCK"
        shipTo.RowView("ShipToName") = "Acme dock"
        shipTo.Accept()
        Dim docks As DataRow() = cust.BusinessObject.DataSet.Tables("CustomerShipToLocations").Select("ShipToID = 'DOCK'")
        Assert.AreEqual(1, docks.Length)
        Dim row As DataRow = docks(0)
        Assert.AreEqual({"Acme dock", DataRowState.Unchanged}, {row("ShipToName"), row.RowState})
        Assert.AreEqual(1, LoadRecord("Customer", RecordKey("CustomerID", "ACME")).DataSet.Tables(1).Select("ShipToID = 'DOCK'").Length)
    End Sub

    ' A list runs an action on the loaded rows it names (others are skipped), reloads, and flushes its open records.
    <Test>
    Public Sub ListRunsActionsOnItsRowsAndFlushesItsRecords()
        Dim list As IDataEditState = OpenList("Order", "OrderHeader")
        Dim approx As Integer
        ViewFacade.CreateView(list, "OrderHeader").ExecuteSelect("OrderNumber DESC", 0, 3, approx)
        list.PerformAction("PostAction", {No("100005"), No("100007"), No("100003")})
        Assert.AreEqual({True, False, True}, ColumnValues(list.DataView, "Posted"))
        Assert.IsFalse(LoadRecord("Order", No("100003")).DataSet.Tables(0).Rows(0)("Posted"))
        Dim order As IDataEditState = list.GetChildState(New DBDataKey("Order", "OrderHeader", DBTableType.Extension) With {.FilterSet = No("100006")})
        order.RowView("Notes") = "from the list"
        list.Flush()
        Assert.AreEqual("from the list", LoadRecord("Order", No("100006")).DataSet.Tables(0).Rows(0)("Notes"))
    End Sub

    ' Reject drops the state and its edits; PartialAccept saves the order and its open line and keeps both states; an
    ' Accept that misses a required column fails with the state, which stays open.
    <Test>
    Public Sub RejectPartialAcceptAndFailedAccept()
        Dim order As IDataEditState = OpenOrder("100003")
        order.RowView("Notes") = "dropped"
        order.Reject()
        Assert.AreEqual({0, DBNull.Value}, {EditFacade.Root.Children.Length, order.RowView("Notes")})
        order = OpenOrder("100003")
        order.RowView("Notes") = "kept"
        Dim line As IDataEditState = order.GetChildState(Key("Order", "OrderDetail", EditMode.Plain, FilterSet.CreateFromPrimaryKey(order.BusinessObject.DataSet.Tables(1).Rows(0))))
        line.RowView("OrderQty") = 7.0
        order.PartialAccept()
        Assert.AreEqual({"kept", 7.0}, {LoadRecord("Order", No("100003")).DataSet.Tables(0).Rows(0)("Notes"), LoadRecord("Order", No("100003")).DataSet.Tables(1).Rows(0)("OrderQty")})
        Assert.AreSame(order, OpenOrder("100003"))
        Assert.AreEqual({line}, order.Children)
        Dim cust As IDataEditState = OpenRecord("Customer", "CustomerInformation")
        cust.RowView("CustomerName") = "Nameless"
        Dim ex As StateValidationException = Assert.Throws(Of StateValidationException)(Sub() cust.Accept())
        Assert.AreEqual(1, ex.FieldNames.Length)
        Assert.AreEqual({"CustomerInformation", "CustomerID"}, {ex.TableName, ex.FieldNames(0)})
        Assert.AreSame(cust, ex.TargetState)
        Assert.AreEqual({order, cust}, EditFacade.Root.Children)
    End Sub

    ' Keys built apart for one record find the same state, after a save too, which the root finds by index;
    ' opening a lasting state drops the transient ones.
    <Test>
    Public Sub EqualKeysFindTheSameState()
        Dim order As IDataEditState = OpenOrder("100003")
        order.Flush()
        Assert.AreSame(order, OpenOrder("100003"))
        Assert.AreSame(order, EditFacade.GetStateByIndex(order.Index))
        Dim peek As IDataEditState = EditFacade.Root.GetChildState(New DBDataKey("Order", "OrderHeader", DBTableType.EditView, True) With {.FilterSet = No("100004")})
        Assert.AreEqual(2, EditFacade.Root.Children.Length)
        OpenOrder("100005")
        Assert.IsNull(EditFacade.GetStateByIndex(peek.Index))
        Assert.AreEqual(2, EditFacade.Root.Children.Length)
    End Sub
End Class
