Imports EnterpriseClient.Core
Imports EnterpriseCLR.Core

Namespace Handlers

	<FieldHandler("OrderRecalc")>
	Public Class OrderRecalcHandler

		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()

			Get

				' The six header totals listed here are the fields this handler reports.
				Return New String() {"Total", "SubTotal", "DiscountAmount", "TaxableSubTotal", "TaxAmount", "BalanceDue"}

			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

			' Hands RecalcOrder the whole DataSet that owns the changed row's table, not the row
			' itself.
			RecalcHelper.RecalcOrder(row.Table.DataSet)

		End Sub
	End Class

End Namespace
