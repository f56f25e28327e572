Imports System.Reflection

Namespace Util
    Public Class ReflectionHelper
        ''' <summary>Sets a public instance property by name; a missing property throws.</summary>
        Public Shared Sub SetProperty(ByVal target As Object, ByVal name As String, ByVal value As Object)
            ' IgnoreCase lets "customerid" find CustomerID. If two public properties differ only
            ' in case, GetProperty throws AmbiguousMatchException. A value of the wrong type makes
            ' SetValue throw.
            Dim p As PropertyInfo = target.GetType().GetProperty(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If p Is Nothing Then Throw New MissingMemberException(target.GetType().FullName, name)
            p.SetValue(target, value, Nothing)
        End Sub
    End Class
End Namespace
