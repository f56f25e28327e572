' Stand-in for the product's server: the stored procedures of the sales documents - a customer's defaults for a
' document header, an item's defaults for a document line, posting, unposting, releasing an order on hold, and
' receiving an RMA into stock.
Imports EnterpriseCommon.Core

Namespace Procedures
    Public Class SalesProcedures

        ''' <summary>
        ''' One row: the customer's currency, warehouse, tax group, ship method, terms (NetDays from Terms),
        ''' default ship-to and ship-for, salesman, tax number and discount, and the shipping address - of the
        ''' default ship-to location when the customer has one, else the customer's own.
        ''' </summary>
        <StoredProcedure("enterprise.Customer_PopulateCustomerInfo")>
        Public Shared Sub PopulateCustomerInfo(ByVal ctx As ProcedureContext)
            Dim info As DataTable = ctx.Query(
                "SELECT c.CurrencyID, c.WarehouseID, c.TaxGroupID, c.ShipMethodID, c.TermsID, COALESCE(t.NetDays, 0) AS NetDays," &
                " COALESCE(c.CustomerShipToID, 'Same') AS CustomerShipToID, c.CustomerShipForID, c.EmployeeID, c.TaxIDNo," &
                " c.AllowanceDiscountPerc," & ShipAddress("Name") & "," & ShipAddress("Address1") & "," & ShipAddress("Address2") & "," &
                ShipAddress("Address3") & "," & ShipAddress("City") & "," & ShipAddress("State") & "," & ShipAddress("Zip") & "," &
                ShipAddress("Country") &
                " FROM CustomerInformation c" &
                " LEFT JOIN Terms t ON t.CompanyID = c.CompanyID AND t.DivisionID = c.DivisionID AND t.DepartmentID = c.DepartmentID AND t.TermsID = c.TermsID" &
                " LEFT JOIN CustomerShipToLocations s ON s.CompanyID = c.CompanyID AND s.DivisionID = c.DivisionID AND s.DepartmentID = c.DepartmentID" &
                " AND s.CustomerID = c.CustomerID AND s.ShipToID = c.CustomerShipToID" &
                " WHERE c.CompanyID = @p0 AND c.DivisionID = @p1 AND c.DepartmentID = @p2 AND c.CustomerID = @p3", Key(ctx, ctx.Input("CustomerID")))
            ctx.Result = New DataSet()
            ctx.Result.Tables.Add(info)
        End Sub

        Private Shared Function ShipAddress(ByVal part As String) As String
            Return " CASE WHEN s.ShipToID IS NULL THEN c.Customer" & part & " ELSE s.ShipTo" & part & " END AS Shipping" & part
        End Function

        ' The number column of each ParentTable the client sends.
        Private Shared ReadOnly s_NumberColumns As New Dictionary(Of String, String) From {
            {"OrderHeader", "OrderNumber"}, {"ContractsHeader", "OrderNumber"}, {"InvoiceHeader", "InvoiceNumber"}, {"PurchaseHeader", "PurchaseNumber"}}

        ''' <summary>
        ''' The "PopulateItem" action: an item's values for a document line (Result 1), or Result 0 for an unknown
        ''' item. The warehouse is the one seeded (SerialNumberCheck sends the line's), else the document's, else
        ''' the one holding most of the item; the bin likewise the seeded one, else the fullest bin there. The serial
        ''' number is the first one in stock in that warehouse and bin. No line discounts are kept, so the seeded
        ''' DiscountPercent goes back unchanged.
        ''' </summary>
        <StoredProcedure("enterprise.Inventory_PopulateItemInfo")>
        Public Shared Sub PopulateItemInfo(ByVal ctx As ProcedureContext)
            Dim items As DataTable = ctx.Query("SELECT * FROM InventoryItems" & KeyWhere & " AND ItemID = @p3", Key(ctx, ctx.Input("ItemID")))
            If items.Rows.Count = 0 Then Return
            Dim item As DataRow = items.Rows(0)

            Dim warehouse As Object = Seeded(ctx, "WarehouseID")
            Dim bin As Object = Seeded(ctx, "WarehouseBinID")
            Dim parent As Object = Nothing
            Dim numberColumn As String = Nothing
            ctx.Input.TryGetValue("ParentTable", parent)
            If warehouse Is Nothing AndAlso parent IsNot Nothing AndAlso s_NumberColumns.TryGetValue(CStr(parent), numberColumn) Then
                Dim header As DataTable = ctx.Query("SELECT WarehouseID FROM [" & CStr(parent) & "]" & KeyWhere & " AND [" & numberColumn & "] = @p3",
                    Key(ctx, ctx.Input("TransactionNumber")))
                If header.Rows.Count > 0 AndAlso Not IsDBNull(header.Rows(0)(0)) Then warehouse = header.Rows(0)(0)
            End If
            Dim stock As DataTable = ctx.Query("SELECT WarehouseID, WarehouseBinID FROM InventoryByWarehouse" & KeyWhere &
                " AND ItemID = @p3 AND (@p4 IS NULL OR WarehouseID = @p4) ORDER BY QtyOnHand DESC LIMIT 1", Key(ctx, item("ItemID"), warehouse))
            If stock.Rows.Count > 0 Then
                If warehouse Is Nothing Then warehouse = stock.Rows(0)("WarehouseID")
                If bin Is Nothing Then bin = stock.Rows(0)("WarehouseBinID")
            End If
            Dim serials As DataTable = ctx.Query("SELECT SerialNumber, WarehouseID, COALESCE(WarehouseBinID, '') AS Bin FROM InventorySerialNumbers" & KeyWhere &
                " AND ItemID = @p3 ORDER BY SerialNumber", Key(ctx, item("ItemID")))
            Dim serial As DataRow = Nothing
            For Each s As DataRow In serials.Rows
                If Object.Equals(s("WarehouseID"), warehouse) AndAlso CStr(s("Bin")) = CStr(IIf(bin Is Nothing, "", bin)) Then
                    serial = s
                    Exit For
                End If
            Next

            ctx.Output("Result") = 1
            ctx.Output("Description") = item("ItemDescription")
            ctx.Output("ItemUOM") = item("ItemUOM")
            ctx.Output("ItemWeight") = item("ItemWeight")
            ctx.Output("WarehouseID") = IIf(warehouse Is Nothing, DBNull.Value, warehouse)
            ctx.Output("WarehouseBinID") = IIf(bin Is Nothing OrElse "".Equals(bin), DBNull.Value, bin)
            ctx.Output("GLAccount") = item("GLItemSalesAccount")
            ctx.Output("ItemCost") = item("ItemCost")
            ctx.Output("ItemPrice") = item("Price")
            ctx.Output("Serialized") = serials.Rows.Count > 0
            If serial Is Nothing Then
                ctx.Output("SerialNumber") = DBNull.Value
            Else
                ctx.Output("SerialNumber") = serial("SerialNumber")
            End If
            ctx.Output("Taxable") = item("Taxable")
            ctx.Output("TaxGroupID") = item("TaxGroupID")
        End Sub

        ''' <summary>A seeded output value, or Nothing when it is missing, null or "".</summary>
        Private Shared Function Seeded(ByVal ctx As ProcedureContext, ByVal name As String) As Object
            Dim value As Object = Nothing
            If Not ctx.Output.TryGetValue(name, value) OrElse IsDBNull(value) OrElse "".Equals(value) Then Return Nothing
            Return value
        End Function

#Region "Posting"

        <StoredProcedure("enterprise.Order_Post")>
        Public Shared Sub OrderPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "OrderHeader", "Posted", True, "is already posted")
        End Sub

        <StoredProcedure("enterprise.Order_UnPost")>
        Public Shared Sub OrderUnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "OrderHeader", "Posted", False, "is not posted", "Picked", "Shipped", "Invoiced")
        End Sub

        <StoredProcedure("enterprise.Order_ReleaseOnHold")>
        Public Shared Sub OrderReleaseOnHold(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "OrderHeader", "OnHold", False, "is not on hold")
        End Sub

        <StoredProcedure("enterprise.Invoice_Post")>
        Public Shared Sub InvoicePost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "InvoiceHeader", "Posted", True, "is already posted")
        End Sub

        <StoredProcedure("enterprise.Invoice_UnPost")>
        Public Shared Sub InvoiceUnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "InvoiceHeader", "Posted", False, "is not posted")
        End Sub

        <StoredProcedure("enterprise.ServiceOrder_Post")>
        Public Shared Sub ServiceOrderPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "ServiceOrderHeader", "Posted", True, "is already posted")
        End Sub

        <StoredProcedure("enterprise.ServiceOrder_UnPost")>
        Public Shared Sub ServiceOrderUnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "ServiceOrderHeader", "Posted", False, "is not posted", "Picked", "Shipped", "Invoiced")
        End Sub

        <StoredProcedure("enterprise.Return_Post")>
        Public Shared Sub ReturnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "ReturnHeader", "Posted", True, "is already posted")
        End Sub

        <StoredProcedure("enterprise.Return_UnPost")>
        Public Shared Sub ReturnUnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "ReturnHeader", "Posted", False, "is not posted", "Picked", "Shipped", "Invoiced")
        End Sub

        <StoredProcedure("enterprise.RMA_Post")>
        Public Shared Sub RMAPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "RMAHeader", "Posted", True, "is already posted")
        End Sub

        <StoredProcedure("enterprise.RMA_UnPost")>
        Public Shared Sub RMAUnPost(ByVal ctx As ProcedureContext)
            SetFlag(ctx, "RMAHeader", "Posted", False, "is not posted", "Received")
        End Sub


#End Region

#Region "RMA receiving"

        ''' <summary>ReceiveRMA's own step: a posted, unreceived RMA receives the full quantity of lines without a received quantity.</summary>
        <StoredProcedure("enterprise.RMA_Receive")>
        Public Shared Sub RMAReceive(ByVal ctx As ProcedureContext)
            Dim doc As Document = Document.Find(ctx, "RMAHeader")
            If doc Is Nothing Then Return
            If Not IsTrue(doc.Row("Posted")) Then
                ctx.Message = doc.Label & " must be posted before it is received."
            ElseIf IsTrue(doc.Row("Received")) Then
                ctx.Message = doc.Label & " is already received."
            Else
                doc.Execute(ctx, "UPDATE [RMADetail] SET ReceivedQty = OrderQty", " AND COALESCE(ReceivedQty, 0) = 0")
            End If
        End Sub

        ''' <summary>
        ''' Adds each line's received quantity to the stock of its warehouse (or the RMA's) and bin, and marks the
        ''' RMA received. Success is 0 when done, 1 when there was nothing to post.
        ''' </summary>
        <StoredProcedure("enterprise.RMAReceiving_Post")>
        Public Shared Sub RMAReceivingPost(ByVal ctx As ProcedureContext)
            ctx.Output("Success") = 1
            Dim doc As Document = Document.Find(ctx, "RMAHeader")
            If doc Is Nothing Then Return
            If IsTrue(doc.Row("Received")) Then
                ctx.Message = doc.Label & " is already received."
                Return
            End If
            Dim args As New List(Of Object)
            For Each line As DataRow In ctx.Query("SELECT * FROM [RMADetail]" & doc.Where(args) & " AND ReceivedQty > 0 AND ItemID IS NOT NULL", args.ToArray()).Rows
                Dim wh As Object = IIf(IsDBNull(line("WarehouseID")), doc.Row("WarehouseID"), line("WarehouseID"))
                If IsDBNull(wh) Then Continue For ' no warehouse to receive into: the line is skipped
                AddStock(ctx, line("ItemID"), wh, IIf(IsDBNull(line("WarehouseBinID")), "", line("WarehouseBinID")), CDbl(line("ReceivedQty")))
            Next
            doc.Execute(ctx, "UPDATE [RMAHeader] SET Received = 1, ReceivedDate = @p0", "", DateTime.Today)
            ctx.Output("Success") = 0
        End Sub

#End Region
    End Class
End Namespace
