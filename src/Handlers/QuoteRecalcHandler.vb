' Registers "QuoteDetailRecalc" for the unit price, discount, quantity, taxable and tax percent
' columns. Handle hands the row to RecalcHelper.RecalcQuoteDetail.
Namespace Handlers

<Core.FieldHandlerAttribute("QuoteDetailRecalc")>
Public Class QuoteRecalcHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Both locals start at zero and are not read after the call.
        Dim hPercent As Double = 0
        Dim taxAmt As Double = 0

        EnterpriseCLR.Core.RecalcHelper.RecalcQuoteDetail(row, hPercent, taxAmt)
    End Sub
End Class

End Namespace
