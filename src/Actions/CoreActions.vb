' Decides when a posted document may be un-posted and runs the un-post stored procedure.
' UnPostAction enables only for a posted row whose key is not the "DEFAULT" placeholder. On
' perform it saves the business object, runs the configured procedure through StoredProcedureCall,
' then refills the object. Each subclass first asks UnPostAction.ShouldEnable and then adds its
' own blocking flags: Received for purchases and debit memos, and Picked, Shipped or Invoiced for
' returns and orders.
Imports System.Data
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Core

#Region "Enterprise Actions"

Namespace Actions
<Action("UnPostAction")> _
Public Class UnPostAction
    Inherits StoredProcedureCall

    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' A string key column other than the three organisation columns that holds "DEFAULT" marks
        ' a placeholder row, e.g. a key value of "DEFAULT" returns False; non-string key columns
        ' are never checked.
        For Each keyColumn As DataColumn In row.Table.PrimaryKey
            Select Case keyColumn.ColumnName
                Case "CompanyID", "DivisionID", "DepartmentID"
                    'fine column - ignore
                Case Else
                    If keyColumn.DataType Is GetType(String) Then
                        If Not IsDBNull(row(keyColumn)) AndAlso row(keyColumn).ToString = "DEFAULT" Then
                            Return False
                        End If
                    End If
            End Select
        Next

        ' Posted is read without a column check, so the table must have that column; DBNull counts
        ' as not posted.
        Return (Not IsDBNull(row.Item("Posted")) AndAlso Convert.ToBoolean(row.Item("Posted")))
    End Function

    Public Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, _
        Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        ' Saving first writes pending edits before the procedure runs against the database, and
        ' the refill afterwards reloads the rows the procedure changed.
        businessObject.Update()

        MyBase.Perform(businessObject, row, additionalParams, outputParams)

        businessObject.Fill(Nothing)
    End Sub

End Class

<Action("UnPostPurchase")> _
Public Class UnPostPurchaseAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' A purchase that has already been received stays posted; DBNull counts as not received.
        If Not IsDBNull(row.Item("Received")) AndAlso Convert.ToBoolean(row.Item("Received")) Then
            Return False
        End If

        Return True
    End Function

End Class

<Action("UnPostReturn")> _
Public Class UnPostReturnAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' Any one of the three flags set to true blocks un-posting; a DBNull flag counts as false.
        If (Not IsDBNull(row.Item("Picked")) AndAlso Convert.ToBoolean(row.Item("Picked"))) OrElse _
           (Not IsDBNull(row.Item("Shipped")) AndAlso Convert.ToBoolean(row.Item("Shipped"))) OrElse _
           (Not IsDBNull(row.Item("Invoiced")) AndAlso Convert.ToBoolean(row.Item("Invoiced"))) Then
            Return False
        Else
            Return True
        End If

    End Function
End Class

<Action("UnPostOrder")> _
Public Class UnPostOrderAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' Same rule as for returns: a picked, shipped or invoiced order cannot be un-posted, and
        ' DBNull flags count as false.
        If (Not IsDBNull(row.Item("Picked")) AndAlso Convert.ToBoolean(row.Item("Picked"))) OrElse _
           (Not IsDBNull(row.Item("Shipped")) AndAlso Convert.ToBoolean(row.Item("Shipped"))) OrElse _
           (Not IsDBNull(row.Item("Invoiced")) AndAlso Convert.ToBoolean(row.Item("Invoiced"))) Then
            Return False
        Else
            Return True
        End If

    End Function
End Class

<Action("UnPostDebitMemo")> _
Public Class UnPostDebitMemoAction
    Inherits UnPostAction

    Public Overrides Function ShouldEnable(ByVal businessObject As IBusinessObject, ByVal row As DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' A received debit memo cannot be un-posted; DBNull counts as not received.
        If Not IsDBNull(row.Item("Received")) AndAlso Convert.ToBoolean(row.Item("Received")) Then
            Return False
        End If

        Return True
    End Function
End Class
End Namespace

#End Region
