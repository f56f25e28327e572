' Stand-in for the product's server: its database. The real server's database is not in this project;
' this one is a SQLite file, created on first use from the Sql/ folder shipped next to this DLL.

Namespace Core
    ''' <summary>
    ''' Opens the SQLite database. When the file (appSetting "ServerDatabasePath", relative to the app
    ''' base directory, default "enterprise.db") is missing it is created by running every
    ''' Sql/*.schema.sql, then every Sql/*.data.sql, each group in name order.
    ''' </summary>
    Public NotInheritable Class Database
        Private Sub New()
        End Sub

        Private Shared ReadOnly s_Lock As New Object
        Private Shared ReadOnly s_Columns As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly s_KeyColumns As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The folder of EnterpriseServer.dll, which holds Sql/ and Meta/.</summary>
        Public Shared ReadOnly Property HomeDirectory As String
            Get
                Return Path.GetDirectoryName(GetType(Database).Assembly.Location)
            End Get
        End Property

        Public Shared ReadOnly Property FilePath As String
            Get
                Dim p As String = ConfigurationManager.AppSettings("ServerDatabasePath")
                If String.IsNullOrEmpty(p) Then p = "enterprise.db"
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)
            End Get
        End Property

        Public Shared Function Open() As SqliteConnection
            Dim file As String = FilePath
            SyncLock s_Lock
                If Not IO.File.Exists(file) Then Create(file)
            End SyncLock
            Dim cn As New SqliteConnection("Data Source=" & file & ";Version=3")
            cn.Open()
            Return cn
        End Function

        Private Shared Sub Create(ByVal file As String)
            Dim tmp As String = file & ".new"
            If IO.File.Exists(tmp) Then IO.File.Delete(tmp)
            Using cn As New SqliteConnection("Data Source=" & tmp & ";Version=3")
                cn.Open()
                Using tx As SqliteTransaction = cn.BeginTransaction()
                    For Each pattern As String In {"*.schema.sql", "*.data.sql"}
                        Dim files As String() = Directory.GetFiles(Path.Combine(HomeDirectory, "Sql"), pattern)
                        Array.Sort(files, StringComparer.Ordinal)
                        For Each f As String In files
                            Using cmd As New SqliteCommand(IO.File.ReadAllText(f), cn, tx)
                                cmd.ExecuteNonQuery()
                            End Using
                        Next
                    Next
                    tx.Commit()
                End Using
            End Using
            IO.File.Move(tmp, file)
        End Sub

        ''' <summary>A command whose parameters @p0, @p1 ... take args in order (Nothing becomes NULL).</summary>
        Public Shared Function NewCommand(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal ParamArray args() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, cn, tx)
            For i As Integer = 0 To args.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, IIf(args(i) Is Nothing, DBNull.Value, args(i)))
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The rows a query reads. A column of no declared type (a sum, an expression) holds each value as
        ''' SQLite gives it, so that a whole first value (stored as INTEGER) does not cut the decimals of the others.
        ''' </summary>
        Public Shared Function Query(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Using cmd As SqliteCommand = NewCommand(cn, tx, sql, args), r As SqliteDataReader = cmd.ExecuteReader()
                Dim dt As New DataTable
                For i As Integer = 0 To r.FieldCount - 1
                    dt.Columns.Add(r.GetName(i), IIf(r.GetDataTypeName(i) = "", GetType(Object), r.GetFieldType(i)))
                Next
                dt.Load(r)
                Return dt
            End Using
        End Function

        Public Shared Function Execute(ByVal cn As SqliteConnection, ByVal tx As SqliteTransaction, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Using cmd As SqliteCommand = NewCommand(cn, tx, sql, args)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>The column names of a database table, in table order (empty if there is no such table).</summary>
        Public Shared Function Columns(ByVal cn As SqliteConnection, ByVal table As String) As List(Of String)
            Return TableColumns(s_Columns, cn, table, "", "cid")
        End Function

        ''' <summary>The primary key columns of a database table, in key order.</summary>
        Public Shared Function KeyColumns(ByVal cn As SqliteConnection, ByVal table As String) As List(Of String)
            Return TableColumns(s_KeyColumns, cn, table, "pk > 0", "pk")
        End Function

        ''' <summary>The names in the table's PRAGMA table_info rows that pass filter, in sort order; cached when not empty.</summary>
        Private Shared Function TableColumns(ByVal cache As Dictionary(Of String, List(Of String)), ByVal cn As SqliteConnection, ByVal table As String, ByVal filter As String, ByVal sort As String) As List(Of String)
            SyncLock cache
                Dim cols As List(Of String) = Nothing
                If cache.TryGetValue(table, cols) Then Return cols
                cols = New List(Of String)
                For Each r As DataRow In Query(cn, Nothing, "PRAGMA table_info([" & table & "])").Select(filter, sort)
                    cols.Add(CStr(r("name")))
                Next
                If cols.Count > 0 Then cache(table) = cols
                Return cols
            End SyncLock
        End Function

        ''' <summary>Adds the rows a command reads to a table, matching columns by name, and accepts them.</summary>
        Public Shared Sub LoadRows(ByVal cmd As SqliteCommand, ByVal table As DataTable)
            Using r As SqliteDataReader = cmd.ExecuteReader()
                While r.Read()
                    ' LoadDataRow, like a data adapter's fill, raises no column-change events: loading queues no field handler.
                    Dim values(table.Columns.Count - 1) As Object
                    For i As Integer = 0 To r.FieldCount - 1
                        Dim col As DataColumn = table.Columns(r.GetName(i))
                        If col IsNot Nothing Then values(col.Ordinal) = r.GetValue(i)
                    Next
                    table.LoadDataRow(values, True)
                End While
            End Using
        End Sub

        ''' <summary>
        ''' " WHERE [a] = @pN AND [b] IS NULL ..." for the filters naming columns of the table (others are
        ''' skipped); the values are added to args. Empty when no filter applies.
        ''' </summary>
        Public Shared Function Where(ByVal columns As ICollection(Of String), ByVal args As List(Of Object), ByVal ParamArray filterSets() As IDictionary(Of String, Object)) As String
            Dim parts As New List(Of String)
            For Each fs As IDictionary(Of String, Object) In filterSets
                If fs Is Nothing Then Continue For
                For Each kv As KeyValuePair(Of String, Object) In fs
                    Dim name As String = Nothing
                    For Each c As String In columns
                        If String.Equals(c, kv.Key, StringComparison.OrdinalIgnoreCase) Then
                            name = c
                            Exit For
                        End If
                    Next
                    If name Is Nothing Then Continue For
                    If kv.Value Is Nothing OrElse IsDBNull(kv.Value) Then
                        parts.Add("[" & name & "] IS NULL")
                    Else
                        parts.Add("[" & name & "] = @p" & args.Count)
                        args.Add(kv.Value)
                    End If
                Next
            Next
            If parts.Count = 0 Then Return ""
            Return " WHERE " & String.Join(" AND ", parts)
        End Function
    End Class
End Namespace
