Namespace Exceptions
    ''' <summary>The exception types that ExceptionTransport rebuilds as themselves from a SOAP fault.</summary>
    Public NotInheritable Class KnownExceptions
        Private Sub New()
        End Sub

        Public Shared ReadOnly Types As Type() = {GetType(Core.StoredProcedureException), GetType(Core.InternalErrorException), _
            GetType(Security.AccessDeniedException), GetType(Validation.ValidationException)}
    End Class
End Namespace
