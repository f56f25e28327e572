' Offers the UnPostRMA action only when the inherited unpost checks pass and the row is not marked
' received.
Imports EnterpriseClient.Core
Imports System.Data
Namespace Actions

<Action("UnPostRMA")> _
Public Class UnPostRMAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then Return False
        ' A DBNull Received counts as not received.
        If Not IsDBNull(row("Received")) AndAlso Convert.ToBoolean(row("Received")) Then Return False
        Return True
    End Function

End Class

End Namespace
