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
'      throws.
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
                For Each key As String In outputArgs.Keys.ToList()
                    outputArgs(key) = ctx.Output(key.TrimStart("@"c))
                Next
                ' A message parameter that is also an output (e.g. "@PostingResult") carries the message too.
                Dim msgKey As String = If(messageParamName, "").TrimStart("@"c)
                If ctx.Message IsNot Nothing AndAlso outputArgs.ContainsKey(msgKey) Then outputArgs(msgKey) = ctx.Message
            End If
            Return ctx.Result
        End Function
    End Class
End Namespace
