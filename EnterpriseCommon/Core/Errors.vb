Namespace Core
    ''' <summary>An error whose text a subclass translates through its own translator.</summary>
    <Serializable()> _
    Public MustInherit Class ErrorBase
        Inherits Exception

        Public Sub New(ByVal ex As Exception)
            MyBase.New(ex.Message, ex)
        End Sub
        Public Sub New(ByVal errorText As String, ByVal ex As Exception)
            MyBase.New(errorText, ex)
        End Sub
        Public Sub New(ByVal errorText As String)
            MyBase.New(errorText)
        End Sub

        Public MustOverride Function GetTranslator() As ITranslator
    End Class

    ''' <summary>A stored procedure reported a message: the message is the exception's text.</summary>
    <Serializable()> _
    Public Class StoredProcedureException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A state the program should never reach.</summary>
    <Serializable()> _
    Public Class InternalErrorException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
