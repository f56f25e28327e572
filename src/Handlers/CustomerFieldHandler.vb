' Fills order-like header rows from a customer's stored defaults when the customer column is set.
' Handle queries the customer info stored procedure and copies currency, warehouse, tax, shipping
' method, terms and shipping address values. Where the columns exist it also copies ship-to,
' employee and discount values. It derives the due date from the transaction date plus the
' customer's net days, then cascades every copied column. ObjectSpecificFieldName supplies the
' actual date column names for the header table currently loaded.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics

Namespace Handlers

    ''' <summary>
    ''' handles customer selection
    ''' </summary>
    ''' <remarks>
    ''' <b>CHANGE HISTORY</b><ol>
    ''' <li>extended to read customer info and cascade this changes down into the rows</li>
    ''' </ol>
    ''' </remarks>
    <FieldHandler("Customer")> Public Class CustomerFieldHandler
        Inherits FieldHandler

        ''' <summary>
        ''' Defaults to CustomerID. Changing it also changes the single name FieldNames reports and
        ''' the column Handle reads, while the procedure's filter key stays CustomerID.
        ''' </summary>
        Private m_CustomerFieldName As String = "CustomerID"

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {m_CustomerFieldName}
            End Get
        End Property

        Public Property CustomerFieldName() As String
            Get
                Return m_CustomerFieldName
            End Get
            Set(ByVal Value As String)
                m_CustomerFieldName = Value
            End Set
        End Property

        ''' <summary>
        ''' Concession for the stored proc output field model that does not respect table generic. 
        ''' This property translates output parameter field names from table-specific 
        ''' (e.g. on invoice: InvoiceDate, etc) vs generic (TransactionDate, etc)
        ''' </summary>
        ''' <value>FieldName is the field being requested in a generic form, function
        ''' returns the object (or table) specific fieldname for that variable
        ''' </value>
        Private ReadOnly Property ObjectSpecificFieldName(ByVal FieldName As String) As String
            Get
                ' The choice depends on the name of the first table in the business object's
                ' DataSet; OrderHeader and ContractsHeader share the Order date columns.
                Select Case BusinessObject.DataSet.Tables(0).TableName
                    Case "OrderHeader", "ContractsHeader"
                        Select Case FieldName
                            Case "TransactionDate" : Return "OrderDate"
                            Case "TransactionDueDate" : Return "OrderDueDate"
                        End Select
                    Case "InvoiceHeader"
                        Select Case FieldName
                            Case "TransactionDate" : Return "InvoiceDate"
                            Case "TransactionDueDate" : Return "InvoiceDueDate"
                        End Select
                    Case "RMAHeader"
                        Select Case FieldName
                            Case "TransactionDate" : Return "PurchaseDate"
                            Case "TransactionDueDate" : Return "PurchaseDueDate"
                        End Select
                End Select
                ' Reached for any other table or requested name; it reports a failure through
                ' Diag.Fail and returns Nothing.
                Diag.Fail("invalid field name is passed to the property")
                Return Nothing
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
            ' A null customer ends the call before any database work and leaves the row as it is.
            If row(m_CustomerFieldName) Is DBNull.Value Then Exit Sub
            Dim filters As New FilterSet()
            filters("CompanyID") = row("CompanyID")
            filters("DivisionID") = row("DivisionID")
            filters("DepartmentID") = row("DepartmentID")
            filters("CustomerID") = row(m_CustomerFieldName)

            Diag.Dbg("*** CustomerID = '{0}'", filters("CustomerID"))

            ' The row's company, division and department scope the lookup together with the
            ' customer key.
            Dim CustomerInfo As DataSet = BusinessObject.DataPump.ExecuteStoredProcReturningDataSet("enterprise.Customer_PopulateCustomerInfo", Nothing, Nothing, filters, Nothing, Nothing, True)
            ' A missing or empty result leaves the row unchanged; only the first returned row is
            ' used.
            If Not CustomerInfo Is Nothing AndAlso CustomerInfo.Tables.Count > 0 AndAlso CustomerInfo.Tables(0).Rows.Count > 0 Then
                Dim customerRow As DataRow = CustomerInfo.Tables(0).Rows(0)
                ' These five columns and the shipping columns further down are written
                ' unconditionally, so the row's table must contain all of them.
                row("CurrencyID") = customerRow("CurrencyID")
                row("WarehouseID") = customerRow("WarehouseID")
                row("TaxGroupID") = customerRow("TaxGroupID")
                row("ShipMethodID") = customerRow("ShipMethodID")
                row("TermsID") = customerRow("TermsID")

                Dim transactionDate As DateTime
                ' A transaction date that cannot be read as a date, such as a null, is replaced by
                ' the current time and written back to the row before the due date is computed.
                Try
                    transactionDate = CDate(row(ObjectSpecificFieldName("TransactionDate")))
                Catch
                    transactionDate = DateTime.Now
                    row(ObjectSpecificFieldName("TransactionDate")) = transactionDate
                End Try
                ' The due date is the transaction date moved by NetDays, so 30 net days gives a
                ' date 30 days after the transaction date.
                transactionDate = transactionDate.AddDays(CInt(customerRow("NetDays")))
                row(ObjectSpecificFieldName("TransactionDueDate")) = transactionDate
                ' These optional columns are copied only when the row's table has them. ShipToID
                ' and ShipForID come from differently named customer columns, and TaxExemptID
                ' takes TaxIDNo.
                If row.Table.Columns.Contains("ShipToID") Then
                    row("ShipToID") = customerRow("CustomerShipToID")
                End If
                If row.Table.Columns.Contains("ShipForID") Then
                    row("ShipForID") = customerRow("CustomerShipForID")
                End If

                If row.Table.Columns.Contains("EmployeeID") Then
                    row("EmployeeID") = customerRow("EmployeeID")
                End If
                If row.Table.Columns.Contains("TaxExemptID") Then
                    row("TaxExemptID") = customerRow("TaxIDNo")
                End If
                If row.Table.Columns.Contains("AllowanceDiscountPerc") Then
                    row("AllowanceDiscountPerc") = customerRow("AllowanceDiscountPerc")
                End If

                row("ShippingName") = customerRow("ShippingName")
                row("ShippingAddress1") = customerRow("ShippingAddress1")
                row("ShippingAddress2") = customerRow("ShippingAddress2")
                row("ShippingAddress3") = customerRow("ShippingAddress3")
                row("ShippingCity") = customerRow("ShippingCity")
                row("ShippingState") = customerRow("ShippingState")
                row("ShippingZip") = customerRow("ShippingZip")
                row("ShippingCountry") = customerRow("ShippingCountry")

                ' Cascades follow all assignments, so any reaction to one column sees the whole
                ' set of customer values already in place.
                BusinessObject.DataEventManager.Cascade(row, "CurrencyID")
                BusinessObject.DataEventManager.Cascade(row, "WarehouseID")
                BusinessObject.DataEventManager.Cascade(row, "TaxGroupID")
                BusinessObject.DataEventManager.Cascade(row, "ShipMethodID")
                BusinessObject.DataEventManager.Cascade(row, "TermsID")
                BusinessObject.DataEventManager.Cascade(row, ObjectSpecificFieldName("TransactionDate"))
                BusinessObject.DataEventManager.Cascade(row, ObjectSpecificFieldName("TransactionDueDate"))

                ' These names are cascaded whether or not the optional columns above were written.
                BusinessObject.DataEventManager.Cascade(row, "ShipToID")
                BusinessObject.DataEventManager.Cascade(row, "ShipForID")
                BusinessObject.DataEventManager.Cascade(row, "EmployeeID")
                BusinessObject.DataEventManager.Cascade(row, "TaxExemptID")
                BusinessObject.DataEventManager.Cascade(row, "AllowanceDiscountPerc")
                BusinessObject.DataEventManager.Cascade(row, "ShippingName")
                BusinessObject.DataEventManager.Cascade(row, "ShippingAddress1")
                BusinessObject.DataEventManager.Cascade(row, "ShippingAddress2")
                BusinessObject.DataEventManager.Cascade(row, "ShippingAddress3")
                BusinessObject.DataEventManager.Cascade(row, "ShippingCity")
                BusinessObject.DataEventManager.Cascade(row, "ShippingState")
                BusinessObject.DataEventManager.Cascade(row, "ShippingZip")
                BusinessObject.DataEventManager.Cascade(row, "ShippingCountry")
            End If
        End Sub

    End Class

End Namespace
