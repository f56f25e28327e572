' Asks the PopulateItem action for a serial number for a detail row's WarehouseBinID column.
' Handle builds an input FilterSet from the row's item, transaction number, header table name and
' quantity, plus an output FilterSet primed with defaults, then calls
' BusinessObject.PerformAction. A StoredProcedureException is logged and rethrown through
' MakeError. A nonzero Result copies the returned SerialNumber into the row and cascades from that
' column.
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Handlers

<FieldHandlerAttribute("SerialNumberCheck")>
Public Class SerialNumberCheckHandler
    Inherits FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"WarehouseBinID"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

        Dim NewItemCriteria As New FilterSet
        Dim outParams As New FilterSet

        ' This handler used in all detail tables that have 
        ' serial numbers. So setting the criteria variables accordingly

        NewItemCriteria("ItemID") = row("ItemID")

        ' Each supported detail table supplies its own number column and header table;
        ' ContractsDetail reuses OrderNumber. A row from any other table sends only ItemID and
        ' Qty.
        If row.Table.TableName = "OrderDetail" Then

            NewItemCriteria("TransactionNumber") = row("OrderNumber")
            NewItemCriteria("ParentTable") = "OrderHeader"

        ElseIf row.Table.TableName = "ContractsDetail" Then

            NewItemCriteria("TransactionNumber") = row("OrderNumber")
            NewItemCriteria("ParentTable") = "ContractsHeader"

        ElseIf row.Table.TableName = "InvoiceDetail" Then

            NewItemCriteria("TransactionNumber") = row("InvoiceNumber")
            NewItemCriteria("ParentTable") = "InvoiceHeader"

        ElseIf row.Table.TableName = "PurchaseDetail" Then

            NewItemCriteria("TransactionNumber") = row("PurchaseNumber")
            NewItemCriteria("ParentTable") = "PurchaseHeader"

        End If
        ' Qty always comes from OrderQty, for every table, purchase and invoice details included.
        NewItemCriteria("Qty") = row("OrderQty")

        ' outParams is read back after the call, so each entry is primed with a value of the
        ' expected type. Only Result and SerialNumber are used here.
        outParams("Result") = 0
        outParams("Description") = ""
        outParams("ItemUOM") = ""
        outParams("ItemWeight") = 0R
        outParams("DiscountPercent") = 0R
        ' The warehouse and bin are seeded from the row's current values rather than from
        ' defaults.
        outParams("WarehouseID") = row("WarehouseID")
        outParams("WarehouseBinID") = row("WarehouseBinID")
        outParams("GLAccount") = ""
        outParams("ItemCost") = 0R
        outParams("ItemPrice") = 0R
        outParams("Serialized") = False
        outParams("SerialNumber") = ""
        outParams("Taxable") = False
        outParams("TaxGroupID") = ""

        Try
            BusinessObject.PerformAction("PopulateItem", _
                row, _
                NewItemCriteria, _
                outParams, _
                True)
        Catch ex As StoredProcedureException
            ' The row has not been changed yet, so the failure is logged and rethrown as MakeError
            ' with the same message.
            Diag.Dbg("WARNING: unable to populate inventory item: {0}", ex.Message)
            Throw MakeError(ex.Message)
        End Try

        ' A zero Result leaves the row's SerialNumber as it was.
        If CInt(outParams("Result")) <> 0 Then
            row("SerialNumber") = outParams("SerialNumber")
            BusinessObject.DataEventManager.Cascade(row, "SerialNumber")
        End If
    End Sub

End Class
End Namespace
