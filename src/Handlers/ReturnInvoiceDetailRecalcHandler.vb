' Registers "ReturnInvoiceDetailRecalc" for the price, discount percent, quantity, taxable and tax
' percent columns. Handle passes the row to RecalcHelper.RecalcReturnInvoiceDetail.
Namespace Handlers

<Core.FieldHandlerAttribute("ReturnInvoiceDetailRecalc")>
Public Class ReturnInvoiceDetailRecalcHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Both Double locals start at zero and are not read after the call.
        Dim hPercent As Double = 0
        Dim taxAmt As Double = 0

        EnterpriseCLR.Core.RecalcHelper.RecalcReturnInvoiceDetail(row, hPercent, taxAmt)
    End Sub

End Class

End Namespace
