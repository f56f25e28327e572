Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("InventoryItem")>
    Public Class InventoryItemFieldHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"ItemID"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
			Dim filters As New EnterpriseCommon.Core.FilterSet()
			Dim outParams As New EnterpriseCommon.Core.FilterSet()

			filters("ItemID") = row("ItemID")

			' The transaction number and parent header depend on the row's table. OrderDetail and
			' ContractsDetail both read OrderNumber. For any other table, neither filter is set
			' and only ItemID and Qty are sent.
			If (row.Table.TableName = "OrderDetail") Then
				filters("TransactionNumber") = row("OrderNumber")
				filters("ParentTable") = "OrderHeader"
			ElseIf (row.Table.TableName = "ContractsDetail") Then
				filters("TransactionNumber") = row("OrderNumber")
				filters("ParentTable") = "ContractsHeader"
            ElseIf (row.Table.TableName = "InvoiceDetail") Then
                filters("TransactionNumber") = row("InvoiceNumber")
                filters("ParentTable") = "InvoiceHeader"
            ElseIf (row.Table.TableName = "PurchaseDetail") Then
                filters("TransactionNumber") = row("PurchaseNumber")
                filters("ParentTable") = "PurchaseHeader"
            End If

			' The quantity is read from OrderQty for every table, so each detail table reaching
			' this line needs an OrderQty column.
			filters("Qty") = row("OrderQty")

			' Every output value is given a typed starting value. If Result is still 0 after the
			' action, no column of the row is changed.
			outParams("Result") = 0
			outParams("Description") = ""
			outParams("ItemUOM") = ""
			outParams("ItemWeight") = 0.0
			outParams("DiscountPercent") = 0.0
			outParams("WarehouseID") = ""
			outParams("WarehouseBinID") = ""
			outParams("GLAccount") = ""
			outParams("ItemCost") = 0.0
			outParams("ItemPrice") = 0.0
			outParams("Serialized") = False
			outParams("SerialNumber") = ""
			outParams("Taxable") = False
			outParams("TaxGroupID") = ""

            Try
                Me.BusinessObject.PerformAction("PopulateItem", row, filters, outParams, True)
            Catch ex As EnterpriseCommon.Core.StoredProcedureException
                EnterpriseCommon.Diagnostics.Diag.Dbg("WARNING: unable to populate inventory item: {0}", ex.Message)
                ' The failure is logged and then rethrown, so none of the assignments or cascades
                ' below run and the caller receives the StoredProcedureException.
                Throw
            End Try

            ' A nonzero Result, for example 1, means item data came back. Some outputs map to
            ' different column names: DiscountPercent goes to DiscountPerc and ItemPrice goes to
            ' ItemUnitPrice.
            If (CInt(outParams("Result")) <> 0) Then
                row("Description") = outParams("Description")
                row("ItemUOM") = outParams("ItemUOM")
                row("ItemWeight") = outParams("ItemWeight")
                row("DiscountPerc") = outParams("DiscountPercent")
                row("WarehouseID") = outParams("WarehouseID")
                row("WarehouseBinID") = outParams("WarehouseBinID")
                ' The single GLAccount output goes to GLPurchaseAccount on PurchaseDetail rows and
                ' to GLSalesAccount on rows of any other table.
                If row.Table.TableName = "PurchaseDetail" Then
                    row("GLPurchaseAccount") = outParams("GLAccount")
                Else
                    row("GLSalesAccount") = outParams("GLAccount")
                End If
                row("ItemCost") = outParams("ItemCost")
                row("ItemUnitPrice") = outParams("ItemPrice")
                row("SerialNumber") = outParams("SerialNumber")
                row("Taxable") = outParams("Taxable")
                row("TaxGroupID") = outParams("TaxGroupID")

                ' Cascade is called only after all the values have been written. It runs once for
                ' each column assigned above, in the same order, with the same purchase/sales
                ' choice for the GL column.
                Me.BusinessObject.DataEventManager.Cascade(row, "Description")
                Me.BusinessObject.DataEventManager.Cascade(row, "ItemUOM")
                Me.BusinessObject.DataEventManager.Cascade(row, "ItemWeight")
                Me.BusinessObject.DataEventManager.Cascade(row, "DiscountPerc")
                Me.BusinessObject.DataEventManager.Cascade(row, "WarehouseID")
                Me.BusinessObject.DataEventManager.Cascade(row, "WarehouseBinID")
                If row.Table.TableName = "PurchaseDetail" Then
                    Me.BusinessObject.DataEventManager.Cascade(row, "GLPurchaseAccount")
                Else
                    Me.BusinessObject.DataEventManager.Cascade(row, "GLSalesAccount")
                End If
                Me.BusinessObject.DataEventManager.Cascade(row, "ItemCost")
                Me.BusinessObject.DataEventManager.Cascade(row, "ItemUnitPrice")
                Me.BusinessObject.DataEventManager.Cascade(row, "SerialNumber")
                Me.BusinessObject.DataEventManager.Cascade(row, "Taxable")
                Me.BusinessObject.DataEventManager.Cascade(row, "TaxGroupID")
            End If
		End Sub

	End Class

End Namespace
