Imports System.Data
Imports EnterpriseClient.Core

Namespace Handlers

    <FieldHandler("Division")>
    Public Class DivisionFieldHandler
        Inherits FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()
            Get
                ' The field list is empty and Handle has an empty body, so this handler reports no
                ' fields and changes no data.
                Return New String() {}
            End Get
        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        End Sub

    End Class

End Namespace
