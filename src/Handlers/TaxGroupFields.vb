' Field handlers, each registered under a name by FieldHandlerAttribute, recompute dependent
' columns of a business object's DataRow. FieldNames lists the columns a handler watches, and
' Handle receives the changed row and its old value. The tax handlers look up a line's TaxPercent,
' total it into the detail's TotalPercent, and copy a tax group's TotalPercent onto a row. The
' vendor handler fills vendor defaults from a stored procedure, derives the due date, and passes
' each filled column to DataEventManager.Cascade. The warehouse handlers clear the bin column and
' copy a warehouse's address into the shipping fields.
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util

Namespace Handlers
	<FieldHandlerAttribute("TaxGroupDetailContent")> _
	Public Class TaxGroupDetailContentFieldHandler
		Inherits FieldHandler

		''' <summary>
		''' Only TaxID is watched, so a change to TaxPercent alone does not reach this handler.
		''' </summary>
		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {"TaxID"}
			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

			Dim detailTable As DataTable = BusinessObject.DataSet.Tables("TaxGroupDetail")
			Dim contentTable As DataTable = BusinessObject.DataSet.Tables("TaxGroupDetailContent")
			Dim taxesTable As DataTable = BusinessObject.DataSet.Tables("Taxes")
			' A null TaxID gives 0 rather than DBNull, so the line still adds zero to the total
			' below.
			If IsDBNull(row("TaxID")) Then
				row("TaxPercent") = 0
			Else
				' select the TaxPercent to show from Taxes table
				Dim args As New Dictionary(Of String, Object)
				args("TaxID") = row("TaxID")
				Dim taxRowView As DataRowView = DataHelper.FindRowView( _
					taxesTable.DefaultView, args, False)

				' An unknown TaxID, or a found row whose TaxID is null, also falls back to 0.
				If taxRowView Is Nothing OrElse IsDBNull(taxRowView("TaxID")) Then
					row("TaxPercent") = 0
				Else
					row("TaxPercent") = taxRowView("TaxPercent")
				End If
			End If

			' The total is rebuilt from every row visible in the content table's default view, not
			' adjusted by the old value. Null percents are skipped, so rows of 5, null and 2.5
			' give 7.5.
			Dim total As Double = 0
			For Each rowView As DataRowView In contentTable.DefaultView
				If Not IsDBNull(rowView("TaxPercent")) Then
					total += CType(rowView("TaxPercent"), Double)
				End If
			Next
			' The result goes to the first visible row of the detail view, so at least one visible
			' detail row must exist or the indexer throws.
			detailTable.DefaultView(0)("TotalPercent") = total
		End Sub
	End Class
	<FieldHandlerAttribute("TaxGroup")> _
	Public Class TaxGroupFieldHandler
		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {"TaxGroupID"}
			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

			' Unlike the content handler, a null group clears TaxPercent to DBNull instead of 0.
			If IsDBNull(row("TaxGroupID")) Then
				row("TaxPercent") = System.DBNull.Value
			Else
				' Find the corresponding tax group's/department's percent total
				'  in the Taxes table
				Dim taxGroupTable As DataTable = BusinessObject.DataSet.Tables("TaxGroups")
				Dim taxGroupRow As DataRow
				' Find needs TaxGroups to have a primary key of exactly these four columns in this
				' order; otherwise it throws.
				taxGroupRow = taxGroupTable.Rows.Find(New Object() {row("CompanyID"), row("DivisionID"), row("DepartmentID"), row("TaxGroupID")})
				If Not taxGroupRow Is Nothing Then
					row("TaxPercent") = taxGroupRow("TotalPercent")
				Else
					row("TaxPercent") = 0.0
				End If
			End If

			' Cascade runs in both branches, so a cleared, zeroed or copied TaxPercent is passed
			' on in every case.
			BusinessObject.DataEventManager.Cascade(row, "TaxPercent")

		End Sub

	End Class

	<FieldHandlerAttribute("VendorFinancialsRecalc")> _
	Public Class VendorFinancialsRecalcHandler
		Inherits FieldHandler

		''' <summary>
		''' Handle does nothing, and the empty FieldNames array names no watched column.
		''' </summary>
		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

		End Sub

		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {}
			End Get
		End Property
	End Class

	<FieldHandlerAttribute("Vendor")> _
	Public Class VendorFieldHandler
		Inherits FieldHandler

		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {m_VendorFieldName}
			End Get
		End Property

		''' <summary>
		''' One column serves as both the watched field and the vendor key sent to the lookup. It is
		''' VendorID unless VendorFieldName is set.
		''' </summary>
		Private m_VendorFieldName As String

		Public Sub New()
			m_VendorFieldName = "VendorID"
		End Sub

		Public Property VendorFieldName() As String
			Get
				Return Me.m_VendorFieldName
			End Get
			Set(ByVal Value As String)
				Me.m_VendorFieldName = Value
			End Set
		End Property

		''' <summary>
		''' The generic names are mapped by the name of the business object's first table, not by
		''' the row's own table. For example, ReturnHeader with TransactionDate gives OrderDate. Any
		''' other table or field name reaches Diag.Fail and returns Nothing.
		''' </summary>
		Private ReadOnly Property ObjectSpecificFieldName(ByVal FieldName As String) As String
			Get
				Select Case (BusinessObject.DataSet.Tables(0).TableName)
					Case "PurchaseHeader"
						Select Case (FieldName)
							Case "TransactionDate"
								Return "PurchaseDate"
							Case "TransactionDueDate"
								Return "PurchaseDueDate"
						End Select

					Case "ReturnHeader"
						Select Case (FieldName)
							Case "TransactionDate"
								Return "OrderDate"
							Case "TransactionDueDate"
								Return "OrderDueDate"
						End Select

					Case "ReturnInvoiceHeader"
						Select Case (FieldName)
							Case "TransactionDate"
								Return "InvoiceDate"
							Case "TransactionDueDate"
								Return "InvoiceDueDate"
						End Select
				End Select
				EnterpriseCommon.Diagnostics.Diag.Fail("invalid field name is passed to the property")
				Return Nothing
			End Get
		End Property

		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

			' populate Vendor-related field in the supplied Datarow from the Vendor table.

			' build args for FillFields call
			Dim args As New FilterSet
			args("CompanyID") = row("CompanyID")
			args("DivisionID") = row("DivisionID")
			args("DepartmentID") = row("DepartmentID")
			args("VendorID") = row(m_VendorFieldName)

			' ReturnHeader always sends VendorAddress False and never reads ShipToWarehouse. Other
			' tables send True unless ShipToWarehouse is set and true; a null counts as false.
			If (row.Table.TableName = "ReturnHeader") Then
				args("VendorAddress") = False
			Else
				If (Convert.IsDBNull(row("ShipToWarehouse")) OrElse Not CBool(row("ShipToWarehouse"))) Then
					args("VendorAddress") = True
				Else
					args("VendorAddress") = False
				End If
			End If

			' fill the fields and re-set the dependent variables
			Dim ds As DataSet = BusinessObject.DataPump.ExecuteStoredProcReturningDataSet("enterprise.Vendor_PopulateVendorInfo", Nothing, Nothing, args, Nothing, Nothing, True)
			' With no result set or no rows, the row is left unchanged and nothing is cascaded.
			If (Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0) Then
				Dim retRow As DataRow = ds.Tables(0).Rows(0)
				row("TermsID") = retRow("TermsID")
				row("CurrencyID") = retRow("CurrencyID")
				row("DiscountPers") = retRow("DiscountPers")
				row("TaxGroupID") = retRow("TaxGroupID")
				row("WarehouseID") = retRow("WarehouseID")
				row("TaxExemptID") = retRow("TaxExemptID")
				row("ShipMethodID") = retRow("ShipMethodID")

				row("ShippingName") = retRow("ShippingName")
				row("ShippingAddress1") = retRow("ShippingAddress1")

				row("ShippingAddress2") = retRow("ShippingAddress2")
				row("ShippingAddress3") = retRow("ShippingAddress3")
				row("ShippingCity") = retRow("ShippingCity")
				row("ShippingState") = retRow("ShippingState")
				row("ShippingZip") = retRow("ShippingZip")
				Dim dueDate As Date
				' populate duedate with transaction date + net days
				Dim purchaseDate As Date
				' If the stored date cannot be converted, for example when it is DBNull, CDate
				' throws. The current time is then used and written back into the row.
				Try
					purchaseDate = CDate(row(ObjectSpecificFieldName("TransactionDate")))
				Catch
					purchaseDate = Date.Now
					row(ObjectSpecificFieldName("TransactionDate")) = purchaseDate
				End Try

				' The due date is the transaction date plus the vendor's NetDays. For example, 1
				' March with NetDays 30 gives 31 March.
				dueDate = purchaseDate.AddDays(CInt(retRow("NetDays")))
				row(ObjectSpecificFieldName("TransactionDueDate")) = dueDate

				' cascade the row change to populate other entries
				BusinessObject.DataEventManager.Cascade(row, "TermsID")
				BusinessObject.DataEventManager.Cascade(row, "CurrencyID")

				BusinessObject.DataEventManager.Cascade(row, "DiscountPers")
				BusinessObject.DataEventManager.Cascade(row, "TaxGroupID")
				BusinessObject.DataEventManager.Cascade(row, "WarehouseID")
				BusinessObject.DataEventManager.Cascade(row, "TaxExemptID")
				BusinessObject.DataEventManager.Cascade(row, "ShipMethodID")
				BusinessObject.DataEventManager.Cascade(row, "ShippingName")
				BusinessObject.DataEventManager.Cascade(row, "ShippingAddress1")

				BusinessObject.DataEventManager.Cascade(row, "ShippingAddress2")
				BusinessObject.DataEventManager.Cascade(row, "ShippingAddress3")
				BusinessObject.DataEventManager.Cascade(row, "ShippingCity")
				BusinessObject.DataEventManager.Cascade(row, "ShippingState")
				BusinessObject.DataEventManager.Cascade(row, "ShippingZip")
				BusinessObject.DataEventManager.Cascade(row, ObjectSpecificFieldName("TransactionDate"))
				BusinessObject.DataEventManager.Cascade(row, ObjectSpecificFieldName("TransactionDueDate"))

			End If

		End Sub

	End Class

	<FieldHandlerAttribute("Warehouse")> _
	Public Class WarehouseFieldHandler
		Inherits FieldHandler

		''' <summary>
		''' These column names are the defaults. The properties below let one handler class serve
		''' rows that use other names.
		''' </summary>
		Private m_WarehouseField As String = "WarehouseID"
		Private m_WarehouseBinField As String = "WarehouseBinID"

		''' <summary>
		''' gets or sets the Warehouse field name in the data in DataRow
		''' </summary>
		Public Property WarehouseField() As String
			Get
				Return Me.m_WarehouseField
			End Get
			Set(ByVal Value As String)
				Me.m_WarehouseField = Value
			End Set
		End Property

		''' <summary>
		''' gets or sets the WarehouseBin field name in the data in DataRow
		''' </summary>
		Public Property WarehouseBinField() As String
			Get
				Return Me.m_WarehouseBinField
			End Get
			Set(ByVal Value As String)
				Me.m_WarehouseBinField = Value
			End Set
		End Property

		''' <summary>
		''' Only the bin column is touched. Nothing is cascaded here, and oldValue is not used.
		''' </summary>
		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)


			' for moment, just set the WarehouseBinID to null, to trigger its own lookup

			row(m_WarehouseBinField) = DBNull.Value

		End Sub

		''' <summary>
		''' The watched column follows WarehouseField, so changing that property also changes which
		''' column triggers this handler.
		''' </summary>
		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {m_WarehouseField}
			End Get
		End Property

	End Class

	<FieldHandlerAttribute("WarehousePopulate")> _
	Public Class WarehousePopulateHandler
		Inherits FieldHandler

		''' <summary>
		''' populate Warehouse-related field in the supplied Datarow from 
		''' the Warehouse table.
		''' </summary>
		Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

			Dim results() As DataRow

			' As in the vendor handler, a null ShipToWarehouse counts as false.
			Dim shipToWarehouse As Boolean = Not Convert.IsDBNull(row("ShipToWarehouse")) AndAlso CBool(row("ShipToWarehouse"))

			If shipToWarehouse Then
				' Each value is wrapped in single quotes with embedded quotes doubled, as
				' DataTable.Select syntax requires; O'Neil becomes 'O''Neil'. The Warehouses table
				' is taken from the row's own DataSet.
				Dim filterExpression As String = "CompanyID='" & row("CompanyID").ToString.Replace("'", "''") & "' and DivisionID='" & row("DivisionID").ToString.Replace("'", "''") & "' and DepartmentID='" & row("DepartmentID").ToString.Replace("'", "''") & "' and WarehouseID='" & row("WarehouseID").ToString.Replace("'", "''") & "'"
				results = row.Table.DataSet.Tables("Warehouses").Select(filterExpression)

				' With no match, the shipping fields keep their values; with several matches, only
				' the first is used. Unlike the vendor handler, nothing is cascaded afterwards.
				If results.Length > 0 Then
					Dim retRow As DataRow = results(0)

					' store the new values within the row
					row("ShippingName") = retRow("WarehouseName")
					row("ShippingAddress1") = retRow("WarehouseAddress1")
					row("ShippingAddress2") = retRow("WarehouseAddress2")
					row("ShippingAddress3") = retRow("WarehouseAddress3")
					row("ShippingCity") = retRow("WarehouseCity")
					row("ShippingState") = retRow("WarehouseState")
					row("ShippingZip") = retRow("WarehouseZip")

				End If
			End If
		End Sub

		''' <summary>
		''' This handler always watches WarehouseID, unlike WarehouseFieldHandler, whose watched
		''' column can be set.
		''' </summary>
		Public Overrides ReadOnly Property FieldNames() As String()
			Get
				Return New String() {"WarehouseID"}
			End Get
		End Property
	End Class
End Namespace
