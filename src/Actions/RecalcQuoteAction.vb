' Offers a quote recalculation that runs RecalcHelper.RecalcQuote over the business object's
' DataSet when the base check passes, no own key is "DEFAULT" and the quote is not posted.
Namespace Actions

	<EnterpriseClient.Core.Action("RecalcQuote")> _
	Public Class RecalcQuoteAction
		Inherits BaseAction

		Public Overrides ReadOnly Property OnDB() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
			If Not MyBase.ShouldEnable(businessObject, row) Then Return False

			'check PK values
			For Each col As DataColumn In row.Table.PrimaryKey
				Select Case col.ColumnName
					Case "CompanyID", "DivisionID", "DepartmentID"
						Continue For
				End Select

				If col.DataType Is GetType(String) Then
					' A key of "DEFAULT" returns False at once, so later columns and the Posted
					' check are not examined.
					If Not IsDBNull(row(col)) AndAlso row(col).ToString = "DEFAULT" Then Return False
				End If
			Next

			' Tables without a Posted column skip this test and leave the action enabled.
			If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row("Posted")) Then
				Return Not Convert.ToBoolean(row("Posted"))
			End If

			Return True
		End Function

		Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            EnterpriseCLR.Core.RecalcHelper.RecalcQuote(businessObject.DataSet)
		End Sub

	End Class

End Namespace
