' Stand-in for the product's server: its system stored procedures (see StoredProcedures.vb for how to add
' procedures).
Namespace Procedures
    Public Class SystemProcedures
        ''' <summary>Runs the SQL text in CommandText as it is given.</summary>
        <StoredProcedure("enterprise.SysExec")>
        Public Shared Sub SysExec(ByVal ctx As ProcedureContext)
            ctx.Execute(CStr(ctx.Input("CommandText")))
        End Sub
    End Class
End Namespace
