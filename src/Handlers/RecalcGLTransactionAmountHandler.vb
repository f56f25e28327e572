Namespace Handlers

<Core.FieldHandlerAttribute("RecalcGLTransactionAmount")>
Public Class RecalcGLTransactionAmountHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"GLTransactionAmount"}
        End Get
    End Property

    ''' <summary>
    ''' Debit and credit both default to the same header amount. Existing detail rows are untouched;
    ''' only rows added afterwards pick up the new defaults.
    ''' </summary>
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Set the default value for the GLDebitAmount and GLCreditAmount
        ' columns of the detail table to be the same as the header table's
        ' transaction amount column.

        Dim table As DataTable = BusinessObject.DataSet.Tables(DetailTable)
        Dim value As Object = row("GLTransactionAmount")

        Dim column As DataColumn = table.Columns("GLDebitAmount")
        column.DefaultValue = value

        column = table.Columns("GLCreditAmount")
        column.DefaultValue = value
    End Sub

    Private m_DetailTable As String = "LedgerTransactionsDetail"

    ''' <summary>
    ''' The detail table named here must have both GLDebitAmount and GLCreditAmount columns.
    ''' </summary>
    Public Property DetailTable() As String
        Get
            Return m_DetailTable
        End Get
        Set(ByVal value As String)
            m_DetailTable = value
        End Set
    End Property
End Class

End Namespace
