' Stand-in for the product's server: its stored procedures. The real ones live in the product's
' database; here each is a VB method that the data pump finds by name.
'
' How to add a procedure:
'   1. Put a file Procedures/<Area>.vb in this project (any Public class, e.g. Public Class OrderProcedures).
'   2. Write a Public Shared Sub taking one ProcedureContext and mark it with the name the client calls:
'          <StoredProcedure("enterprise.Order_Post")>
'          Public Shared Sub Post(ByVal ctx As ProcedureContext)
'   3. Read the parameters from ctx.Input (names without "@"; the row key always comes, so ignore what you
'      do not need), write results into ctx.Output (seeded by the caller; every seeded name goes back under
'      its own name), put an error text into ctx.Message (the client throws it), and return a DataSet in
'      ctx.Result when the client reads one. Use ctx.Query / ctx.Execute (parameters @p0, @p1 ...); they
'      run in the call's transaction, which is committed when the procedure returns and rolled back when it
'      throws. ProcedureHelpers (below) gives the call's company key (KeyWhere, Key), IsTrue, the stock, SetFlag and Document.
' Nothing else has to change: procedures are found by reflection over this assembly.
Imports EnterpriseCommon.Core

Namespace Procedures
    ''' <summary>Names a stored procedure (case does not matter).</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class StoredProcedureAttribute
        Inherits Attribute

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    ''' <summary>What a procedure gets: its database transaction, parameters and results.</summary>
    Public Class ProcedureContext
        Public Property Connection As SqliteConnection
        Public Property Transaction As SqliteTransaction
        ''' <summary>The calling pump's session filters (CompanyID, DivisionID, DepartmentID).</summary>
        Public Property Session As FilterSet
        ''' <summary>The input parameters, names without "@".</summary>
        Public Property Input As New FilterSet
        ''' <summary>The output parameters as seeded by the caller, names without "@".</summary>
        Public Property Output As New FilterSet
        ''' <summary>An error message for the caller; Nothing or "" means success.</summary>
        Public Property Message As String
        ''' <summary>The client's DataSet, or Nothing.</summary>
        Public Property DataSet As DataSet
        ''' <summary>The DataSet returned to the caller.</summary>
        Public Property Result As DataSet

        Public Function Query(ByVal sql As String, ByVal ParamArray args() As Object) As DataTable
            Return EnterpriseServer.Core.Database.Query(Connection, Transaction, sql, args)
        End Function

        Public Function Execute(ByVal sql As String, ByVal ParamArray args() As Object) As Integer
            Return EnterpriseServer.Core.Database.Execute(Connection, Transaction, sql, args)
        End Function
    End Class

    ''' <summary>What the procedures share: the call's company key, flags, posting flags and stock.</summary>
    Friend Module ProcedureHelpers
        Friend Const KeyWhere As String = " WHERE CompanyID = @p0 AND DivisionID = @p1 AND DepartmentID = @p2"

        ''' <summary>@p0..@p2 = the company, division and department of the call, then more (@p3 ...).</summary>
        Friend Function Key(ByVal ctx As ProcedureContext, ByVal ParamArray more() As Object) As Object()
            Dim args As New List(Of Object)(New Object() {ctx.Input("CompanyID"), ctx.Input("DivisionID"), ctx.Input("DepartmentID")})
            args.AddRange(more)
            Return args.ToArray()
        End Function

        ''' <summary>A flag that is set: not Nothing, not NULL, and true.</summary>
        Friend Function IsTrue(ByVal value As Object) As Boolean
            Return value IsNot Nothing AndAlso Not IsDBNull(value) AndAlso Convert.ToBoolean(value)
        End Function

        ''' <summary>The quantity of the item on hand in the warehouse and bin (InventoryByWarehouse; none is 0).</summary>
        Friend Function Stock(ByVal ctx As ProcedureContext, ByVal item As Object, ByVal wh As Object, ByVal bin As Object) As Double
            Dim t As DataTable = ctx.Query("SELECT QtyOnHand FROM InventoryByWarehouse" & KeyWhere & " AND ItemID = @p3 AND WarehouseID = @p4 AND WarehouseBinID = @p5",
                                           Key(ctx, item, wh, bin))
            If t.Rows.Count = 0 OrElse IsDBNull(t.Rows(0)(0)) Then Return 0
            Return CDbl(t.Rows(0)(0))
        End Function

        ''' <summary>Adds qty (may be negative) to the stock of the item in the warehouse and bin.</summary>
        Friend Sub AddStock(ByVal ctx As ProcedureContext, ByVal item As Object, ByVal wh As Object, ByVal bin As Object, ByVal qty As Double)
            Dim args As Object() = Key(ctx, item, wh, bin, qty)
            If ctx.Execute("UPDATE InventoryByWarehouse SET QtyOnHand = COALESCE(QtyOnHand, 0) + @p6" & KeyWhere &
                           " AND ItemID = @p3 AND WarehouseID = @p4 AND WarehouseBinID = @p5", args) = 0 Then
                ctx.Execute("INSERT INTO InventoryByWarehouse (CompanyID, DivisionID, DepartmentID, ItemID, WarehouseID, WarehouseBinID, QtyOnHand)" &
                            " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", args)
            End If
        End Sub

        ''' <summary>
        ''' Sets a flag of the document the key names, refusing (message "&lt;Doc&gt; &lt;number&gt; &lt;refusal&gt;.")
        ''' when it already has that value, or when one of the blocking flags is set.
        ''' </summary>
        Friend Sub SetFlag(ByVal ctx As ProcedureContext, ByVal table As String, ByVal column As String, ByVal value As Boolean,
                            ByVal refusal As String, ByVal ParamArray blockers() As String)
            Dim doc As Document = Document.Find(ctx, table)
            If doc Is Nothing Then Return
            If IsTrue(doc.Row(column)) = value Then
                ctx.Message = doc.Label & " " & refusal & "."
                Return
            End If
            For Each blocker As String In blockers
                If IsTrue(doc.Row(blocker)) Then
                    ctx.Message = doc.Label & " is " & blocker.ToLowerInvariant() & " and cannot be unposted."
                    Return
                End If
            Next
            doc.Execute(ctx, "UPDATE [" & table & "] SET [" & column & "] = @p0", "", value)
        End Sub
    End Module

    ''' <summary>A document header found by the key columns of its table among the procedure's inputs.</summary>
    Friend Class Document
        Public Keys As List(Of String)
        Public Input As FilterSet
        Public Row As DataRow
        Public Label As String

        ''' <summary>The document, or Nothing with ctx.Message set when there is none.</summary>
        Public Shared Function Find(ByVal ctx As ProcedureContext, ByVal table As String) As Document
            Dim doc As New Document With {.Input = ctx.Input}
            doc.Keys = EnterpriseServer.Core.Database.KeyColumns(ctx.Connection, table)
            For Each k As String In doc.Keys
                If Not ctx.Input.ContainsKey(k) Then Throw New StoredProcedureException("incomplete key of " & table)
            Next
            doc.Label = table.Replace("Header", "") & " " & CStr(ctx.Input(doc.Keys(doc.Keys.Count - 1)))
            Dim args As New List(Of Object)
            Dim rows As DataTable = ctx.Query("SELECT * FROM [" & table & "]" & doc.Where(args), args.ToArray())
            If rows.Rows.Count = 0 Then
                ctx.Message = doc.Label & " does not exist."
                Return Nothing
            End If
            doc.Row = rows.Rows(0)
            Return doc
        End Function

        ''' <summary>" WHERE key = ..." (the key's values added to args), for the header or its lines.</summary>
        Public Function Where(ByVal args As List(Of Object)) As String
            Return EnterpriseServer.Core.Database.Where(Keys, args, Input)
        End Function

        ''' <summary>Runs sql &amp; Where &amp; tail; the values (@p0 ...) come before the key's.</summary>
        Public Sub Execute(ByVal ctx As ProcedureContext, ByVal sql As String, ByVal tail As String, ByVal ParamArray values() As Object)
            Dim args As New List(Of Object)(values)
            ctx.Execute(sql & Where(args) & tail, args.ToArray())
        End Sub
    End Class

    ''' <summary>Finds and runs the procedures marked with StoredProcedureAttribute.</summary>
    Public NotInheritable Class StoredProcedures
        Private Sub New()
        End Sub

        Private Shared s_Methods As Dictionary(Of String, MethodInfo)

        Private Shared Function Find(ByVal name As String) As MethodInfo
            SyncLock GetType(StoredProcedures)
                If s_Methods Is Nothing Then
                    s_Methods = New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
                    For Each t As Type In GetType(StoredProcedures).Assembly.GetTypes()
                        For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                            Dim a As StoredProcedureAttribute = m.GetCustomAttribute(Of StoredProcedureAttribute)()
                            If a IsNot Nothing Then s_Methods(a.Name) = m
                        Next
                    Next
                End If
                Dim found As MethodInfo = Nothing
                s_Methods.TryGetValue(name, found)
                Return found
            End SyncLock
        End Function

        Public Shared Function Run(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef outputArgs As FilterSet, ByVal dataSet As DataSet, ByVal session As FilterSet) As DataSet
            Dim method As MethodInfo = Find(name)
            If method Is Nothing Then Throw New StoredProcedureException("unknown stored procedure: " & name)
            Dim ctx As New ProcedureContext With {.Session = session, .DataSet = dataSet}
            If args IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In args
                    ctx.Input(kv.Key.TrimStart("@"c)) = kv.Value
                Next
            End If
            If outputArgs IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, Object) In outputArgs
                    ctx.Output(kv.Key.TrimStart("@"c)) = kv.Value
                Next
            End If
            Using cn As SqliteConnection = EnterpriseServer.Core.Database.Open(), tx As SqliteTransaction = cn.BeginTransaction()
                ctx.Connection = cn
                ctx.Transaction = tx
                Try
                    method.Invoke(Nothing, New Object() {ctx})
                Catch ex As TargetInvocationException
                    ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
                tx.Commit()
            End Using
            messageParamOut = ctx.Message
            If outputArgs IsNot Nothing Then
                For Each key As String In New List(Of String)(outputArgs.Keys)
                    outputArgs(key) = ctx.Output(key.TrimStart("@"c))
                Next
                ' A message parameter that is also an output (e.g. "@PostingResult") carries the message too.
                Dim msgKey As String = (messageParamName & "").TrimStart("@"c)
                If ctx.Message IsNot Nothing AndAlso outputArgs.ContainsKey(msgKey) Then outputArgs(msgKey) = ctx.Message
            End If
            Return ctx.Result
        End Function
    End Class
End Namespace
