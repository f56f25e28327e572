' Exception type that FieldHandler.MakeError returns for field handler failures, with an optional
' message.
Namespace Core


    Public Class FieldHandlerException
        Inherits ApplicationException


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub


    End Class
End Namespace
