Imports EnterpriseClient.Core
Imports EnterpriseCLR.Core

Namespace Handlers

	<FieldHandler("InvoiceDetailRecalc")>
	Public Class InvoiceDetailRecalcHandler

		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()

			Get

				' Lists price, discount, quantity, taxability and tax rate, the five line fields
				' this handler reports.
				Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}

			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

			Dim resultTotal As Double = 0.0, resultTaxBasis As Double = 0.0
			' Both totals start at 0.0 and are passed with -1.0 as the final argument. All of the
			' work happens inside RecalcInvoiceDetail.
			RecalcHelper.RecalcInvoiceDetail(row, resultTotal, resultTaxBasis, -1.0)

		End Sub

	End Class

End Namespace
