' Registers a "PricingCode" handler for the ItemPricingCode column. Its Handle is empty, so a call
' changes nothing in the row.
Namespace Handlers

<Core.FieldHandlerAttribute("PricingCode")>
Public Class PricingCodeFieldHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            Return New String() {"ItemPricingCode"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
    End Sub

End Class

End Namespace
