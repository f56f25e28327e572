Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

	<FieldHandler("InventoryAssembly")>
	Public Class InventoryAssemblyFieldHandler
		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {"AssemblyID"}
			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
			' Copies the assembly identifier into ItemID, so that after this call the row's item
			' reference always equals its AssemblyID.
			row("ItemID") = row("AssemblyID")
		End Sub

	End Class

End Namespace
