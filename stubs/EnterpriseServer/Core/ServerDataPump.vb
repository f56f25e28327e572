' Stand-in for the product's server: the data pump of the direct accessor, which moves one business
' object's data between its DataSet and the database.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseServer.Procedures

Namespace Core
    ''' <summary>
    ''' Fill: the main table by SessionFilters AND FormFilters AND ExtraFilters (each a column = value
    ''' test; a filter naming no column of the table is skipped), then SearchExpr (a DataView RowFilter),
    ''' ordered by and paged by GetPositionInfo(main table) when it has a window; detail tables by the keys
    ''' of their parent rows; lookup tables whole, by the session key.
    ''' </summary>
    Public Class ServerDataPump
        Inherits DataPumpBase

        Private ReadOnly m_Info As ObjectInfo
        Private ReadOnly m_Type As DBTableType

        Public Sub New(ByVal info As ObjectInfo, ByVal type As DBTableType)
            m_Info = info
            m_Type = type
        End Sub

        Public Overrides ReadOnly Property Filters As FilterInfo()
            Get
                Return New FilterInfo() {}
            End Get
        End Property

        Private Function SqlName(ByVal table As String) As String
            Dim ti As TableInfo = m_Info.GetTableInfo(table)
            If ti Is Nothing OrElse ti.GetSqlName() Is Nothing Then Return table
            Return ti.GetSqlName()
        End Function

        Private Function IsLookup(ByVal table As DataTable) As Boolean
            Dim ti As TableInfo = m_Info.GetTableInfo(table.TableName)
            Return ti IsNot Nothing AndAlso ti.IsLookup
        End Function

#Region "Fill"

        Public Overrides Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing)
            Using cn As SqliteConnection = Database.Open()
                If lookupOnly Then
                    For Each dt As DataTable In dataSet.Tables
                        If IsLookup(dt) Then
                            dt.Clear()
                            FillTable(cn, dt)
                        End If
                    Next
                ElseIf tableToFill IsNot Nothing Then
                    dataSet.Tables(tableToFill).Clear()
                    FillTable(cn, dataSet.Tables(tableToFill))
                Else
                    dataSet.Clear()
                    For Each dt As DataTable In dataSet.Tables
                        FillTable(cn, dt)
                    Next
                End If
            End Using
        End Sub

        Private Sub FillTable(ByVal cn As SqliteConnection, ByVal dt As DataTable)
            Dim columns As List(Of String) = Database.Columns(cn, SqlName(dt.TableName))
            Dim sqlSelect As String = "SELECT * FROM [" & SqlName(dt.TableName) & "]"
            If dt Is dt.DataSet.Tables(0) Then
                FillMain(cn, dt, columns, sqlSelect)
            ElseIf IsLookup(dt) OrElse dt.ParentRelations.Count = 0 Then
                Dim args As New List(Of Object)
                Using cmd As SqliteCommand = Database.NewCommand(cn, Nothing, sqlSelect & Database.Where(columns, args, SessionFilters), args.ToArray())
                    Database.LoadRows(cmd, dt)
                End Using
            Else
                Dim rel As DataRelation = dt.ParentRelations(0)
                For Each parent As DataRow In rel.ParentTable.Rows
                    Dim key As New Dictionary(Of String, Object)
                    For i As Integer = 0 To rel.ParentColumns.Length - 1
                        key(rel.ChildColumns(i).ColumnName) = parent(rel.ParentColumns(i))
                    Next
                    Dim args As New List(Of Object)
                    Using cmd As SqliteCommand = Database.NewCommand(cn, Nothing, sqlSelect & Database.Where(columns, args, key), args.ToArray())
                        Database.LoadRows(cmd, dt)
                    End Using
                Next
            End If
        End Sub

        Private Sub FillMain(ByVal cn As SqliteConnection, ByVal dt As DataTable, ByVal columns As List(Of String), ByVal sqlSelect As String)
            Dim args As New List(Of Object)
            Dim all As DataTable = dt.Clone()
            Using cmd As SqliteCommand = Database.NewCommand(cn, Nothing, sqlSelect & Database.Where(columns, args, SessionFilters, FormFilters, ExtraFilters), args.ToArray())
                Database.LoadRows(cmd, all)
            End Using
            Dim pi As PositionInfo = GetPositionInfo(dt.TableName)
            Dim view As New DataView(all)
            If SearchExpr IsNot Nothing Then view.RowFilter = SearchExpr.ToString()
            SetSort(view, pi.OrderBy)
            pi.ApproxRecords = view.Count
            Dim first As Integer = 0, count As Integer = view.Count
            If pi.StartRecord >= 0 AndAlso pi.MaxRecords > 0 Then
                first = pi.StartRecord
                count = CInt(Math.Min(CLng(view.Count) - first, pi.MaxRecords))
            End If
            For i As Integer = first To first + count - 1
                dt.ImportRow(view(i).Row)
            Next
        End Sub

        ''' <summary>view.Sort = orderBy ("Col [ASC|DESC], ..." with every Col a column of the table), or an ArgumentException.</summary>
        Private Shared Sub SetSort(ByVal view As DataView, ByVal orderBy As String)
            If String.IsNullOrWhiteSpace(orderBy) Then Return
            Try
                view.Sort = orderBy
            Catch ex As IndexOutOfRangeException
                ' Mono's DataView names an unknown column, a wrong direction, extra words or an empty part this way.
                Throw New ArgumentException("invalid sort order: " & orderBy, ex)
            End Try
        End Sub

#End Region

#Region "Defaults"

        ''' <summary>
        ''' Column defaults of a new record: the session key, "DEFAULT" for document numbers, today for
        ''' date columns named ...Date, 0 for other numbers outside the key, False for booleans;
        ''' a detail column linked to a document number is "DEFAULT" as well.
        ''' </summary>
        Public Overrides Sub PopulateDefaultValues(ByVal dataSet As DataSet)
            For Each dt As DataTable In dataSet.Tables
                For Each col As DataColumn In dt.Columns
                    If SessionFilters IsNot Nothing AndAlso SessionFilters.ContainsKey(col.ColumnName) Then
                        col.DefaultValue = SessionFilters(col.ColumnName)
                    ElseIf DocNumberInfo.IsDocNumberColumn(col) Then
                        col.DefaultValue = "DEFAULT"
                    ElseIf col.DataType Is GetType(DateTime) AndAlso col.ColumnName.EndsWith("Date", StringComparison.OrdinalIgnoreCase) Then
                        col.DefaultValue = DateTime.Today
                    ElseIf col.DataType Is GetType(Boolean) Then
                        col.DefaultValue = False
                    ElseIf IsNumeric(col.DataType) AndAlso Not col.AutoIncrement AndAlso Array.IndexOf(dt.PrimaryKey, col) < 0 Then
                        col.DefaultValue = Convert.ChangeType(0, col.DataType, CultureInfo.InvariantCulture)
                    End If
                Next
            Next
            ' A detail's link to a new header's number is "DEFAULT" too.
            For Each rel As DataRelation In dataSet.Relations
                For i As Integer = 0 To rel.ParentColumns.Length - 1
                    If DocNumberInfo.IsDocNumberColumn(rel.ParentColumns(i)) Then rel.ChildColumns(i).DefaultValue = "DEFAULT"
                Next
            Next
        End Sub

        Private Shared Function IsNumeric(ByVal t As Type) As Boolean
            Return Array.IndexOf(New Type() {GetType(Decimal), GetType(Double), GetType(Single), GetType(Integer), GetType(Long), GetType(Short)}, t) >= 0
        End Function

#End Region

#Region "Update"

        ''' <summary>
        ''' Writes the changed rows: deletes first (with the rows of the object's detail tables under a
        ''' deleted row), then inserts and updates, parents before children. A document number "DEFAULT"
        ''' gets the next number of DocumentNumbers, in its row and in every changed row of the save.
        ''' Returns the saved rows as the server has them, not accepted, so that their original values
        ''' (the client's, "DEFAULT" included) find the client's rows in a Merge.
        ''' </summary>
        Public Overrides Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
            Dim work As DataSet = dataSet.GetChanges()
            If work Is Nothing Then Return Nothing
            work.EnforceConstraints = False
            Dim result As DataSet = work.Copy()
            result.EnforceConstraints = False
            result.AcceptChanges()
            Dim numbers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Using cn As SqliteConnection = Database.Open(), tx As SqliteTransaction = cn.BeginTransaction()
                For Each dt As DataTable In work.Tables
                    For Each row As DataRow In dt.Rows
                        If row.RowState <> DataRowState.Added Then Continue For
                        For Each col As DataColumn In dt.Columns
                            If DocNumberInfo.IsDocNumberColumn(col) AndAlso "DEFAULT".Equals(row(col)) AndAlso Not numbers.ContainsKey(col.ColumnName) Then
                                numbers(col.ColumnName) = NextNumber(cn, tx, SqlName(dt.TableName), col.ColumnName, row)
                            End If
                        Next
                    Next
                Next
                For i As Integer = work.Tables.Count - 1 To 0 Step -1
                    For Each row As DataRow In work.Tables(i).Rows
                        If row.RowState = DataRowState.Deleted Then Delete(cn, tx, row)
                    Next
                Next
                For Each dt As DataTable In work.Tables
                    Dim columns As List(Of String) = Database.Columns(cn, SqlName(dt.TableName))
                    For Each row As DataRow In dt.Rows
                        If row.RowState = DataRowState.Added OrElse row.RowState = DataRowState.Modified Then
                            SetNumbers(row, numbers)
                            Write(cn, tx, row, columns)
                        End If
                    Next
                Next
                For Each dt As DataTable In result.Tables
                    Dim sqlSelect As String = "SELECT * FROM [" & SqlName(dt.TableName) & "]"
                    For Each row As DataRow In dt.Rows
                        SetNumbers(row, numbers)
                        Dim args As New List(Of Object)
                        Dim saved As DataTable = Database.Query(cn, tx, sqlSelect & KeyWhere(row, DataRowVersion.Current, args), args.ToArray())
                        If saved.Rows.Count = 0 Then Continue For
                        For Each c As DataColumn In saved.Columns
                            If dt.Columns.Contains(c.ColumnName) AndAlso Not Object.Equals(row(c.ColumnName), saved.Rows(0)(c)) Then
                                row(c.ColumnName) = saved.Rows(0)(c)
                            End If
                        Next
                    Next
                Next
                tx.Commit()
            End Using
            If Not inPlace Then Return result
            dataSet.AcceptChanges()
            dataSet.Merge(result)
            dataSet.AcceptChanges()
            Return dataSet
        End Function

        Private Shared Sub SetNumbers(ByVal row As DataRow, ByVal numbers As Dictionary(Of String, String))
            For Each kv As KeyValuePair(Of String, String) In numbers
                If row.Table.Columns.Contains(kv.Key) AndAlso "DEFAULT".Equals(row(kv.Key)) Then row(kv.Key) = kv.Value
            Next
        End Sub

        ''' <summary>Takes the next number of the document table for the row's company, division and department.</summary>
        Private Shared Function NextNumber(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal table As String, ByVal column As String, ByVal row As DataRow) As String
            Dim where As String = " WHERE CompanyID = @p0 AND DivisionID = @p1 AND DepartmentID = @p2 AND TableName = @p3 AND ColumnName = @p4"
            Dim args As Object() = {row("CompanyID"), row("DivisionID"), row("DepartmentID"), table, column}
            Dim found As DataTable = Database.Query(cn, tx, "SELECT NextNumber FROM DocumentNumbers" & where, args)
            If found.Rows.Count = 0 Then Throw New InvalidOperationException("no document number counter for " & table & "." & column)
            Dim number As Long = Convert.ToInt64(found.Rows(0)(0))
            Database.Execute(cn, tx, "UPDATE DocumentNumbers SET NextNumber = NextNumber + 1" & where, args)
            Return number.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function KeyWhere(ByVal row As DataRow, ByVal version As DataRowVersion, ByVal args As List(Of Object)) As String
            Dim key As New Dictionary(Of String, Object)
            For Each c As DataColumn In row.Table.PrimaryKey
                key(c.ColumnName) = row(c, version)
            Next
            If key.Count = 0 Then Throw New InvalidOperationException("table without primary key: " & row.Table.TableName)
            Return Database.Where(key.Keys, args, key)
        End Function

        Private Sub Delete(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal row As DataRow)
            Dim table As String = row.Table.TableName
            Dim key As FilterSet = FilterSet.CreateFromPrimaryKey(row)
            If key.Count = 0 Then Throw New InvalidOperationException("table without primary key: " & table)
            ' The object's detail tables after this one that hold its whole key lose the rows under it.
            For i As Integer = m_Info.Tables.Length - 1 To 0 Step -1
                Dim ti As TableInfo = m_Info.Tables(i)
                If String.Equals(ti.Name, table, StringComparison.OrdinalIgnoreCase) Then Exit For
                If ti.IsLookup Then Continue For
                Dim detail As String = SqlName(ti.Name)
                Dim cols As List(Of String) = Database.Columns(cn, detail)
                Dim hasKey As Boolean = True
                For Each k As String In key.Keys
                    If Not HasColumn(cols, k) Then hasKey = False
                Next
                If hasKey Then
                    Dim a As New List(Of Object)
                    Database.Execute(cn, tx, "DELETE FROM [" & detail & "]" & Database.Where(cols, a, key), a.ToArray())
                End If
            Next
            Dim args As New List(Of Object)
            Database.Execute(cn, tx, "DELETE FROM [" & SqlName(table) & "]" & Database.Where(key.Keys, args, key), args.ToArray())
        End Sub

        Private Sub Write(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal row As DataRow, ByVal columns As List(Of String))
            Dim args As New List(Of Object)
            Dim names As New List(Of String)
            Dim params As New List(Of String)
            Dim sets As New List(Of String)
            For Each c As DataColumn In row.Table.Columns
                If HasColumn(columns, c.ColumnName) Then
                    names.Add("[" & c.ColumnName & "]")
                    params.Add("@p" & args.Count)
                    sets.Add("[" & c.ColumnName & "] = @p" & args.Count)
                    args.Add(row(c))
                End If
            Next
            Dim sql As String
            If row.RowState = DataRowState.Added Then
                sql = "INSERT INTO [" & SqlName(row.Table.TableName) & "] (" & String.Join(", ", names) &
                      ") VALUES (" & String.Join(", ", params) & ")"
            Else
                sql = "UPDATE [" & SqlName(row.Table.TableName) & "] SET " & String.Join(", ", sets) &
                      KeyWhere(row, DataRowVersion.Original, args)
            End If
            Database.Execute(cn, tx, sql, args.ToArray())
        End Sub

        ''' <summary>Whether the database columns name the column, in any case.</summary>
        Private Shared Function HasColumn(ByVal columns As List(Of String), ByVal name As String) As Boolean
            For Each c As String In columns
                If String.Equals(c, name, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

#End Region

#Region "Stored procedures"

        Public Overrides Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = Nothing) As DataSet
            Return StoredProcedures.Run(name, messageParamName, messageParamOut, args, output_args, dataSet, SessionFilters)
        End Function

        Public Overrides Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
            Return StoredProcedures.Run(name, messageParamName, messageParamOut, args, output_args, dataSet, SessionFilters)
        End Function

#End Region
    End Class
End Namespace
