Imports System.Globalization

Namespace Core
    ''' <summary>
    ''' Column name to value: the filters and stored-procedure parameters of a business object.
    ''' Two sets are equal when they hold the same names with equal values.
    ''' </summary>
    <Serializable()> _
    Public Class FilterSet
        Inherits Dictionary(Of String, Object)

        Public Sub New()
        End Sub

        ''' <summary>A missing name gives Nothing; setting adds or replaces.</summary>
        Default Public Shadows Property Item(ByVal key As String) As Object
            Get
                Dim v As Object = Nothing
                TryGetValue(key, v)
                Return v
            End Get
            Set(ByVal value As Object)
                MyBase.Item(key) = value
            End Set
        End Property

        ''' <summary>An independent copy (the values themselves are shared).</summary>
        Public Function Clone() As FilterSet
            Dim fs As New FilterSet
            For Each kv As KeyValuePair(Of String, Object) In Me
                fs.Add(kv.Key, kv.Value)
            Next
            Return fs
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As FilterSet = TryCast(obj, FilterSet)
            If other Is Nothing OrElse other.Count <> Count Then Return False
            For Each kv As KeyValuePair(Of String, Object) In Me
                Dim v As Object = Nothing
                If Not other.TryGetValue(kv.Key, v) Then Return False
                If Not Object.Equals(kv.Value, v) Then Return False
            Next
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim h As Integer = 0
            For Each kv As KeyValuePair(Of String, Object) In Me
                ' Order-independent, like the comparison; shifts and Xor cannot overflow.
                Dim vh As Integer = 0
                If kv.Value IsNot Nothing Then vh = kv.Value.GetHashCode()
                h = h Xor ((kv.Key.GetHashCode() << 7) Xor vh)
            Next
            Return h
        End Function

        ''' <summary>The row's primary-key columns with the row's values, DBNull included.</summary>
        Public Shared Function CreateFromPrimaryKey(ByVal row As DataRow) As FilterSet
            Dim fs As New FilterSet
            For Each col As DataColumn In row.Table.PrimaryKey
                fs.Add(col.ColumnName, KeyValue(row, col))
            Next
            Return fs
        End Function

        ''' <summary>The primary key as stored-procedure parameters: plain names, without "@".</summary>
        Public Shared Function CreateFromPrimaryKeyForSP(ByVal row As DataRow) As FilterSet
            Return CreateFromPrimaryKey(row)
        End Function

        ' A deleted row has no current version; its original values are its key.
        Private Shared Function KeyValue(ByVal row As DataRow, ByVal col As DataColumn) As Object
            If row.RowState = DataRowState.Deleted Then Return row(col, DataRowVersion.Original)
            Return row(col)
        End Function

        ''' <summary>
        ''' "[A] = 'x' AND [B] IS NULL AND [C] = 5": valid both as a DataTable.Select filter and
        ''' as an SQL WHERE clause. An empty set gives "".
        ''' </summary>
        Public Function ToSqlFilter() As String
            Dim parts As New List(Of String)
            For Each kv As KeyValuePair(Of String, Object) In Me
                Dim col As String = "[" & kv.Key & "]"
                If kv.Value Is Nothing OrElse IsDBNull(kv.Value) Then
                    parts.Add(col & " IS NULL")
                Else
                    parts.Add(col & " = " & SqlLiteral(kv.Value))
                End If
            Next
            Return String.Join(" AND ", parts)
        End Function

        ''' <summary>A constant written so that both DataTable expressions and SQL accept it.</summary>
        Public Shared Function SqlLiteral(ByVal value As Object) As String
            Select Case Type.GetTypeCode(value.GetType())
                Case TypeCode.Boolean
                    Return IIf(CBool(value), "true", "false").ToString()
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, _
                     TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return Convert.ToString(value, CultureInfo.InvariantCulture)
                Case TypeCode.DateTime
                    Return "'" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                Case Else
                    Return "'" & Convert.ToString(value, CultureInfo.InvariantCulture).Replace("'", "''") & "'"
            End Select
        End Function

        Private Const NothingType As String = "null"

        ''' <summary>
        ''' The wire form: one row {name, type name, value in invariant text} per entry. Nothing
        ''' has the type "null"; DBNull has System.DBNull and no value.
        ''' </summary>
        Public Function ToJaggedArray() As String()()
            Dim rows As New List(Of String())
            For Each kv As KeyValuePair(Of String, Object) In Me
                Dim w As String() = ToWire(kv.Value)
                rows.Add(New String() {kv.Key, w(0), w(1)})
            Next
            Return rows.ToArray()
        End Function

        ''' <summary>One value as {type name, invariant text}, as ToJaggedArray sends it.</summary>
        Friend Shared Function ToWire(ByVal value As Object) As String()
            If value Is Nothing Then Return New String() {NothingType, Nothing}
            If IsDBNull(value) Then Return New String() {GetType(DBNull).FullName, Nothing}
            If TypeOf value Is Date Then Return New String() {GetType(Date).FullName, CDate(value).ToString("o", CultureInfo.InvariantCulture)}
            Return New String() {value.GetType().FullName, Convert.ToString(value, CultureInfo.InvariantCulture)}
        End Function

        ''' <summary>The inverse of ToJaggedArray; Nothing gives an empty set.</summary>
        Public Shared Function CreateFromJaggedArray(ByVal rows As String()()) As FilterSet
            Dim fs As New FilterSet
            If rows Is Nothing Then Return fs
            For Each r As String() In rows
                Dim typeName As String = Nothing
                Dim text As String = Nothing
                If r.Length > 1 Then typeName = r(1)
                If r.Length > 2 Then text = r(2)
                fs(r(0)) = ParseValue(typeName, text)
            Next
            Return fs
        End Function

        Friend Shared Function ParseValue(ByVal typeName As String, ByVal text As String) As Object
            If typeName Is Nothing OrElse typeName = NothingType Then Return Nothing
            Dim t As Type = Type.GetType(typeName, True)
            If t Is GetType(DBNull) Then Return DBNull.Value
            If t Is GetType(Date) Then Return Date.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)
            If t Is GetType(Guid) Then Return New Guid(text)
            If t Is GetType(TimeSpan) Then Return TimeSpan.Parse(text, CultureInfo.InvariantCulture)
            If t.IsEnum Then Return [Enum].Parse(t, text)
            Return Convert.ChangeType(text, t, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>"Name=Value&amp;Name=Value", each part URL-escaped: the key a page navigates to.</summary>
        Public Function ToCommandKey() As String
            Dim parts As New List(Of String)
            For Each kv As KeyValuePair(Of String, Object) In Me
                Dim text As String = ""
                If kv.Value IsNot Nothing AndAlso Not IsDBNull(kv.Value) Then text = Convert.ToString(kv.Value, CultureInfo.InvariantCulture)
                parts.Add(Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(text))
            Next
            Return String.Join("&", parts)
        End Function
    End Class
End Namespace
