' Registered as "ApplyAmount", this handler reacts to AppliedAmount changes. It totals
' AppliedAmount across the changed table's default view, writes the total to Amount on the row's
' parent through the first parent relation, then cascades that change.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Handlers
Imports EnterpriseCommon.Diagnostics
Imports System.Data

Namespace Handlers

<FieldHandler("ApplyAmount")> _
Public Class ApplyAmountHandler
    Inherits FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"AppliedAmount"}
        End Get
    End Property

    ' use this to trap when individual row is updated...
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        Dim currentAmount As Double = 0
        ' Every row in the view must hold a number, because CDbl of DBNull throws. For example,
        ' 100 and 50 give 150.
        For Each childView As DataRowView In row.Table.DefaultView
            currentAmount += CDbl(childView("AppliedAmount"))
        Next

        ' does no checking
        Dim appliedRow As DataRow = row.GetParentRow(row.Table.ParentRelations(0))
        ' Amount is replaced by the total, not incremented.
        appliedRow("Amount") = currentAmount
        BusinessObject.DataEventManager.Cascade(appliedRow, "Amount")
    End Sub

End Class
End Namespace
