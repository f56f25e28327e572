' Fills a work order BOM line from inventory data. Handle builds company, division and department
' filters plus the BOM number as ItemID, and runs the inventory item-info stored procedure. It
' copies the description and three cost figures from the first result row, then cascades each
' copied column. A stored-procedure failure is logged and leaves the row untouched.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics

Namespace Handlers

    <FieldHandler("BOMNumber")> Public Class BOMNumberHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                ' WorkOrderBOMNumber is the only name reported, and it is the column Handle reads
                ' as the item key.
                Return New String() {"WorkOrderBOMNumber"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
            Dim fs As New FilterSet()
            fs("CompanyID") = row("CompanyID")
            fs("DivisionID") = row("DivisionID")
            fs("DepartmentID") = row("DepartmentID")
            fs("ItemID") = row("WorkOrderBOMNumber")
            Dim params As New FilterSet()
            Dim result As DataSet
            ' Only StoredProcedureException is caught; on it the handler logs a warning and
            ' returns before any column is written.
            Try
                result = BusinessObject.DataPump.ExecuteStoredProcReturningDataSet("enterprise.Inventory_PopulateItemInfoSimple", Nothing, Nothing, fs, params, Nothing, True)
            Catch ex As StoredProcedureException
                Diag.Dbg("WARNING: unable to populate inventory item: {0}", ex.Message)
                Return
            End Try
            If Not result Is Nothing Then
                row("WorkOrderBOMDescription") = result.Tables(0).Rows(0)("ItemDescription")
                row("WorkOrderBOMUnitCost") = result.Tables(0).Rows(0)("ItemCost")
                row("WorkOrderBOMUnitLabor") = result.Tables(0).Rows(0)("LaborCost")
                row("WorkOrderBOMOtherCost") = result.Tables(0).Rows(0)("OtherCost")

                ' Cascades run only after all four columns are set, so anything reacting to one of
                ' them sees the others already updated.
                BusinessObject.DataEventManager.Cascade(row, "WorkOrderBOMDescription")
                BusinessObject.DataEventManager.Cascade(row, "WorkOrderBOMUnitCost")
                BusinessObject.DataEventManager.Cascade(row, "WorkOrderBOMUnitLabor")
                BusinessObject.DataEventManager.Cascade(row, "WorkOrderBOMOtherCost")
            End If
        End Sub
    End Class

End Namespace
