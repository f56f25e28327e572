' Runs a recalculation stored procedure for a saved, unposted row. Pending edits are saved with
' Update, the inherited call runs, and Fill is called on the business object afterwards.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules

Namespace Actions

    <Action("RecalcAction")> Public Class RecalcAction
        Inherits StoredProcedureCall

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' Action may not be performed on new records
            If Not (MyBase.ShouldEnable(businessObject, row)) Then
                Return False
            End If

            ' The Contains test comes first and AndAlso short-circuits. A table without a Posted
            ' column is therefore allowed, and a null Posted value counts as unposted.
            If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row("Posted")) AndAlso Convert.ToBoolean(row("Posted")) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Unlike PostAction, no primary key is checked for "DEFAULT" before this runs.
        ''' </summary>
        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, _
                    ByVal row As System.Data.DataRow, _
                    Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                    Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            businessObject.Update()
            MyBase.Perform(businessObject, row, additionalParams, outputParams)
            businessObject.Fill(Nothing)
        End Sub

    End Class

End Namespace
