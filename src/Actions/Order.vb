' Gives orders two actions with the same enabling rule: the base check must pass, no string key
' other than company, division or department may equal "DEFAULT", and a posted row is refused.
' RecalcOrder hands the business object's DataSet to RecalcHelper.RecalcOrder and reports OnDB as
' False. RecalcOrderShipping reports OnDB as True and IsCallBack as False, fills in shipping
' through TransactionShippingRate for "Order", and then saves with Update.
Namespace Actions

	<EnterpriseClient.Core.Action("RecalcOrder")> _
	Public Class RecalcOrderAction
		Inherits BaseAction

		Public Overrides ReadOnly Property OnDB() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
			' The base class check runs first, so a refusal there wins over every rule below.
			If Not MyBase.ShouldEnable(businessObject, row) Then Return False

			'check PK values
			For Each col As DataColumn In row.Table.PrimaryKey
				Select Case col.ColumnName
					Case "CompanyID", "DivisionID", "DepartmentID"
						Continue For
				End Select

				If col.DataType Is GetType(String) Then
					' Only string-typed keys are compared, and a DBNull key is not treated as
					' "DEFAULT".
					If Not IsDBNull(row(col)) AndAlso row(col).ToString = "DEFAULT" Then Return False
				End If
			Next

			If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row("Posted")) Then
				' A Posted of True gives False and False gives True; Convert.ToBoolean also
				' accepts numeric values such as 1 or 0.
				Return Not Convert.ToBoolean(row("Posted"))
			End If

			Return True
		End Function

		Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            EnterpriseCLR.Core.RecalcHelper.RecalcOrder(businessObject.DataSet)
		End Sub

	End Class

	<EnterpriseClient.Core.Action("RecalcOrderShipping")> _
	Public Class RecalcOrderShipping
		Inherits BaseAction

		Public Overrides ReadOnly Property IsCallBack() As Boolean
			Get
				Return False
			End Get
		End Property

		Public Overrides ReadOnly Property OnDB() As Boolean
			Get
				Return True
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
					If Not IsDBNull(row(col)) AndAlso row(col).ToString = "DEFAULT" Then Return False
				End If
			Next

			If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row("Posted")) Then
				Return Not Convert.ToBoolean(row("Posted"))
			End If

			Return True
		End Function

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)
            ' "Order" selects the document type the shared calculator works on, matching "Invoice"
            ' in the invoice action.
            Dim shippingCalculator As New Shipping.TransactionShippingRate("Order")
            ' Calculate must run before Update; reversing them would save the order without the
            ' new shipping figures.
            shippingCalculator.Calculate(businessObject.DataSet)
            ' Saved here, because the edit state reloads the document after this database action.
            businessObject.Update()
        End Sub

	End Class

End Namespace
