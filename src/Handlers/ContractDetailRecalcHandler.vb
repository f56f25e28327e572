' Handle passes the row to RecalcHelper.RecalcContractDetail, which recalculates it for the price,
' discount, quantity and tax columns this handler names.
Imports EnterpriseClient.Core
Imports EnterpriseCLR.Core

Namespace Handlers

    <FieldHandler("ContractDetailRecalc")> Public Class ContractDetailRecalcHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"ItemUnitPrice", "DiscountPerc", "OrderQty", "Taxable", "TaxPercent"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
            ' Both output values start at zero and are discarded after the call; only the changes
            ' made to the row remain.
            Dim itemUnitPriceOut As Double = 0
            Dim MerchandiseAmtOut As Double = 0
            RecalcHelper.RecalcContractDetail(row, itemUnitPriceOut, MerchandiseAmtOut, -1)
        End Sub
    End Class

End Namespace
