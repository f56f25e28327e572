' Purchasing and inventory plug-ins on the server stand-in, loaded by DB.GetBusinessObject and run through edit
' states (EditFacade) as a page runs them. Sample data: stubs/EnterpriseServer/Sql/purchasing.data.sql.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

<TestFixture>
Public Class PurchasingTests
    Inherits ServerFixture

    ''' <summary>
    ''' Looks up the InventoryByWarehouse row through the table's primary key, so the six values
    ''' must follow the key's column order, with item, warehouse and bin as the last three. A bin
    ''' with no row reads as 0, so a bin that has never held stock compares like an empty one.
    ''' </summary>
    Private Shared Function Stock(ByVal state As IDataEditState, ByVal item As String, ByVal warehouse As String, ByVal bin As String) As Double
        Dim row As DataRow = state.BusinessObject.DataSet.Tables("InventoryByWarehouse").Rows.Find({"DEMO", "DEFAULT", "DEFAULT", item, warehouse, bin})
        If row Is Nothing Then Return 0.0
        Return CDbl(row("QtyOnHand"))
    End Function

    <Test>
    Public Sub VendorFillsANewPurchaseHeader()
        Dim purchase As IDataEditState = OpenRecord("Purchase", "PurchaseHeader")
        Dim h As DataRowView = purchase.RowView
        ' A warehouse picked while ShipToWarehouse is still empty leaves the shipping address alone.
        h("ShipToWarehouse") = DBNull.Value
        h("WarehouseID") = "EAST"
        ' Each edit is flushed before its assertions because the expected values are the results
        ' of the column handlers, not of the edit itself.
        purchase.BusinessObject.Flush()
        Assert.AreEqual(DBNull.Value, h("ShippingName"))
        h("VendorID") = "STEELCO"
        purchase.BusinessObject.Flush()
        ' Choosing STEELCO replaces every listed header value, and the warehouse changes from the
        ' EAST set above to MAIN.
        Assert.AreEqual({"NET30", "USD", 2.0, "NONE", "MAIN", "25-1234567", "GROUND"},
                        Values(h, "TermsID", "CurrencyID", "DiscountPers", "TaxGroupID", "WarehouseID", "TaxExemptID", "ShipMethodID"))
        ' The due date follows the vendor's terms: NET30 gives the purchase date plus 30 days, and
        ' PARTSINC's NET15 gives plus 15 below.
        Assert.AreEqual(CDate(h("PurchaseDate")).AddDays(30), h("PurchaseDueDate"))
        Assert.AreEqual({"Steel Company", "40 Forge Road", "Pittsburgh", "PA", "15201"},
                        Values(h, "ShippingName", "ShippingAddress1", "ShippingCity", "ShippingState", "ShippingZip"))
        ' Shipped to our warehouse: the vendor's warehouse address instead of the vendor's.
        h("ShipToWarehouse") = True
        ' With ShipToWarehouse True, the new vendor changes the terms but keeps the EAST
        ' warehouse, and the shipping name and city come from that warehouse.
        h("VendorID") = "PARTSINC"
        purchase.BusinessObject.Flush()
        Assert.AreEqual({"NET15", "EAST", "East warehouse", "Newark"}, Values(h, "TermsID", "WarehouseID", "ShippingName", "ShippingCity"))
        Assert.AreEqual(CDate(h("PurchaseDate")).AddDays(15), h("PurchaseDueDate"))
    End Sub

    ' FRAME: cost 40, labor 6, other 1.50; the open work order 300001 already has 46.00 of wheels.
    <Test>
    Public Sub BOMNumberFillsAWorkOrderLineAndTheRecalcsCostIt()
        Dim wo As IDataEditState = OpenRecord("InventoryWorkOrder", "InventoryWorkOrderHeader", RecordKey("WorkOrderNumber", "300001"))
        ' The detail row is created with its BOM number and quantity already set, and EndEdit
        ' commits it so the flush runs the line handlers on it.
        Dim line As DataRowView = CType(ViewFacade.CreateView(wo, "InventoryWorkOrderDetail").AddNew(
            New Hashtable From {{"WorkOrderBOMNumber", "FRAME"}, {"WorkOrderBOMQuantity", 2.0}}), DataRowView)
        line.EndEdit()
        wo.BusinessObject.Flush()
        ' The total is the quantity times the sum of the unit costs: 2 x (40 + 6 + 1.50) = 95.
        Assert.AreEqual({"Steel frame", 40D, 6D, 1.5D, 95D}, Values(line, "WorkOrderBOMDescription", "WorkOrderBOMUnitCost",
                        "WorkOrderBOMUnitLabor", "WorkOrderBOMOtherCost", "WorkOrderBOMTotalCost"))
        ' The header recalc adds the new line to the existing wheels: 46 + 95 = 141, and Total
        ' equals SubTotal because nothing else is added.
        wo.PerformAction("RecalcInventoryWorkOrder")
        Assert.AreEqual({141D, 141D}, Values(wo.RowView, "SubTotal", "Total"))
        ' LoadRecord is enough here, since only the action's enabled state is checked. The
        ' completed work order 300002 cannot be recalculated.
        Dim completed As IBusinessObject = LoadRecord("InventoryWorkOrder", RecordKey("WorkOrderNumber", "300002"))
        Assert.IsFalse(ActionEnabled(completed, "RecalcInventoryWorkOrder"))
    End Sub

    ' Purchase 200001 (posted) brings 10 frames and 20 wheels to MAIN/A1, which holds 5 and 12. Only 2 frames came; the
    ' wheels' quantity is left empty and so received in full.
    <Test>
    Public Sub ReceivingAPurchaseRaisesTheStock()
        Dim purchase As IDataEditState = OpenRecord("Purchase", "PurchaseHeader", RecordKey("PurchaseNumber", "200001"))
        ' The first detail row is the frame line, which is received at 2 of the 10 ordered.
        purchase.BusinessObject.DataSet.Tables("PurchaseDetail").Rows(0)("ReceivedQty") = 2.0
        purchase.PerformAction("ReceivePurchase")
        Assert.IsTrue(purchase.RowView("Received"))
        ' Frames go from 5 to 5 + 2 = 7, and wheels from 12 to 12 + 20 = 32 because their empty
        ' quantity counts as the full order.
        Assert.AreEqual({7.0, 32.0}, {Stock(purchase, "FRAME", "MAIN", "A1"), Stock(purchase, "WHEEL", "MAIN", "A1")})
        ' A second receive is refused, and the frame count stays at 7, so the stock is not raised
        ' twice.
        Assert.Throws(Of StoredProcedureException)(Sub() purchase.PerformAction("ReceivePurchase"))
        Assert.AreEqual(7.0, Stock(purchase, "FRAME", "MAIN", "A1"))
        Dim unposted As IDataEditState = OpenRecord("Purchase", "PurchaseHeader", RecordKey("PurchaseNumber", "200003"))
        Assert.That(Sub() unposted.PerformAction("ReceivePurchase"), Throws.TypeOf(Of StoredProcedureException).With.Message.Contains("not posted"))
    End Sub

    <Test>
    Public Sub NewPurchaseIsPostedAndReceived()
        Dim purchase As IDataEditState = OpenRecord("Purchase", "PurchaseHeader")
        purchase.RowView("VendorID") = "STEELCO"
        purchase.BusinessObject.Flush()
        ' Posting a purchase that has no detail rows is refused, so a line must be added before
        ' PostAction.
        Assert.That(Sub() purchase.PerformAction("PostAction"), Throws.TypeOf(Of StoredProcedureException).With.Message.Contains("without lines"))
        ' ReceivedQty is left unset on the new line, so the line is received in full at its
        ' OrderQty.
        ViewFacade.CreateView(purchase, "PurchaseDetail").AddNew(Pairs("ItemID", "WHEEL", "WarehouseID", "MAIN", "WarehouseBinID", "A1", "OrderQty", 4.0))
        purchase.PerformAction("PostAction")
        Assert.IsTrue(purchase.RowView("Posted"))
        purchase.PerformAction("ReceivePurchase")
        ' Starting from the 12 wheels in MAIN/A1, receiving 4 gives 12 + 4 = 16.
        Assert.AreEqual(16.0, Stock(purchase, "WHEEL", "MAIN", "A1"))
    End Sub

    ' A cart takes 1 frame and 4 wheels; MAIN/A1 holds 5 frames and 12 wheels.
    <Test>
    Public Sub AssemblyIsCreatedOnlyFromEnoughComponents()
        Dim asm As IDataEditState = OpenRecord("InventoryAssembly", "InventoryAssemblies", RecordKey("AssemblyID", "CART"))
        asm.RowView("QtyRequired") = 3.0
        asm.PerformAction("CreateAssembly")
        ' The lookup tables are reloaded before Stock reads them, so the assertion sees the counts
        ' as the procedure left them.
        asm.BusinessObject.ReloadLookupTables()
        ' Three carts take 3 frames and 3 x 4 = 12 wheels: frames go 5 - 3 = 2, wheels 12 - 12 =
        ' 0, and carts go up to 3.
        Assert.AreEqual({3.0, 2.0, 0.0}, {Stock(asm, "CART", "MAIN", "A1"), Stock(asm, "FRAME", "MAIN", "A1"), Stock(asm, "WHEEL", "MAIN", "A1")})
        ' With no wheels left, a second run for 3 carts is refused.
        Assert.That(Sub() asm.PerformAction("CreateAssembly"), Throws.TypeOf(Of StoredProcedureException).With.Message.Contains("not enough"))
        asm.RowView("QtyRequired") = 0.0
        ' A quantity of 0 is refused with its own message, and the reload below shows that neither
        ' refused run changed the stock.
        Assert.That(Sub() asm.PerformAction("CreateAssembly"), Throws.TypeOf(Of StoredProcedureException).With.Message.Contains("more then 0"))
        asm.BusinessObject.ReloadLookupTables()
        Assert.AreEqual({3.0, 2.0}, {Stock(asm, "CART", "MAIN", "A1"), Stock(asm, "FRAME", "MAIN", "A1")})
    End Sub

    <Test>
    Public Sub TransferMovesStockBetweenBins()
        Dim transfer As IDataEditState = OpenRecord("InventoryTransfer", "InventoryTransfer")
        Dim t As DataRowView = transfer.RowView
        t("ItemID") = "FRAME"
        transfer.BusinessObject.Flush()
        ' Setting the item fills in its description as soon as the edit is flushed.
        Assert.AreEqual("Steel frame", t("ItemDescription"))
        t("WarehouseID") = "MAIN"
        t("WarehouseBinID") = "A1"
        t("TransferWarehouseID") = "EAST"
        t("TransferWarehouseBinID") = "B1"
        t("TransferQty") = 2.0
        transfer.PerformAction("TransferInventory")
        ' The 2 frames leave MAIN/A1 (5 - 2 = 3) and EAST/B1 ends with 2.
        Assert.AreEqual({3.0, 2.0}, {Stock(transfer, "FRAME", "MAIN", "A1"), Stock(transfer, "FRAME", "EAST", "B1")})
        ' A successful transfer resets TransferQty to 0, so repeating the action does not move the
        ' same stock again.
        Assert.AreEqual(0.0, transfer.RowView("TransferQty"))
        transfer.RowView("TransferQty") = 4.0
        ' Asking for 4 when only 3 remain is refused, and the source bin keeps its 3.
        Assert.That(Sub() transfer.PerformAction("TransferInventory"), Throws.TypeOf(Of StoredProcedureException).With.Message.Contains("not enough"))
        Assert.AreEqual(3.0, Stock(transfer, "FRAME", "MAIN", "A1"))
    End Sub

    ' 200003: 5 widgets at 7.00 less the vendor's 2 %; 200001 posted; 200002 posted and received.
    <Test>
    Public Sub PurchaseLineRecalcTotalsWarehouseAddressAndUnPost()
        Dim purchase As IDataEditState = OpenRecord("Purchase", "PurchaseHeader", RecordKey("PurchaseNumber", "200003"))
        Dim line As DataRow = purchase.BusinessObject.DataSet.Tables("PurchaseDetail").Rows(0)
        line("OrderQty") = 10.0
        purchase.BusinessObject.Flush()
        ' The line total is 10 x 7.00 = 70, because the vendor's discount is applied on the
        ' header, not on the line.
        Assert.AreEqual(70D, line("Total"))
        purchase.PerformAction("RecalcPurchase")
        ' The header recalc takes 2 % of 70 = 1.40 off, leaving 70 - 1.40 = 68.60.
        Assert.AreEqual({70D, 1.4D, 68.6D}, Values(purchase.RowView, "SubTotal", "DiscountAmount", "Total"))
        purchase.RowView("ShipToWarehouse") = True
        purchase.RowView("WarehouseID") = "EAST"
        purchase.BusinessObject.Flush()
        Assert.AreEqual({"East warehouse", "77 Harbor Way", "Newark"}, Values(purchase.RowView, "ShippingName", "ShippingAddress1", "ShippingCity"))

        Dim posted As IDataEditState = OpenRecord("Purchase", "PurchaseHeader", RecordKey("PurchaseNumber", "200001"))
        ' A posted purchase cannot be recalculated, but it can be unposted, which clears Posted.
        Assert.IsFalse(ActionEnabled(posted.BusinessObject, "RecalcPurchase"))
        posted.PerformAction("UnPostPurchase")
        Assert.IsFalse(posted.RowView("Posted"))
        Dim received As IBusinessObject = LoadRecord("Purchase", RecordKey("PurchaseNumber", "200002"))
        ' Once a purchase has been received, unposting it is no longer offered.
        Assert.IsFalse(ActionEnabled(received, "UnPostPurchase"))
    End Sub

    ' 400001: 2 frames at 40.00 plus 5.00 freight; 400002 posted.
    <Test>
    Public Sub DebitMemoRecalcAndUnPost()
        Dim memo As IDataEditState = OpenRecord("DebitMemo", "DebitMemoHeader", RecordKey("PurchaseNumber", "400001"))
        Assert.IsFalse(ActionEnabled(memo.BusinessObject, "UnPostDebitMemo"))
        ' Total is zeroed first, so the values asserted below can only have been written by the
        ' recalc.
        memo.RowView("Total") = 0D
        memo.PerformAction("RecalcDebitMemo")
        ' The subtotal is 2 x 40 = 80, plus 5 freight gives 85, and BalanceDue equals that total.
        Assert.AreEqual({80D, 85D, 85D}, Values(memo.RowView, "SubTotal", "Total", "BalanceDue"))
        Dim posted As IDataEditState = OpenRecord("DebitMemo", "DebitMemoHeader", RecordKey("PurchaseNumber", "400002"))
        posted.PerformAction("UnPostDebitMemo")
        Assert.IsFalse(posted.RowView("Posted"))
        ' Unposting a memo makes RecalcDebitMemo available again.
        Assert.IsTrue(ActionEnabled(posted.BusinessObject, "RecalcDebitMemo"))
    End Sub

    <Test>
    Public Sub ItemPricingCodeFamilyAndAssemblyHandlers()
        Dim item As IDataEditState = OpenRecord("InventoryItem", "InventoryItems", RecordKey("ItemID", "GADGET"))
        Assert.AreEqual("Normal", item.RowView("ItemPricingCode"))
        Dim price As DataRow = item.BusinessObject.DataSet.Tables("InventoryPricingCode").Rows(0)
        ' Opening GADGET creates its pricing code row in the Added state, carrying the item's ID
        ' and its Normal code.
        Assert.AreEqual({"GADGET", "Normal", DataRowState.Added}, {price("ItemID"), price("ItemPricingCode"), price.RowState})
        item.RowView("ItemFamilyID") = "PARTS"
        item.RowView("ItemPricingCode") = "Wholesale"
        item.BusinessObject.Flush()
        ' Changing the family empties the item's category, while the pricing code set in the same
        ' flush stays Wholesale.
        Assert.AreEqual({"PARTS", DBNull.Value, "Wholesale"}, Values(item.RowView, "ItemFamilyID", "ItemCategoryID", "ItemPricingCode"))
        Dim widget As IBusinessObject = LoadRecord("InventoryItem", RecordKey("ItemID", "WIDGET"))
        ' Loading WIDGET leaves its pricing code table without changes, so no such row is created
        ' for it.
        Assert.IsNull(widget.DataSet.Tables("InventoryPricingCode").GetChanges())

        Dim asm As IDataEditState = OpenRecord("InventoryAssembly", "InventoryAssemblies")
        asm.RowView("AssemblyID") = "TROLLEY"
        asm.BusinessObject.Flush()
        ' On a new assembly, the AssemblyID is copied into ItemID when the edit is flushed.
        Assert.AreEqual("TROLLEY", asm.RowView("ItemID"))
    End Sub
End Class
