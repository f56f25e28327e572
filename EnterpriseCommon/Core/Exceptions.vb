Namespace Exceptions
    ''' <summary>The library's own exception types; ExceptionTransport looks fault types up here first.</summary>
    Public NotInheritable Class KnownExceptions
        Private Sub New()
        End Sub

        Public Shared ReadOnly Types As Type() = {GetType(Core.StoredProcedureException), GetType(Core.InternalErrorException), _
            GetType(Security.AccessDeniedException), GetType(Validation.ValidationException)}
    End Class
End Namespace
