Imports System.Globalization

Namespace Util
    ''' <summary>Finding and adding rows of data views, and lenient number conversion.</summary>
    Public Class DataHelper
        ''' <summary>
        ''' The first row of the view whose columns equal every key (a value is converted to the
        ''' column's type first; Nothing matches DBNull). With mustExist, no match throws.
        ''' </summary>
        Public Shared Function FindRowView(ByVal view As DataView, ByVal keys As IDictionary, ByVal mustExist As Boolean) As DataRowView
            Dim wanted As New List(Of KeyValuePair(Of DataColumn, Object))
            For Each de As DictionaryEntry In keys
                Dim col As DataColumn = view.Table.Columns(CStr(de.Key))
                If col Is Nothing Then Throw New ArgumentException("no column " & CStr(de.Key) & " in table " & view.Table.TableName)
                wanted.Add(New KeyValuePair(Of DataColumn, Object)(col, ToColumnType(de.Value, col)))
            Next
            For Each rv As DataRowView In view
                Dim matches As Boolean = True
                For Each w As KeyValuePair(Of DataColumn, Object) In wanted
                    If Not Object.Equals(rv(w.Key.ColumnName), w.Value) Then
                        matches = False
                        Exit For
                    End If
                Next
                If matches Then Return rv
            Next
            If mustExist Then
                Dim pairs As New List(Of String)
                For Each w As KeyValuePair(Of DataColumn, Object) In wanted
                    pairs.Add(w.Key.ColumnName & "=" & Convert.ToString(w.Value))
                Next
                Throw New InvalidOperationException("no row in " & view.Table.TableName & " matches " & String.Join(", ", pairs))
            End If
            Return Nothing
        End Function

        Private Shared Function ToColumnType(ByVal value As Object, ByVal col As DataColumn) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            If col.DataType.IsInstanceOfType(value) Then Return value
            If col.DataType Is GetType(Guid) Then Return New Guid(value.ToString())
            Try
                Return Convert.ChangeType(value, col.DataType, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return Convert.ChangeType(value, col.DataType, CultureInfo.CurrentCulture)
            End Try
        End Function

        ''' <summary>The view's pending new row, or Nothing.</summary>
        Public Shared Function GetNewRowView(ByVal view As DataView) As DataRowView
            For i As Integer = view.Count - 1 To 0 Step -1
                If view(i).IsNew Then Return view(i)
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds a new row to a detail view. Its columns that link it to a master table get the
        ''' master row's values: the master of the rows already in the view, else the master
        ''' table's first visible row.
        ''' </summary>
        Public Shared Function NewDetailRowView(ByVal view As DataView) As DataRowView
            Dim sibling As DataRow = Nothing
            If view.Count > 0 Then sibling = view(0).Row
            Dim rv As DataRowView = view.AddNew()
            For Each rel As DataRelation In view.Table.ParentRelations
                Dim parent As DataRow = Nothing
                If sibling IsNot Nothing Then parent = sibling.GetParentRow(rel)
                If parent Is Nothing AndAlso rel.ParentTable.DefaultView.Count > 0 Then parent = rel.ParentTable.DefaultView(0).Row
                If parent Is Nothing Then Continue For
                For i As Integer = 0 To rel.ChildColumns.Length - 1
                    rv(rel.ChildColumns(i).ColumnName) = parent(rel.ParentColumns(i))
                Next
            Next
            Return rv
        End Function

        ''' <summary>True when the column links the table's rows to a master table.</summary>
        Public Shared Function IsLinkedKeyField(ByVal table As DataTable, ByVal field As String) As Boolean
            For Each rel As DataRelation In table.ParentRelations
                For Each c As DataColumn In rel.ChildColumns
                    If String.Equals(c.ColumnName, field, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>The value as a number; Nothing, DBNull or text that is not a number give the default.</summary>
        Public Shared Function ToDouble(ByVal value As Object, Optional ByVal defaultValue As Double = 0) As Double
            Dim d As Double
            If TryNumber(value, d) Then Return d
            Return defaultValue
        End Function

        Public Shared Function ToInt(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            Dim d As Double
            If TryNumber(value, d) AndAlso d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then Return CInt(d)
            Return defaultValue
        End Function

        Public Shared Function ToCurrency(ByVal value As Object, ByVal defaultValue As Decimal) As Decimal
            If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
            If TypeOf value Is Decimal Then Return CDec(value)
            Dim d As Double
            If TryNumber(value, d) Then Return CDec(d)
            Return defaultValue
        End Function

        Private Shared Function TryNumber(ByVal value As Object, ByRef result As Double) As Boolean
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            If TypeOf value Is String Then
                Return Double.TryParse(CStr(value), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, result) _
                    OrElse Double.TryParse(CStr(value), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, result)
            End If
            If TypeOf value Is IConvertible AndAlso Not TypeOf value Is Date Then
                Try
                    result = Convert.ToDouble(value, CultureInfo.InvariantCulture)
                    Return True
                Catch ex As InvalidCastException
                    Return False
                End Try
            End If
            Return False
        End Function
    End Class
End Namespace
