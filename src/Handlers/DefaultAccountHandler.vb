' Registers a handler under the name DefaultAccount that reports GLBankAccount as its only field,
' while Handle has an empty body and leaves the row unchanged.
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("DefaultAccount")> Public Class DefaultAccountHandler
        Inherits FieldHandler


        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {"GLBankAccount"}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)
        End Sub

    End Class

End Namespace
