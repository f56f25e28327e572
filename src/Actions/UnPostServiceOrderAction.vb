' Offers the UnPostServiceOrder action only when the inherited unpost checks pass and the order is
' not yet picked, shipped or invoiced.
Imports EnterpriseClient.Core
Imports System.Data
Namespace Actions

<Action("UnPostServiceOrder")> _
Public Class UnPostServiceOrderAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then Return False
        ' A DBNull flag counts as false, and any single true flag disables the action.
        If (Not IsDBNull(row("Picked")) AndAlso Convert.ToBoolean(row("Picked"))) _
            OrElse (Not IsDBNull(row("Shipped")) AndAlso Convert.ToBoolean(row("Shipped"))) _
            OrElse (Not IsDBNull(row("Invoiced")) AndAlso Convert.ToBoolean(row("Invoiced"))) Then
            Return False
        End If

        Return True
    End Function

End Class

End Namespace
