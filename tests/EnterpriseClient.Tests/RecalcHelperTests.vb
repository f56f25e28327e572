Imports EnterpriseCLR.Core

<TestFixture>
Public Class RecalcHelperTests

    ' A <doc>Header / <doc>Detail pair keyed by OrderNumber; the other named columns are Decimal.
    Private Shared Function Doc(ByVal name As String, ByVal headerCols As String, ByVal detailCols As String) As DataSet
        ' Both tables start with the OrderNumber column. Each listed column becomes Decimal,
        ' except Taxable, which becomes Boolean.
        Dim ds As New DataSet()
        Dim names As String() = {name & "Header", name & "Detail"}
        Dim cols As String() = {headerCols, detailCols}
        For i As Integer = 0 To 1
            Dim table As DataTable = ds.Tables.Add(names(i))
            table.Columns.Add("OrderNumber", GetType(String))
            For Each c As String In cols(i).Split(","c)
                table.Columns.Add(c, IIf(c = "Taxable", GetType(Boolean), GetType(Decimal)))
            Next
        Next
        ' Only the header gets a primary key, so header numbers must be unique, while many detail
        ' rows can share one number.
        ds.Tables(0).PrimaryKey = {ds.Tables(0).Columns(0)}
        Return ds
    End Function

    Private Shared Function Line(ByVal ds As DataSet, ByVal doc As String, ByVal ParamArray values As Object()) As DataRow
        ' The values fill the detail columns in order, with OrderNumber first, so their positions
        ' must match the column list passed to Doc. Nothing leaves a column DBNull.
        Return ds.Tables(doc & "Detail").Rows.Add(values)
    End Function

    Private Const LineCols As String = "OrderQty,ItemUnitPrice,DiscountPerc,Taxable,TaxPercent,ItemWeight,Total,TaxAmount,TotalWeight"
    Private Const HeaderCols As String = "SubTotal,TaxableSubTotal,DiscountAmount,TaxAmount,Freight,Handling,Total,AmountPaid,BalanceDue,TotalWeight"

    <Test>
    Public Sub LineTotalIsQuantityTimesPriceLessDiscount()
        Dim ds As DataSet = Doc("Order", HeaderCols, LineCols)
        ' Traced example: 3 x 10.50 = 31.50 less 10 % = 28.35, and the weight is 3 x 1.25 = 3.75.
        ' The first output gets the line total, and the second stays 0 because the line is not
        ' taxable.
        Dim row As DataRow = Line(ds, "Order", "1", 3, 10.5, 10, Nothing, Nothing, 1.25)
        Dim total, basis As Double
        RecalcHelper.RecalcOrderDetail(row, total, basis, -1.0)
        Assert.AreEqual(28.35D, row("Total"))
        Assert.AreEqual(3.75D, row("TotalWeight"))
        Assert.AreEqual(28.35, total, 0.001)
        Assert.AreEqual(0.0, basis)
    End Sub

    <Test>
    Public Sub TaxOnlyOnTaxableLines()
        Dim ds As DataSet = Doc("Purchase", HeaderCols, LineCols)
        ' The taxed line pays 7.5 % of 2 x 10 = 1.50. The untaxed line has a DBNull Taxable, which
        ' counts as untaxed and gives 0.
        Dim taxed As DataRow = Line(ds, "Purchase", "1", 2, 10, Nothing, True, 7.5)
        Dim untaxed As DataRow = Line(ds, "Purchase", "1", 2, 10, Nothing, Nothing, 7.5)
        Dim pct, tax As Double
        RecalcHelper.RecalcPurchaseDetail(taxed, pct, tax)
        RecalcHelper.RecalcPurchaseDetail(untaxed, pct, tax)
        Assert.AreEqual(1.5D, taxed("TaxAmount"))
        Assert.AreEqual(0D, untaxed("TaxAmount"))
    End Sub

    <Test>
    Public Sub HeaderRollsUpItsOwnLinesWithFreightNotHandling()
        Dim ds As DataSet = Doc("Invoice", HeaderCols, LineCols)
        ' Positionally, header 1 has DiscountAmount 5, Freight 12 and Handling 3.
        Dim h As DataRow = ds.Tables("InvoiceHeader").Rows.Add("1", Nothing, Nothing, 5, Nothing, 12, 3)
        ds.Tables("InvoiceHeader").Rows.Add("2")
        Line(ds, "Invoice", "1", 1, 100, Nothing, True, 10, 2)
        Line(ds, "Invoice", "1", 2, 20, 50, False, 10, 1)
        Line(ds, "Invoice", "2", 1, 999)
        RecalcHelper.RecalcInvoice(ds)
        ' Line totals are 100 and 2 x 20 less 50 % = 20, so the subtotal is 120, of which only the
        ' taxable 100 pays 10 % tax. The total is 120 - 5 + 10 + 12 = 137, with handling left out,
        ' and the weight is 2 + 2 x 1 = 4.
        Assert.AreEqual({120D, 100D, 10D, 137D, 4D}, {h("SubTotal"), h("TaxableSubTotal"), h("TaxAmount"), h("Total"), h("TotalWeight")})
        ' Header 2 totals only its own 999 line, so the lines are matched to their header by
        ' OrderNumber.
        Assert.AreEqual(999D, ds.Tables("InvoiceHeader").Rows(1)("Total"))
    End Sub

    <Test>
    Public Sub BalanceDueIsTotalLessPaidAfterHeaderDiscountPercent()
        Dim ds As DataSet = Doc("Return", HeaderCols & ",DiscountPers", LineCols)
        Dim h As DataRow = ds.Tables("ReturnHeader").Rows.Add("1")
        h("DiscountPers") = 10
        h("AmountPaid") = 50
        Line(ds, "Return", "1", 4, 50)
        RecalcHelper.RecalcReturn(ds)
        ' The subtotal is 4 x 50 = 200, and 10 % of it is a 20 discount, so the total is 180 and
        ' the balance is 180 - 50 paid = 130.
        Assert.AreEqual({20D, 180D, 130D}, {h("DiscountAmount"), h("Total"), h("BalanceDue")})
    End Sub

    <Test>
    Public Sub WorkOrderLineCostsQuantityTimesAllUnitCosts()
        Dim ds As DataSet = Doc("InventoryWorkOrder", "Total", "WorkOrderBOMQuantity,WorkOrderBOMUnitCost,WorkOrderBOMUnitLabor,WorkOrderBOMOtherCost,WorkOrderBOMTotalCost")
        ds.Tables(0).Rows.Add("1")
        Dim bom As DataRow = Line(ds, "InventoryWorkOrder", "1", 3, 2, 1.5, Nothing)
        Line(ds, "InventoryWorkOrder", "1", 1, 10, 0, 0)
        Dim result As Double
        RecalcHelper.RecalcInventoryWorkOrderDetail(bom, result)
        ' The line costs 3 x (2 + 1.50 + empty other) = 10.50, with the empty other cost counted
        ' as 0.
        Assert.AreEqual(10.5D, bom("WorkOrderBOMTotalCost"))
        RecalcHelper.RecalcInventoryWorkOrder(ds)
        ' The second line is never recalculated on its own, yet it adds its 1 x 10 to reach 20.50,
        ' so the header recalc also costs its lines.
        Assert.AreEqual(20.5D, ds.Tables(0).Rows(0)("Total"))
    End Sub

    <Test>
    Public Sub SecondRecalcWritesNothing()
        Dim ds As DataSet = Doc("Order", HeaderCols, LineCols)
        ds.Tables("OrderHeader").Rows.Add("1", Nothing, Nothing, 1.99, Nothing, 4.95)
        Line(ds, "Order", "1", 3, 3.33, 15, True, 8.25, 0.1)
        RecalcHelper.RecalcOrder(ds)
        Dim total As Object = ds.Tables("OrderHeader").Rows(0)("Total")
        ds.AcceptChanges()
        RecalcHelper.RecalcOrder(ds)
        ' After AcceptChanges, a second run must leave the dataset unchanged, so repeated recalcs
        ' have to produce exactly the same values and not mark any row as modified.
        Assert.IsFalse(ds.HasChanges())
        Assert.AreEqual(total, ds.Tables("OrderHeader").Rows(0)("Total"))
    End Sub

End Class
