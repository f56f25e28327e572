' Registers "ServiceOrderDetailRecalc" for the price, discount, quantity, taxable and tax percent
' columns. Handle passes the row to RecalcHelper.RecalcServiceOrderDetail.
Namespace Handlers

<Core.FieldHandlerAttribute("ServiceOrderDetailRecalc")>
Public Class ServiceOrderDetailRecalcHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        Dim hPercent As Double = 0
        Dim taxAmt As Double = 0
        ' Unlike the other detail recalcs, this call also takes a proRateFactor, which starts at
        ' -1 rather than zero.
        Dim proRateFactor As Double = -1

        EnterpriseCLR.Core.RecalcHelper.RecalcServiceOrderDetail(row, hPercent, taxAmt, proRateFactor)
    End Sub

End Class

End Namespace
