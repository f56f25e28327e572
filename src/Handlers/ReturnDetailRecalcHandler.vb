' Registers "ReturnDetailRecalc" for the unit price, discount, quantity and tax columns. Handle
' passes the row to RecalcHelper.RecalcReturnDetail.
Namespace Handlers

<Core.FieldHandlerAttribute("ReturnDetailRecalc")>
Public Class ReturnDetailRecalcHandler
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

        EnterpriseCLR.Core.RecalcHelper.RecalcReturnDetail(row, hPercent, taxAmt)
    End Sub
End Class

End Namespace
