Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

	<FieldHandler("Family")>
	Public Class InventoryFamilyFieldHandler
		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {"ItemFamilyID"}
			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
			' Each call clears ItemCategoryID to DBNull, so any category chosen before the family
			' changed has to be picked again.
			row("ItemCategoryID") = DBNull.Value
		End Sub

	End Class

End Namespace
