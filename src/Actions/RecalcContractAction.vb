' Recalculates a contract in memory. ShouldEnable applies the inherited check and rejects string
' keys left as "DEFAULT" and posted rows. Perform hands the whole DataSet to
' RecalcHelper.RecalcContract. OnDB reports False, and nothing is saved with Update or reloaded
' with Fill here.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Modules
Imports EnterpriseCLR.Core

Namespace Actions

    <Action("RecalcContract")> Public Class RecalcContractAction
        Inherits BaseAction

        Public Overrides ReadOnly Property OnDB() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' Action may not be performed on new records
            If Not (MyBase.ShouldEnable(businessObject, row)) Then
                Return False
            End If

            ' CompanyID, DivisionID and DepartmentID are skipped. Any other string key equal to
            ' exactly "DEFAULT" disables the action.
            For Each column As System.Data.DataColumn In row.Table.PrimaryKey
                Select Case column.ColumnName
                Case "CompanyID", "DivisionID", "DepartmentID"
                    Continue For
                    Case Else
                        If column.DataType Is GetType(String) Then
                            If Not IsDBNull(row(column)) AndAlso row(column).ToString = "DEFAULT" Then
                                Return False
                            End If
                        End If
                End Select
            Next

            ' A missing Posted column or a null value counts as unposted. A stored value that
            ' Convert.ToBoolean turns into True, such as 1, disables the action.
            If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row("Posted")) AndAlso Convert.ToBoolean(row("Posted")) Then
                Return False
            End If

            Return True
        End Function


        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, _
                    ByVal row As System.Data.DataRow, _
                    Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                    Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            ' Only the DataSet is passed, so the row argument plays no part in the recalculation
            ' itself.
            RecalcHelper.RecalcContract(businessObject.DataSet)
        End Sub

    End Class

End Namespace
