Namespace Handlers

<Core.FieldHandlerAttribute("RecalcAmount")>
Public Class RecalcAmountHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"Amount"}
        End Get
    End Property

    ''' <summary>
    ''' Only the column default changes. Detail rows that already exist keep their AppliedAmount,
    ''' and rows added later start with the header Amount.
    ''' </summary>
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Set the default value for the AppliedAmount column of
        ' the detail table to be the same as the header table's
        ' amount column.

        Dim table As DataTable = BusinessObject.DataSet.Tables(DetailTable)
        Dim column As DataColumn = table.Columns("AppliedAmount")

        column.DefaultValue = row("Amount")
    End Sub

    Private m_DetailTable As String = "PaymentsDetail"

    ''' <summary>
    ''' The detail table must have an AppliedAmount column.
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
