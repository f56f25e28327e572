Imports EnterpriseCommon.Diagnostics
Imports System.Data

Namespace Views

    ''' <summary>
    ''' Provides the support for invalid lookup views.
    ''' </summary>
    Friend Class LookupViewWrapper

        ''' <summary>
        ''' Can not create instance of this class.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks whether the column value is Null in some rows.
        ''' </summary>
        ''' <param name="dataView">The table to process.</param>
        ''' <param name="columnName">Name of the column.</param>
        ''' <returns>Returns true if the column value is Null in some rows</returns>
        Private Shared Function LookForNull(ByVal dataView As DataView, ByVal columnName As String) As Boolean

            Dim dataRowView As DataRowView
            For Each dataRowView In dataView
                ' The scan stops at the first DBNull. An empty view yields False.
                If IsDBNull(dataRowView(columnName)) Then
                    Return True
                End If
            Next
            Return False

        End Function

        ''' <summary>
        ''' Checks if the lookup table is in the detail relationship with the master table.
        ''' </summary>
        ''' <param name="dataView">The <see cref="DataView"/> of the lookup table.</param>
        ''' <param name="masterView">The <see cref="DataView"/> of the master.</param>
        ''' <param name="lookupColumns">List of field names in the lookup tables.</param>
        ''' <param name="masterColumns">List of field names in the master table.</param>
        ''' <returns>Fixed lookup view.</returns>
        Public Shared Function Wrap(ByVal dataView As DataView, _
            ByVal masterView As DataView, _
            ByVal lookupColumns As String(), ByVal masterColumns As String()) _
            As IEnumerable

            ' The block checks if the lookup table is in the detail relationship with 
            ' the master table. 

            Diag.Assert(lookupColumns.Length = masterColumns.Length, "lookupColumns.Length = masterColumns.Length")

            ' Clone copies the schema without rows. The primary key is removed so that placeholder
            ' rows with null or repeated key values can be added.
            Dim table As DataTable = dataView.Table.Clone()
            table.PrimaryKey = New DataColumn() {}

            ' Enabling DBNull values.
            Dim column As DataColumn
            For Each column In table.Columns
                ' Every column accepts DBNull and defaults to it, so NewRow yields an all-null
                ' row.
                column.AllowDBNull = True
                column.DefaultValue = DBNull.Value
            Next

            ' Disabling constraints to prevent auto deleting.
            table.Constraints.Clear()

            ' Copying columns.
            For Each sourceRowView As DataRowView In dataView
                Dim destinationRow As DataRow = table.NewRow()
                Dim destColumn As DataColumn
                For Each destColumn In table.Columns
                    ' Rows are copied in the source view's order, so its current sort and filter
                    ' carry over.
                    destinationRow(destColumn) = sourceRowView(destColumn.ColumnName)
                Next
                table.Rows.Add(destinationRow)
            Next

            ' Add rows missing in the Master table.
            Dim counter As Integer = 0
            ' Without a master view or relation columns, no placeholder rows are added.
            If masterView IsNot Nothing AndAlso _
               masterColumns.Length <> 0 Then

                For Each masterRowView As DataRowView In masterView

                    Dim row As New Dictionary(Of String, Object)
                    For i As Integer = 0 To masterColumns.Length - 1
                        Dim masterColumn As String = masterColumns(i)
                        Dim lookupColumn As String = lookupColumns(i)
                        Diag.Dbg("master col is {0}, lookup col is {1}", masterColumn, lookupColumn)
                        Dim value As Object = masterRowView(masterColumn)
                        ' When several master columns feed one lookup column, the last master
                        ' column wins.
                        If row.ContainsKey(lookupColumn) Then
                            ' Several master columns map to the same lookup column;
                            ' the later value overrides the older one.
                            Diag.Dbg("column {0}: overriding older value {1} with {2}", _
                                masterColumn, row(lookupColumn), value)
                            row(lookupColumn) = value
                        Else
                            Diag.Dbg("column {0}: value is {1}", masterColumn, value)
                            row.Add(lookupColumn, value)
                        End If
                    Next

                    ' A placeholder is added only when no copied or added row matches all lookup
                    ' column values of this master row.
                    If EnterpriseCommon.Util.DataHelper.FindRowView(table.DefaultView, row, False) Is Nothing Then

                        ' The placeholder fills only the lookup columns; every other column stays
                        ' DBNull.
                        Dim emptyRow As DataRow = table.NewRow()
                        For Each columnName As String In lookupColumns
                            emptyRow(columnName) = row(columnName)
                        Next
                        Diag.Dbg("master row is NOT ok: {0}", masterRowView.Row)
                        Diag.Dbg("adding row: {0}", emptyRow)
                        ' Placeholders are inserted at a running position, so they come first in
                        ' master-view order, ahead of the copied rows. Example: two missing values
                        ' go to positions 0 and 1.
                        table.Rows.InsertAt(emptyRow, counter)
                        counter += 1
                    Else
                        Diag.Dbg("master row is ok: {0}", masterRowView.Row)
                    End If

                Next

            End If

            ' Checking whether the table has any row whose lookup columns are equal to null.

            If Not LookForNull(table.DefaultView, lookupColumns(lookupColumns.Length - 1)) Then
                ' Only the last lookup column is checked. When no row is null there, an all-null
                ' row is placed at position 0 so an empty value still has a matching entry. This
                ' index needs at least one lookup column.
                Diag.Dbg("no null for column {0}", lookupColumns(lookupColumns.Length - 1))
                'There are no such rows, so we need to add one.
                table.Rows.InsertAt(table.NewRow(), 0)
            End If

            ' The copy's default view is returned. It has no sort of its own, so the row order is
            ' the insertion order built above.
            Return table.DefaultView

        End Function

    End Class

End Namespace
