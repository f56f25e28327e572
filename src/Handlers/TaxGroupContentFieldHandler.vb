Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Handlers

<FieldHandlerAttribute("TaxGroupContent")>
Public Class TaxGroupContentFieldHandler
    Inherits FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"TaxGroupDetailID"}
        End Get
    End Property

    ''' <summary>
    ''' Keeps TotalPercent on this row and on the tax group consistent whenever TaxGroupDetailID
    ''' changes.
    ''' </summary>
    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        Dim GroupTable As System.Data.DataTable = BusinessObject.DataSet.Tables("TaxGroups")
        Dim ContentTable As System.Data.DataTable = BusinessObject.DataSet.Tables("TaxGroupContent")
        Dim DetailTable As System.Data.DataTable = BusinessObject.DataSet.Tables("TaxGroupDetail")
        Dim TotalPerc As Double
        Dim MyFilters As Dictionary(Of String, Object)
        Dim MyDetailRowView, MyRowView As DataRowView

        ' A null ID gives 0 percent, so this row adds nothing to the group total.
        If IsDBNull(row("TaxGroupDetailID")) Then
            row.Item("TotalPercent") = 0
        Else
            MyFilters = New Dictionary(Of String, Object)
            MyFilters("TaxGroupDetailID") = row.Item("TaxGroupDetailID")
            MyDetailRowView = DataHelper.FindRowView(DetailTable.DefaultView, MyFilters, False)

            ' If we can't find the tax group detail record based on the tax group key fields that
            ' we have in the current tax group detail block row, then default the totalpercent to 0.

            If MyDetailRowView Is Nothing OrElse IsDBNull(MyDetailRowView.Item("TaxGroupDetailID")) Then
                row.Item("TotalPercent") = 0
            Else
                row.Item("TotalPercent") = MyDetailRowView.Item("TotalPercent")
            End If
        End If

        ' Sum the total percents of all the content rows into the tax group's
        ' total percent, so the client stays in sync during local data manipulation.

        TotalPerc = 0
        ' Sums only the rows visible in the default view, so a filter on it limits the total.
        ' Nulls are skipped. For example, 5.5 and 2.25 give 7.75.
        For Each MyRowView In ContentTable.DefaultView

            If Not IsDBNull(MyRowView.Item("TotalPercent")) Then
                TotalPerc += CDbl(MyRowView.Item("TotalPercent"))
            End If
        Next

        ' Writes to the first row of the TaxGroups default view, which must hold at least one row.
        GroupTable.DefaultView(0).Item("TotalPercent") = TotalPerc


    End Sub



End Class
End Namespace
