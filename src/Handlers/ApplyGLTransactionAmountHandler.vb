Imports EnterpriseClient.Core
Imports EnterpriseClient.Handlers
Imports EnterpriseCommon.Diagnostics
Imports System.Data

Namespace Handlers
''' <summary>
''' calculates GLTransactionAmount based on detail debit amounts
''' </summary>
''' <remarks></remarks>
<FieldHandler("ApplyGLTransactionAmount")> _
Public Class ApplyGLTransactionAmountHandler
    Inherits FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"GLDebitAmount", "GLCreditAmount"}
        End Get
    End Property

    ' use this to trap when individual row is updated...
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        ' Sums GLDebitAmount over every row visible in this table's default view. A null amount
        ' makes CDbl throw.
        Dim currentAmount As Double = 0
        For Each childView As DataRowView In row.Table.DefaultView
            currentAmount += CDbl(childView("GLDebitAmount"))
        Next

        ' does no checking
        Dim appliedRow As DataRow = row.GetParentRow(row.Table.ParentRelations(0))
        appliedRow("GLTransactionAmount") = currentAmount
        ' Cascade runs after the assignment, so it sees the new total.
        BusinessObject.DataEventManager.Cascade(appliedRow, "GLTransactionAmount")
    End Sub

End Class
End Namespace
