' Registers "ServiceInvoiceDetailRecalc" for the unit price, discount, quantity and tax columns.
' Handle passes the row to RecalcHelper.RecalcServiceInvoiceDetail.
Namespace Handlers

<Core.FieldHandlerAttribute("ServiceInvoiceDetailRecalc")>
Public Class ServiceInvoiceDetailRecalcHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Both Double locals start at zero and are not read after the call returns.
        Dim hPercent As Double = 0
        Dim taxAmt As Double = 0

        EnterpriseCLR.Core.RecalcHelper.RecalcServiceInvoiceDetail(row, hPercent, taxAmt)
    End Sub

End Class

End Namespace
