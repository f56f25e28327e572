Namespace Diagnostics
    ''' <summary>
    ''' Logging and assertions, written through System.Diagnostics.Trace (quiet unless a listener
    ''' is configured). A failed Assert throws; Fail only reports, and its caller goes on.
    ''' </summary>
    Public Module Diag
        ''' <summary>Logs the calling method with its arguments.</summary>
        Public Sub Trace(ByVal ParamArray args() As Object)
            Dim m As Global.System.Reflection.MethodBase = New Global.System.Diagnostics.StackFrame(1).GetMethod()
            Dim name As String = "?"
            If m IsNot Nothing Then
                name = m.Name
                If m.DeclaringType IsNot Nothing Then name = m.DeclaringType.Name & "." & name
            End If
            Dim texts As New List(Of String)
            For Each a As Object In args
                texts.Add(Convert.ToString(a))
            Next
            Write("trace", name & "(" & String.Join(", ", texts) & ")")
        End Sub

        Public Sub Dbg(ByVal format As String, ByVal ParamArray args() As Object)
            Write("dbg", Fmt(format, args))
        End Sub

        ''' <summary>Throws InternalErrorException with the formatted message when condition is False.</summary>
        Public Sub Assert(ByVal condition As Boolean, ByVal format As String, ByVal ParamArray args() As Object)
            If condition Then Return
            Dim msg As String = "Assertion failed: " & Fmt(format, args)
            Write("assert", msg)
            Throw New Core.InternalErrorException(msg)
        End Sub

        ''' <summary>Reports an error and returns: callers in src go on after it (e.g. the last duplicate handler wins).</summary>
        Public Sub Fail(ByVal format As String, ByVal ParamArray args() As Object)
            Write("fail", Fmt(format, args))
        End Sub

        Private Function Fmt(ByVal format As String, ByVal args() As Object) As String
            If args Is Nothing OrElse args.Length = 0 Then Return format
            Return String.Format(format, args)
        End Function

        Private Sub Write(ByVal category As String, ByVal text As String)
            Global.System.Diagnostics.Trace.WriteLine(text, category)
        End Sub
    End Module

    Public Class DataDiag
        ''' <summary>Logs every column of the row behind the view row.</summary>
        Public Shared Sub DumpDataRowView(ByVal rv As DataRowView)
            If rv Is Nothing Then
                Dbg("DataRowView: Nothing")
                Return
            End If
            For Each col As DataColumn In rv.Row.Table.Columns
                Dbg("{0}.{1} = {2}", rv.Row.Table.TableName, col.ColumnName, rv(col.ColumnName))
            Next
        End Sub
    End Class
End Namespace
