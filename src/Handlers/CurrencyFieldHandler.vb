' Reacts to a CurrencyID change by setting the row's exchange rate from the CurrencyTypes table.
' It then rescales configured money columns on the header row and on every row of a detail table's
' default view. All conversion finishes before any cascade, so cascaded work sees every row
' already converted. The three properties are set from outside; when a field list or the table
' name is Nothing, that part is skipped.
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("Currency")> Public Class CurrencyFieldHandler
        Inherits FieldHandler

        ''' <summary>
        ''' Comma-separated column names, split on commas only with no trimming, so spaces around a
        ''' name become part of it and make the column lookup fail.
        ''' </summary>
        Private m_HeaderMonetaryFields As String
        Private m_DetailMonetaryFields As String
        ''' <summary>
        ''' Name of a table in the same DataSet as the header row; its DefaultView decides which
        ''' detail rows are converted.
        ''' </summary>
        Private m_DetailTable As String

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"CurrencyID"}
            End Get
        End Property

        Public Property HeaderMonetaryFields() As String
            Get
                Return m_HeaderMonetaryFields
            End Get
            Set(ByVal Value As String)
                m_HeaderMonetaryFields = Value
            End Set
        End Property

        Public Property DetailMonetaryFields() As String
            Get
                Return m_DetailMonetaryFields
            End Get
            Set(ByVal Value As String)
                m_DetailMonetaryFields = Value
            End Set
        End Property

        Public Property DetailTable() As String
            Get
                Return m_DetailTable
            End Get
            Set(ByVal Value As String)
                m_DetailTable = Value
            End Set
        End Property

        Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

            If IsDBNull(row("CurrencyID")) Then
                ' Clearing the currency blanks the rate and converts nothing.
                row("CurrencyExchangeRate") = DBNull.Value
            Else

                Dim tbl As DataTable = BusinessObject.DataSet.Tables("CurrencyTypes")
                Dim currRow, oldCurrRow As DataRow

                ' Rows.Find needs CurrencyTypes to have a primary key of company, division,
                ' department and currency, in that order; oldValue supplies the previous currency.
                oldCurrRow = tbl.Rows.Find(New Object() {row("CompanyID"), row("DivisionID"), row("DepartmentID"), oldValue})
                currRow = tbl.Rows.Find(New Object() {row("CompanyID"), row("DivisionID"), row("DepartmentID"), row("CurrencyID")})

                ' A currency missing from CurrencyTypes falls back to a rate of 1.0, so if one
                ' side is missing the values are rescaled by the other side's rate alone.
                Dim newExchangeRate As Double = 1.0
                Dim oldExchangeRate As Double = 1.0

                If Not oldCurrRow Is Nothing Then oldExchangeRate = Double.Parse(oldCurrRow("CurrencyExchangeRate").ToString())
                If Not currRow Is Nothing Then newExchangeRate = Double.Parse(currRow("CurrencyExchangeRate").ToString())

                row("CurrencyExchangeRate") = newExchangeRate

                'Change the header money values 
                If Not HeaderMonetaryFields Is Nothing Then
                    Dim money() As String = HeaderMonetaryFields.Split(","c)
                    For Each fieldname As String In money
                        If Not TypeOf (row(fieldname)) Is DBNull Then
                            Dim value As Double = Double.Parse(row(fieldname).ToString())
                            ' Example: 100 with an old rate of 1.5 and a new rate of 2.0 becomes
                            ' 100 * 1.5 / 2.0 = 75; null values stay null.
                            value = (value * oldExchangeRate) / newExchangeRate
                            row(fieldname) = value
                        End If
                    Next
                End If

                'Change the detail money values
                If Not DetailTable Is Nothing AndAlso Not DetailMonetaryFields Is Nothing Then
                    ' Every row visible in the detail table's default view is rescaled, not only
                    ' the children of this header row.
                    For Each drv As DataRowView In row.Table.DataSet.Tables(DetailTable).DefaultView
                        Dim money() As String = DetailMonetaryFields.Split(","c)
                        For Each fieldname As String In money
                            If Not TypeOf (drv(fieldname)) Is DBNull Then
                                Dim value As Double = Double.Parse(drv(fieldname).ToString())
                                value = (value * oldExchangeRate) / newExchangeRate
                                drv(fieldname) = value
                            End If
                        Next
                    Next
                End If

                'calculate if it's dirty
                If Not HeaderMonetaryFields Is Nothing Then
                    Dim money() As String = HeaderMonetaryFields.Split(","c)
                    For Each fieldname As String In money
                        If Not TypeOf (row(fieldname)) Is DBNull Then
                            ' Only non-null fields are cascaded, matching the ones rescaled above.
                            BusinessObject.DataEventManager.Cascade(row, fieldname)
                        End If
                    Next
                End If

                'calculate if it's dirty
                If Not DetailTable Is Nothing AndAlso Not DetailMonetaryFields Is Nothing Then
                    For Each drv As DataRowView In row.Table.DataSet.Tables(DetailTable).DefaultView
                        Dim money() As String = DetailMonetaryFields.Split(","c)
                        For Each fieldname As String In money
                            If Not TypeOf (drv(fieldname)) Is DBNull Then
                                BusinessObject.DataEventManager.Cascade(drv.Row, fieldname)
                            End If
                        Next
                    Next
                End If

            End If

        End Sub
    End Class

End Namespace
