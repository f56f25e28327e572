' The plug-ins of the sales documents on the server stand-in, as DB.GetBusinessObject loads them from the
' objects' metadata and the edit states (EditFacade) run them. Every document <n>0001 of Sql/sales.data.sql has
' the lines WIDGET 4 x 12.50 taxable at 6.25 % and MANUAL 2 x 8.00 untaxed.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Core

<TestFixture>
Public Class SalesTests
    Inherits ServerFixture

    Private Shared Function Open(ByVal objectName As String, ByVal header As String, ByVal column As String, ByVal number As String) As IDataEditState
        Return OpenRecord(objectName, header, RecordKey(column, number))
    End Function

    ' A quantity edit runs the <Doc>DetailRecalc handler on the line (credit memos have none); Recalc<Doc> totals the header.
    <TestCase("Order", "OrderHeader", "OrderNumber", "100003", "RecalcOrder", 300.62)>
    <TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", "RecalcInvoice", 148.81)>
    <TestCase("Contract", "ContractsHeader", "OrderNumber", "300001", "RecalcContract", 148.81)>
    <TestCase("RMA", "RMAHeader", "PurchaseNumber", "400001", "RecalcRMA", 148.81)>
    <TestCase("Quote", "QuoteHeader", "OrderNumber", "500001", "RecalcQuote", 148.81)>
    <TestCase("ServiceOrder", "ServiceOrderHeader", "OrderNumber", "600001", "RecalcServiceOrder", 148.81)>
    <TestCase("ServiceInvoice", "ServiceInvoiceHeader", "InvoiceNumber", "700001", "RecalcServiceInvoice", 148.81)>
    <TestCase("CreditMemo", "CreditMemoHeader", "InvoiceNumber", "800001", "RecalcCreditMemo", 148.81)>
    <TestCase("Return", "ReturnHeader", "OrderNumber", "900001", "RecalcReturn", 148.81)>
    <TestCase("ReturnInvoice", "ReturnInvoiceHeader", "InvoiceNumber", "950001", "RecalcReturnInvoice", 148.81)>
    Public Sub QuantityChangeRecalculatesLineAndHeader(ByVal objectName As String, ByVal header As String, ByVal column As String, ByVal number As String, ByVal recalc As String, ByVal total As Double)
        Dim doc As IDataEditState = Open(objectName, header, column, number)
        Dim line As DataRow = doc.BusinessObject.DataSet.Tables(1).Rows(0)
        line("OrderQty") = 10
        doc.BusinessObject.Flush()
        Assert.AreEqual(IIf(objectName = "CreditMemo", 50D, 125D), CDec(line("Total")))
        Assert.IsTrue(ActionEnabled(doc.BusinessObject, recalc, doc.RowView.Row))
        doc.PerformAction(recalc)
        Assert.AreEqual(125D, CDec(line("Total")))
        Assert.AreEqual(CDec(total), CDec(doc.RowView("Total")))
    End Sub

    ' Customer_PopulateCustomerInfo: GLOBEX ships to its location HQ, on terms NET30 (30 days).
    <TestCase("Order", "OrderHeader", "OrderNumber", "100003", "OrderDate", "OrderDueDate")>
    <TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", "InvoiceDate", "InvoiceDueDate")>
    <TestCase("RMA", "RMAHeader", "PurchaseNumber", "400001", "PurchaseDate", "PurchaseDueDate")>
    Public Sub CustomerFillsTheHeader(ByVal objectName As String, ByVal header As String, ByVal column As String, ByVal number As String, ByVal dateColumn As String, ByVal dueColumn As String)
        Dim doc As IDataEditState = Open(objectName, header, column, number)
        doc.RowView("CustomerID") = "GLOBEX"
        doc.BusinessObject.Flush()
        Assert.AreEqual(CDate(doc.RowView(dateColumn)).AddDays(30), doc.RowView(dueColumn))
        Assert.AreEqual("Globex headquarters", doc.RowView("ShippingName"))
        Assert.AreEqual("75202", doc.RowView("ShippingZip"))
        Assert.AreEqual("NET30", doc.RowView("TermsID"))
    End Sub

    ' PopulateItem: the item's values, the document's warehouse, its fullest bin there and the first serial number in
    ' that bin; TaxGroup and the detail recalc follow. A new bin (SerialNumberCheck) brings that bin's serial number.
    ' On orders the Warehouse handler empties the bin whenever the warehouse is set.
    <TestCase("Order", "OrderHeader", "OrderNumber", "100001", Nothing)>
    <TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", "A2")>
    Public Sub ItemFillsTheLine(ByVal objectName As String, ByVal header As String, ByVal column As String, ByVal number As String, ByVal bin As String)
        Dim doc As IDataEditState = Open(objectName, header, column, number)
        Dim line As DataRow = doc.BusinessObject.DataSet.Tables(1).Rows(1)
        line("ItemID") = "GADGET"
        doc.BusinessObject.Flush()
        Assert.AreEqual({"Gadget, large", 45D, "MAIN", IIf(bin Is Nothing, DBNull.Value, bin), "G-1001", 6.25, 90D, 5.63D, "4000"},
                        {line("Description"), line("ItemUnitPrice"), line("WarehouseID"), line("WarehouseBinID"), line("SerialNumber"),
                         line("TaxPercent"), line("Total"), line("TaxAmount"), line("GLSalesAccount")})
        line("WarehouseID") = "EAST"
        line("WarehouseBinID") = "B1"
        doc.BusinessObject.Flush()
        Assert.AreEqual("G-2001", line("SerialNumber"))
    End Sub

    ' Post, post again (refused by the procedure, and disabled), unpost, unpost again (refused).
    <TestCase("Order", "OrderHeader", "OrderNumber", "100003", "UnPostOrder")>
    <TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", "UnPostAction")>
    <TestCase("RMA", "RMAHeader", "PurchaseNumber", "400001", "UnPostRMA")>
    <TestCase("ServiceOrder", "ServiceOrderHeader", "OrderNumber", "600001", "UnPostServiceOrder")>
    <TestCase("Return", "ReturnHeader", "OrderNumber", "900001", "UnPostReturn")>
    Public Sub PostThenUnPost(ByVal objectName As String, ByVal header As String, ByVal column As String, ByVal number As String, ByVal unpost As String)
        Dim doc As IDataEditState = Open(objectName, header, column, number)
        Assert.IsFalse(ActionEnabled(doc.BusinessObject, unpost, doc.RowView.Row))
        doc.PerformAction("PostAction")
        Assert.IsTrue(doc.RowView("Posted"))
        Assert.IsFalse(ActionEnabled(doc.BusinessObject, "PostAction", doc.RowView.Row))
        Assert.IsTrue(ActionEnabled(doc.BusinessObject, unpost, doc.RowView.Row))
        StringAssert.EndsWith(number & " is already posted.", Assert.Throws(Of StoredProcedureException)(Sub() doc.PerformAction("PostAction")).Message)
        doc.PerformAction(unpost)
        Assert.IsFalse(doc.RowView("Posted"))
        StringAssert.EndsWith(number & " is not posted.", Assert.Throws(Of StoredProcedureException)(Sub() doc.PerformAction(unpost)).Message)
    End Sub

    ' RMA 400002 (posted) brings 2 GADGET back into MAIN, bin A2 (20 in stock); once received it can be neither
    ' received again nor unposted. RMA 400001 is not posted and cannot be received.
    <Test>
    Public Sub ReceivedRMAAddsToStock()
        Dim rma As IDataEditState = Open("RMA", "RMAHeader", "PurchaseNumber", "400002")
        Assert.IsTrue(ActionEnabled(rma.BusinessObject, "ReceiveRMA", rma.RowView.Row))
        rma.PerformAction("ReceiveRMA")
        Assert.IsTrue(rma.RowView("Received"))
        Assert.AreEqual(2.0, rma.BusinessObject.DataSet.Tables("RMADetail").Rows(0)("ReceivedQty"))
        Dim stock As DataRow = rma.BusinessObject.DataSet.Tables("InventoryByWarehouse").Select("ItemID = 'GADGET' AND WarehouseID = 'MAIN' AND WarehouseBinID = 'A2'")(0)
        Assert.AreEqual(22.0, stock("QtyOnHand"))
        StringAssert.EndsWith("is already received.", Assert.Throws(Of StoredProcedureException)(Sub() rma.PerformAction("ReceiveRMA")).Message)
        Assert.IsFalse(ActionEnabled(rma.BusinessObject, "UnPostRMA", rma.RowView.Row))
        StringAssert.EndsWith("is received and cannot be unposted.", Assert.Throws(Of StoredProcedureException)(Sub() rma.PerformAction("UnPostRMA")).Message)
        Dim unposted As IDataEditState = Open("RMA", "RMAHeader", "PurchaseNumber", "400001")
        StringAssert.EndsWith("must be posted before it is received.", Assert.Throws(Of StoredProcedureException)(Sub() unposted.PerformAction("ReceiveRMA")).Message)
    End Sub

    ' Order 100003 (INITECH, lines WIDGET 4 x 12.50, GADGET 1 x 45.00, SERVICE 2 x 60.00): TaxGroup, OrderRecalc on an
    ' edited discount, ShipTo "Same", Currency (USD -> EUR at 0.9 rescales the prices), Warehouse (empties the bin).
    <Test>
    Public Sub OrderHandlersFollowEdits()
        Dim order As IDataEditState = OpenOrder("100003")
        Dim line As DataRow = order.BusinessObject.DataSet.Tables("OrderDetail").Rows(0)
        line("TaxGroupID") = "NONE"
        order.RowView("ShipToID") = "Same"
        order.RowView("ShippingName") = "Somebody"
        order.BusinessObject.Flush()
        Assert.AreEqual({0.0, 0D, "Initech"}, {line("TaxPercent"), line("TaxAmount"), order.RowView("ShippingName")})
        order.RowView("DiscountAmount") = 10D
        order.BusinessObject.Flush()
        Assert.AreEqual(207.81D, order.RowView("Total"))
        order.RowView("CurrencyID") = "EUR"
        order.BusinessObject.Flush()
        Assert.AreEqual({0.9, 13.89D, 55.56D}, {order.RowView("CurrencyExchangeRate"), Math.Round(CDec(line("ItemUnitPrice")), 2), line("Total")})
        line("WarehouseBinID") = "A1"
        order.BusinessObject.Flush()
        line("WarehouseID") = "EAST"
        order.BusinessObject.Flush()
        Assert.AreEqual(DBNull.Value, line("WarehouseBinID"))
    End Sub

    ' Order 100007 (ACME): the customer's named ship-to DEPOT gives the shipping address.
    <Test>
    Public Sub NamedShipToFillsTheShippingAddress()
        Dim order As IDataEditState = OpenOrder("100007")
        order.RowView("ShipToID") = "DEPOT"
        order.BusinessObject.Flush()
        Assert.AreEqual({"Acme depot", "88 Canyon Drive", "Tucson", "AZ", "85701"},
                        {order.RowView("ShippingName"), order.RowView("ShippingAddress1"), order.RowView("ShippingCity"), order.RowView("ShippingState"), order.RowView("ShippingZip")})
    End Sub

    <Test>
    Public Sub OrderOnHoldIsReleased()
        Dim order As IDataEditState = OpenOrder("100006")
        Assert.IsTrue(ActionEnabled(order.BusinessObject, "ReleaseOrderOnHold", order.RowView.Row))
        order.PerformAction("ReleaseOrderOnHold")
        Assert.IsFalse(order.RowView("OnHold"))
        StringAssert.EndsWith("100006 is not on hold.", Assert.Throws(Of StoredProcedureException)(Sub() order.PerformAction("ReleaseOrderOnHold")).Message)
    End Sub
End Class
