Imports EnterpriseClient.Core
Imports EnterpriseCLR.Core

Namespace Handlers

    <FieldHandler("InventoryWorkOrderDetailRecalc")>
    Public Class InventoryWorkOrderDetailRecalcHandler

        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()

            Get

                ' Quantity, unit cost, unit labor and other cost are the four bill-of-materials
                ' fields this handler reports.
                Return New String() {"WorkOrderBOMQuantity", "WorkOrderBOMUnitCost", _
                                     "WorkOrderBOMUnitLabor", "WorkOrderBOMOtherCost"}

            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

            Dim result As Double = 0.0

            ' The row and a result variable starting at 0.0 are passed to
            ' RecalcInventoryWorkOrderDetail, and the handler does nothing more itself.
            RecalcHelper.RecalcInventoryWorkOrderDetail(row, result)

        End Sub
    End Class

End Namespace
