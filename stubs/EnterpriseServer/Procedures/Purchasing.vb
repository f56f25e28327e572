' Stand-in for the product's server: the stored procedures of purchasing and inventory (vendors, items,
' purchase receiving and unposting, debit memos, assemblies and stock transfers). Stock lives in
' InventoryByWarehouse (item, warehouse, bin; sales.schema.sql).
Imports EnterpriseCommon.Util

Namespace Procedures
    Public Class PurchasingProcedures

        ''' <summary>The header of a purchase for the vendor: terms, currency, discount, taxes, warehouse, ship
        ''' method, NetDays, and the vendor's address as the shipping address when VendorAddress is true, else
        ''' the address of the vendor's warehouse.</summary>
        <StoredProcedure("enterprise.Vendor_PopulateVendorInfo")>
        Public Shared Sub PopulateVendorInfo(ByVal ctx As ProcedureContext)
            Dim vendorAddress As Boolean = Not ctx.Input.ContainsKey("VendorAddress") OrElse Convert.ToBoolean(ctx.Input("VendorAddress"))
            Dim ship As String = ""
            For Each part As String In {"Name", "Address1", "Address2", "Address3", "City", "State", "Zip"}
                ship &= ", CASE WHEN @p4 = 1 THEN v.Vendor" & part & " ELSE w.Warehouse" & part & " END AS Shipping" & part
            Next
            ctx.Result = New DataSet()
            ctx.Result.Tables.Add(ctx.Query("SELECT v.TermsID, v.CurrencyID, v.DiscountPers, v.TaxGroupID, v.WarehouseID, " &
                "v.TaxIDNo AS TaxExemptID, v.ShipMethodID, v.GLPurchaseAccount, COALESCE(t.NetDays, 0) AS NetDays" & ship &
                " FROM VendorInformation v" &
                " LEFT JOIN Terms t ON t.CompanyID = v.CompanyID AND t.DivisionID = v.DivisionID AND t.DepartmentID = v.DepartmentID AND t.TermsID = v.TermsID" &
                " LEFT JOIN Warehouses w ON w.CompanyID = v.CompanyID AND w.DivisionID = v.DivisionID AND w.DepartmentID = v.DepartmentID AND w.WarehouseID = v.WarehouseID" &
                " WHERE v.CompanyID = @p0 AND v.DivisionID = @p1 AND v.DepartmentID = @p2 AND v.VendorID = @p3",
                Key(ctx, ctx.Input("VendorID"), IIf(vendorAddress, 1, 0))))
        End Sub

        ''' <summary>An item's description and costs (no row for an unknown item).</summary>
        <StoredProcedure("enterprise.Inventory_PopulateItemInfoSimple")>
        Public Shared Sub PopulateItemInfoSimple(ByVal ctx As ProcedureContext)
            ctx.Result = New DataSet()
            ctx.Result.Tables.Add(ctx.Query("SELECT ItemDescription, COALESCE(ItemCost, 0) AS ItemCost, COALESCE(OtherCost, 0) AS OtherCost, " &
                "COALESCE(LaborCost, 0) AS LaborCost FROM InventoryItems" & KeyWhere & " AND ItemID = @p3", Key(ctx, ctx.Input("ItemID"))))
        End Sub

        ''' <summary>Receives the full quantity of the lines without a received quantity of a posted, not yet received purchase.</summary>
        <StoredProcedure("enterprise.Purchase_Receive")>
        Public Shared Sub ReceivePurchase(ByVal ctx As ProcedureContext)
            Dim header As DataTable = ctx.Query("SELECT Posted, Received FROM PurchaseHeader" & KeyWhere & " AND PurchaseNumber = @p3", Key(ctx, ctx.Input("PurchaseNumber")))
            If header.Rows.Count = 0 Then
                ctx.Message = "The purchase does not exist."
            ElseIf Not IsTrue(header.Rows(0)("Posted")) Then
                ctx.Message = "The purchase is not posted."
            ElseIf IsTrue(header.Rows(0)("Received")) Then
                ctx.Message = "The purchase is already received."
            Else
                ctx.Execute("UPDATE PurchaseDetail SET ReceivedQty = OrderQty" & KeyWhere & " AND PurchaseNumber = @p3 AND COALESCE(ReceivedQty, 0) = 0", Key(ctx, ctx.Input("PurchaseNumber")))
            End If
        End Sub

        ''' <summary>Puts the received quantities of a purchase into stock (the line's warehouse, else the
        ''' header's, a line with neither is skipped; bin '' when none) and marks it received. Success stays 0
        ''' when done, 1 when there was nothing to post.</summary>
        <StoredProcedure("enterprise.Receiving_Post")>
        Public Shared Sub PostReceiving(ByVal ctx As ProcedureContext)
            Dim k As Object() = Key(ctx, ctx.Input("PurchaseNumber"))
            Dim header As DataTable = ctx.Query("SELECT WarehouseID, Received FROM PurchaseHeader" & KeyWhere & " AND PurchaseNumber = @p3", k)
            If header.Rows.Count = 0 OrElse IsTrue(header.Rows(0)("Received")) Then
                ctx.Output("Success") = 1
                Return
            End If
            For Each line As DataRow In ctx.Query("SELECT ItemID, WarehouseID, WarehouseBinID, ReceivedQty FROM PurchaseDetail" & KeyWhere &
                    " AND PurchaseNumber = @p3 AND ReceivedQty > 0 AND ItemID IS NOT NULL", k).Rows
                Dim wh As Object = IIf(IsDBNull(line("WarehouseID")), header.Rows(0)("WarehouseID"), line("WarehouseID"))
                If IsDBNull(wh) Then Continue For ' no warehouse to receive into: the line is skipped
                AddStock(ctx, line("ItemID"), wh, IIf(IsDBNull(line("WarehouseBinID")), "", line("WarehouseBinID")), CDbl(line("ReceivedQty")))
            Next
            ctx.Execute("UPDATE PurchaseHeader SET Received = 1, ReceivedDate = @p4" & KeyWhere & " AND PurchaseNumber = @p3", Key(ctx, ctx.Input("PurchaseNumber"), DateTime.Today))
            ctx.Output("Success") = 0
        End Sub

        <StoredProcedure("enterprise.Purchase_Post")>
        Public Shared Sub PostPurchase(ByVal ctx As ProcedureContext)
            Post(ctx, "PurchaseHeader", "PurchaseDetail")
        End Sub

        <StoredProcedure("enterprise.DebitMemo_Post")>
        Public Shared Sub PostDebitMemo(ByVal ctx As ProcedureContext)
            Post(ctx, "DebitMemoHeader", "DebitMemoDetail")
        End Sub

        ''' <summary>Sets Posted of a saved, unposted document that has lines.</summary>
        Private Shared Sub Post(ByVal ctx As ProcedureContext, ByVal table As String, ByVal detailTable As String)
            If "DEFAULT".Equals(ctx.Input("PurchaseNumber")) Then
                ctx.Message = "The document is not saved."
            ElseIf ctx.Query("SELECT 1 FROM [" & detailTable & "]" & KeyWhere & " AND PurchaseNumber = @p3", Key(ctx, ctx.Input("PurchaseNumber"))).Rows.Count = 0 Then
                ctx.Message = "A document without lines cannot be posted."
            Else
                SetFlag(ctx, table, "Posted", True, "is already posted")
            End If
        End Sub

        <StoredProcedure("enterprise.Purchase_UnPost")>
        Public Shared Sub UnPostPurchase(ByVal ctx As ProcedureContext)
            UnPost(ctx, "PurchaseHeader")
        End Sub

        <StoredProcedure("enterprise.DebitMemo_UnPost")>
        Public Shared Sub UnPostDebitMemo(ByVal ctx As ProcedureContext)
            UnPost(ctx, "DebitMemoHeader")
        End Sub

        ''' <summary>Clears Posted of a document that is not received.</summary>
        Private Shared Sub UnPost(ByVal ctx As ProcedureContext, ByVal table As String)
            Dim k As Object() = Key(ctx, ctx.Input("PurchaseNumber"))
            Dim header As DataTable = ctx.Query("SELECT Received FROM [" & table & "]" & KeyWhere & " AND PurchaseNumber = @p3", k)
            If header.Rows.Count > 0 AndAlso IsTrue(header.Rows(0)("Received")) Then
                ctx.Message = "A received document cannot be unposted."
            Else
                ctx.Execute("UPDATE [" & table & "] SET Posted = 0" & KeyWhere & " AND PurchaseNumber = @p3", k)
            End If
        End Sub

        ''' <summary>
        ''' Builds QtyRequired of the assembly in WarehouseID/WarehouseBinID from the components there.
        ''' Result: 1 built, 0 too few components (nothing changes), 2 quantity not above 0, 3 no components.
        ''' </summary>
        <StoredProcedure("enterprise.Inventory_CreateAssembly")>
        Public Shared Sub CreateAssembly(ByVal ctx As ProcedureContext)
            Dim qty As Double = DataHelper.ToDouble(ctx.Output("QtyRequired"))
            Dim wh As Object = ctx.Input("WarehouseID")
            Dim bin As Object = ctx.Input("WarehouseBinID")
            Dim k As Object() = Key(ctx, ctx.Input("AssemblyID"))
            Dim parts As DataTable = ctx.Query("SELECT ItemID, NumberOfItemsInAssembly FROM InventoryAssembliesDetail" & KeyWhere & " AND AssemblyID = @p3", k)
            Dim tooFew As Boolean = False
            For Each p As DataRow In parts.Rows
                If Stock(ctx, p("ItemID"), wh, bin) < CDbl(p("NumberOfItemsInAssembly")) * qty Then tooFew = True
            Next
            If qty <= 0 Then
                ctx.Output("Result") = 2
            ElseIf parts.Rows.Count = 0 Then
                ctx.Output("Result") = 3
            ElseIf tooFew Then
                ctx.Output("Result") = 0
            Else
                For Each p As DataRow In parts.Rows
                    AddStock(ctx, p("ItemID"), wh, bin, -CDbl(p("NumberOfItemsInAssembly")) * qty)
                Next
                Dim item As Object = ctx.Query("SELECT COALESCE(ItemID, AssemblyID) FROM InventoryAssemblies" & KeyWhere & " AND AssemblyID = @p3", k).Rows(0)(0)
                AddStock(ctx, item, wh, bin, qty)
                ctx.Output("Result") = 1
            End If
        End Sub

        ''' <summary>Moves TransferQty of the item from the key's warehouse and bin to the transfer ones, and
        ''' clears TransferQty of the transfer form.</summary>
        <StoredProcedure("enterprise.Inventory_Transfer")>
        Public Shared Sub TransferInventory(ByVal ctx As ProcedureContext)
            Dim item As Object = ctx.Input("ItemID")
            Dim wh As Object = ctx.Input("WarehouseID")
            Dim bin As Object = ctx.Input("WarehouseBinID")
            Dim toWh As Object = ctx.Input("TransferWarehouseID")
            Dim toBin As Object = ctx.Input("TransferWarehouseBinID")
            Dim qty As Double = DataHelper.ToDouble(ctx.Input("TransferQty"))
            If qty <= 0 Then
                ctx.Message = "The transfer quantity should be more than 0."
            ElseIf IsDBNull(toWh) OrElse IsDBNull(toBin) OrElse (Object.Equals(toWh, wh) AndAlso Object.Equals(toBin, bin)) Then
                ctx.Message = "Choose another warehouse or bin to transfer to."
            ElseIf Stock(ctx, item, wh, bin) < qty Then
                ctx.Message = "There are not enough items in the warehouse bin to transfer."
            Else
                AddStock(ctx, item, wh, bin, -qty)
                AddStock(ctx, item, toWh, toBin, qty)
                ctx.Execute("UPDATE InventoryTransfer SET TransferQty = 0" & KeyWhere & " AND ItemID = @p3 AND WarehouseID = @p4 AND WarehouseBinID = @p5",
                            Key(ctx, item, wh, bin))
            End If
        End Sub
    End Class
End Namespace
