' Totals of the sales, purchase, service and work-order documents, recalculated inside the
' edit-view DataSet by the Recalc<Doc> actions, the <Doc>DetailRecalc field handlers and Shipping.
'
' Tables and columns (the server schema uses exactly these names; a column a table lacks is skipped):
'   Tables     <Doc>Header / <Doc>Detail, Doc = Order, Invoice, Quote, Purchase, Return, ReturnInvoice,
'              RMA, ServiceOrder, ServiceInvoice, CreditMemo, DebitMemo, InventoryWorkOrder;
'              contracts use ContractsHeader / ContractsDetail.
'              The lines of a header row are the non-deleted detail rows reached through a DataRelation
'              header -> detail if one exists, else those whose values equal the header row's in every
'              header primary-key column that the detail table also has.
'   Line in    OrderQty, ItemUnitPrice, DiscountPerc (percent), Taxable, TaxPercent (percent), ItemWeight
'   Line out   Total = OrderQty * ItemUnitPrice * (1 - DiscountPerc / 100) * factor
'              TaxAmount = Total * TaxPercent / 100 when Taxable, else 0
'              TotalWeight = OrderQty * ItemWeight
'   BOM line   WorkOrderBOMQuantity, WorkOrderBOMUnitCost, WorkOrderBOMUnitLabor, WorkOrderBOMOtherCost in,
'              WorkOrderBOMTotalCost = Quantity * (UnitCost + UnitLabor + OtherCost) out
'   Header in  DiscountAmount, or DiscountPers (vendor documents) / AllowanceDiscountPerc (customer
'              documents): when > 0, DiscountAmount = SubTotal * percent / 100 is written;
'              Freight (it already holds the handling, see Shipping's GetRate), AmountPaid
'   Header out SubTotal = sum of line totals, TaxableSubTotal = sum of taxable line totals,
'              TaxAmount = sum of line taxes, DiscountAmount (see above),
'              Total = SubTotal - DiscountAmount + TaxAmount + Freight (Handling is not added again),
'              BalanceDue = Total - AmountPaid, TotalWeight = sum of line weights
' Nulls count as 0 (Taxable as False). Money is rounded to 2 places, weights to 4. A column is written
' only when its value changes, so a second run writes nothing and queues no handler.
' The ByRef outputs of the detail methods return the line's figures; no caller reads them.
' The factor argument (proRateFactor) is used when >= 0; -1 means "not supplied" and gives 1.
Imports EnterpriseCommon.Util

Namespace EnterpriseCLR.Core

    Public Class RecalcHelper

        Public Shared Sub RecalcOrder(ByVal ds As DataSet)
            RecalcDoc(ds, "Order")
        End Sub

        Public Shared Sub RecalcInvoice(ByVal ds As DataSet)
            RecalcDoc(ds, "Invoice")
        End Sub

        Public Shared Sub RecalcQuote(ByVal ds As DataSet)
            RecalcDoc(ds, "Quote")
        End Sub

        Public Shared Sub RecalcPurchase(ByVal ds As DataSet)
            RecalcDoc(ds, "Purchase")
        End Sub

        Public Shared Sub RecalcReturn(ByVal ds As DataSet)
            RecalcDoc(ds, "Return")
        End Sub

        Public Shared Sub RecalcReturnInvoice(ByVal ds As DataSet)
            RecalcDoc(ds, "ReturnInvoice")
        End Sub

        Public Shared Sub RecalcRMA(ByVal ds As DataSet)
            RecalcDoc(ds, "RMA")
        End Sub

        Public Shared Sub RecalcServiceOrder(ByVal ds As DataSet)
            RecalcDoc(ds, "ServiceOrder")
        End Sub

        Public Shared Sub RecalcServiceInvoice(ByVal ds As DataSet)
            RecalcDoc(ds, "ServiceInvoice")
        End Sub

        Public Shared Sub RecalcCreditMemo(ByVal ds As DataSet)
            RecalcDoc(ds, "CreditMemo")
        End Sub

        Public Shared Sub RecalcDebitMemo(ByVal ds As DataSet)
            RecalcDoc(ds, "DebitMemo")
        End Sub

        Public Shared Sub RecalcContract(ByVal ds As DataSet)
            RecalcDoc(ds, "Contracts")
        End Sub

        Public Shared Sub RecalcInventoryWorkOrder(ByVal ds As DataSet)
            RecalcDoc(ds, "InventoryWorkOrder")
        End Sub

        ''' <summary>total = line total, taxBasis = the line total when taxable, else 0.</summary>
        Public Shared Sub RecalcOrderDetail(ByVal row As DataRow, ByRef total As Double, ByRef taxBasis As Double, ByVal factor As Double)
            Dim tax, pct As Double
            RecalcLine(row, factor, total, taxBasis, tax, pct)
        End Sub

        Public Shared Sub RecalcInvoiceDetail(ByVal row As DataRow, ByRef total As Double, ByRef taxBasis As Double, ByVal factor As Double)
            Dim tax, pct As Double
            RecalcLine(row, factor, total, taxBasis, tax, pct)
        End Sub

        ''' <summary>hPercent = the tax percent applied to the line, taxAmt = the line tax.</summary>
        Public Shared Sub RecalcQuoteDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcPurchaseDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcReturnDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcReturnInvoiceDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcRMADetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcServiceInvoiceDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double)
            Dim total, basis As Double
            RecalcLine(row, -1, total, basis, taxAmt, hPercent)
        End Sub

        Public Shared Sub RecalcServiceOrderDetail(ByVal row As DataRow, ByRef hPercent As Double, ByRef taxAmt As Double, ByVal proRateFactor As Double)
            Dim total, basis As Double
            RecalcLine(row, proRateFactor, total, basis, taxAmt, hPercent)
        End Sub

        ''' <summary>itemUnitPrice = the unit price used, merchandiseAmt = the line total.</summary>
        Public Shared Sub RecalcContractDetail(ByVal row As DataRow, ByRef itemUnitPrice As Double, ByRef merchandiseAmt As Double, ByVal factor As Double)
            Dim basis, tax, pct As Double
            RecalcLine(row, factor, merchandiseAmt, basis, tax, pct)
            itemUnitPrice = CDbl(Num(row, "ItemUnitPrice"))
        End Sub

        ''' <summary>result = the BOM line's total cost.</summary>
        Public Shared Sub RecalcInventoryWorkOrderDetail(ByVal row As DataRow, ByRef result As Double)
            Dim basis, tax, pct As Double
            RecalcLine(row, -1, result, basis, tax, pct)
        End Sub

        ' Recalculates one line into its row; returns its total, tax basis, tax, tax percent and weight.
        Private Shared Function RecalcLine(ByVal row As DataRow, ByVal factor As Double, ByRef total As Double, ByRef basis As Double, _
                                           ByRef tax As Double, ByRef taxPercent As Double) As Decimal
            If row.Table.Columns.Contains("WorkOrderBOMQuantity") Then
                Dim cost As Decimal = Money(Num(row, "WorkOrderBOMQuantity") * (Num(row, "WorkOrderBOMUnitCost") + _
                    Num(row, "WorkOrderBOMUnitLabor") + Num(row, "WorkOrderBOMOtherCost")))
                SetValue(row, "WorkOrderBOMTotalCost", cost)
                total = CDbl(cost)
                basis = 0
                tax = 0
                taxPercent = 0
                Return 0
            End If
            Dim f As Decimal = 1D
            If factor >= 0 Then f = CDec(factor)
            Dim lineTotal As Decimal = Money(Num(row, "OrderQty") * Num(row, "ItemUnitPrice") * (1 - Num(row, "DiscountPerc") / 100) * f)
            Dim taxable As Boolean = row.Table.Columns.Contains("Taxable") AndAlso Not IsDBNull(row("Taxable")) AndAlso Convert.ToBoolean(row("Taxable"))
            Dim pct As Decimal = 0D
            If taxable Then pct = Num(row, "TaxPercent")
            Dim lineTax As Decimal = Money(lineTotal * pct / 100)
            Dim weight As Decimal = Math.Round(Num(row, "OrderQty") * Num(row, "ItemWeight"), 4)
            SetValue(row, "Total", lineTotal)
            SetValue(row, "TaxAmount", lineTax)
            SetValue(row, "TotalWeight", weight)
            total = CDbl(lineTotal)
            basis = 0
            If taxable Then basis = total
            tax = CDbl(lineTax)
            taxPercent = CDbl(pct)
            Return weight
        End Function

        ' Recalculates every line, then the totals of every header row of <doc>Header.
        Private Shared Sub RecalcDoc(ByVal ds As DataSet, ByVal doc As String)
            If ds Is Nothing OrElse Not ds.Tables.Contains(doc & "Header") Then Return
            Dim header As DataTable = ds.Tables(doc & "Header")
            Dim detail As DataTable = ds.Tables(doc & "Detail")
            Dim relation As DataRelation = Nothing
            Dim keys As New List(Of String)
            If detail IsNot Nothing Then
                For Each r As DataRelation In header.ChildRelations
                    If r.ChildTable Is detail Then
                        relation = r
                        Exit For
                    End If
                Next
                For Each c As DataColumn In header.PrimaryKey
                    If detail.Columns.Contains(c.ColumnName) Then keys.Add(c.ColumnName)
                Next
            End If

            For Each h As DataRow In header.Rows
                If h.RowState = DataRowState.Deleted Then Continue For
                Dim lines As New List(Of DataRow)
                If relation IsNot Nothing Then
                    lines.AddRange(h.GetChildRows(relation))
                ElseIf detail IsNot Nothing Then
                    For Each d As DataRow In detail.Rows
                        If d.RowState = DataRowState.Deleted Then Continue For
                        Dim sameKeys As Boolean = True
                        For Each k As String In keys
                            If d(k).ToString() <> h(k).ToString() Then
                                sameKeys = False
                                Exit For
                            End If
                        Next
                        If sameKeys Then lines.Add(d)
                    Next
                End If

                Dim subTotal As Decimal = 0, taxable As Decimal = 0, tax As Decimal = 0, weight As Decimal = 0
                For Each d As DataRow In lines
                    If d.RowState = DataRowState.Deleted Then Continue For
                    Dim lineTotal, basis, lineTax, pct As Double
                    weight += RecalcLine(d, -1, lineTotal, basis, lineTax, pct)
                    subTotal += CDec(lineTotal)
                    taxable += CDec(basis)
                    tax += CDec(lineTax)
                Next

                Dim discount As Decimal = Num(h, "DiscountAmount")
                Dim discountPercent As Decimal = Math.Max(Num(h, "DiscountPers"), Num(h, "AllowanceDiscountPerc"))
                If discountPercent > 0 Then
                    discount = Money(subTotal * discountPercent / 100)
                    SetValue(h, "DiscountAmount", discount)
                End If
                Dim total As Decimal = Money(subTotal - discount + tax + Num(h, "Freight"))
                SetValue(h, "SubTotal", subTotal)
                SetValue(h, "TaxableSubTotal", taxable)
                SetValue(h, "TaxAmount", tax)
                SetValue(h, "Total", total)
                SetValue(h, "BalanceDue", Money(total - Num(h, "AmountPaid")))
                SetValue(h, "TotalWeight", weight)
            Next
        End Sub

        Private Shared Function Num(ByVal row As DataRow, ByVal column As String) As Decimal
            If Not row.Table.Columns.Contains(column) Then Return 0D
            Return DataHelper.ToCurrency(row(column), 0D)
        End Function

        Private Shared Function Money(ByVal value As Decimal) As Decimal
            Return Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Function

        Private Shared Sub SetValue(ByVal row As DataRow, ByVal column As String, ByVal value As Decimal)
            If Not row.Table.Columns.Contains(column) Then Return
            If Not IsDBNull(row(column)) AndAlso Convert.ToDecimal(row(column)) = value Then Return
            row(column) = Convert.ChangeType(value, row.Table.Columns(column).DataType)
        End Sub

    End Class

End Namespace
