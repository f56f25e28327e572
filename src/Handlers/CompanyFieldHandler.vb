' Registers a handler under the name Company that reports no field names and whose Handle leaves
' the row unchanged.
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("Company")> Public Class CompanyFieldHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        End Sub
    End Class

End Namespace
