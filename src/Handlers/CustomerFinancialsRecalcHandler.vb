' Registers a handler under the name CustomerFinancialsRecalc that reports no field names; its
' Handle has an empty body and changes nothing in the row.
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("CustomerFinancialsRecalc")> Public Class CustomerFinancialsRecalcHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                Return New String() {}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As System.Data.DataRow, ByVal oldValue As Object)

        End Sub
    End Class

End Namespace
