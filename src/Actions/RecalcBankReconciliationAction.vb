' Recalculates a bank reconciliation without a database call: OnDB and NeedRebind report False,
' and IsCallBack reports True. ShouldEnable checks only BankID. Perform asks the business object
' to ForceChange the BankRecEndingBalance column of the row.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules
Imports EnterpriseCLR.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace Actions

    <Action("RecalcBankReconciliation")> Public Class RecalcBankReconciliationAction
        Inherits BaseAction

        Public Overrides ReadOnly Property NeedRebind() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property IsCallBack() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' MyBase.ShouldEnable is not consulted, so new records qualify as long as BankID is
            ' neither null nor "DEFAULT". The table must have a BankID column.
            If Not IsDBNull(row("BankID")) AndAlso _
                row("BankID").ToString() <> "DEFAULT" Then 'this column should be NOT null
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, _
                                     ByVal row As System.Data.DataRow, _
                                     Optional ByVal additionalParams As FilterSet = Nothing, _
                                     Optional ByRef outputParams As FilterSet = Nothing)
            Diag.Assert((Not StringHelper.Nihil(Name, False)), "Name not specified")
            ' ForceChange receives this row, so the row must belong to the business object's own
            ' DataSet. The assertion checks this before the call.
            Diag.Assert(row.Table.DataSet Is businessObject.DataSet, "row from a table not from businessObject's DataSet")
            businessObject.ForceChange(row, "BankRecEndingBalance")
        End Sub

    End Class
End Namespace
