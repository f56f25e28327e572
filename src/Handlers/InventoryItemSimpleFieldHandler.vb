Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("InventoryItemSimple")>
    Public Class InventoryItemSimpleFieldHandler
        Inherits FieldHandler

        ''' <summary>
        ''' Column whose value is looked up as the ItemID. It also supplies the one field name that
        ''' FieldNames reports.
        ''' </summary>
        Private m_SourceField As String = "ItemID"
        ''' <summary>
        ''' Column that receives the looked-up description. It is written only when the row's table
        ''' has it.
        ''' </summary>
        Private m_TargetField As String = "ItemDescription"

        Public Property SourceField() As String
            Get
                Return Me.m_SourceField
            End Get
            Set(ByVal Value As String)
                Me.m_SourceField = Value
            End Set
        End Property

        Public Property TargetField() As String
            Get
                Return Me.m_TargetField
            End Get
            Set(ByVal Value As String)
                Me.m_TargetField = Value
            End Set
        End Property

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                ' The reported field follows SourceField, so changing SourceField also changes
                ' which field this handler lists.
                Return New String() {Me.m_SourceField}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

            Dim filter As New EnterpriseCommon.Core.FilterSet(), out As New EnterpriseCommon.Core.FilterSet(), rDS As DataSet

            filter("CompanyID") = row("CompanyID")
            filter("DivisionID") = row("DivisionID")
            filter("DepartmentID") = row("DepartmentID")
            ' The item key comes from the configurable source column, while company, division and
            ' department always come from fixed columns.
            filter("ItemID") = row(Me.m_SourceField)

            Try

                rDS = Me.BusinessObject.DataPump.ExecuteStoredProcReturningDataSet("enterprise.Inventory_PopulateItemInfoSimple", Nothing, Nothing, filter, out, Nothing, True)

                If rDS IsNot Nothing AndAlso rDS.Tables.Count > 0 AndAlso rDS.Tables(0).Rows.Count > 0 Then
                    ' If the target column is missing from the row's table, the lookup still runs
                    ' but its result is dropped instead of raising an error.
                    If row.Table.Columns.Contains(Me.m_TargetField) Then
                        ' Only the first returned row's ItemDescription is used. If nothing comes
                        ' back, the target column keeps its old value.
                        row(Me.m_TargetField) = rDS.Tables(0).Rows(0)("ItemDescription")
                    End If
                End If

            Catch ex As EnterpriseCommon.Core.StoredProcedureException
                EnterpriseCommon.Diagnostics.Diag.Dbg("WARNING: unable to populate inventory item: {0}", ex.Message)
                ' The exception is logged with its message and rethrown unchanged, so the caller
                ' sees the stored procedure failure.
                Throw
            End Try

        End Sub

    End Class

End Namespace
