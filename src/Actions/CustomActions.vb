' Defines two actions that recalculate service invoices and service orders, and one email action
' that does nothing on the server. The recalculation actions report OnDB as False and hand the
' whole business object's DataSet to RecalcHelper, so the selected row only matters for enabling.
' They are enabled only for rows whose string keys are not the "DEFAULT" placeholder and that are
' not posted.
Imports System.Data
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCLR.Core
Imports EnterpriseCommon.Diagnostics

#Region "Custom Actions"

Namespace Actions
#Region "R8 Custom Actions"
<Action("RecalcServiceInvoice")> _
Public Class RecalcServiceInvoiceAction
    Inherits BaseAction

    ''' <summary>
    ''' Returns False, unlike StoredProcedureCall which returns True; Perform here only hands the
    ''' in-memory DataSet to RecalcHelper.
    ''' </summary>
    Public Overrides ReadOnly Property OnDB() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

        ' Skips the organisation key columns; any other string key equal to "DEFAULT" blocks
        ' recalculation, e.g. a key value of "DEFAULT" returns False.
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

        ' Unlike UnPostAction, a table without a Posted column is allowed; a posted row is locked
        ' from recalculation, and DBNull counts as unposted.
        If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row.Item("Posted")) AndAlso Convert.ToBoolean(row.Item("Posted")) Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        ' Recalculates over the whole DataSet; the row argument is not used here.
        RecalcHelper.RecalcServiceInvoice(businessObject.DataSet)
    End Sub
End Class

<Action("RecalcServiceOrder")> _
Public Class RecalcServiceOrderAction
    Inherits BaseAction

    Public Overrides ReadOnly Property OnDB() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        If Not MyBase.ShouldEnable(businessObject, row) Then
            Return False
        End If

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

        ' Same posted check as the invoice action: a missing column or DBNull enables, true
        ' disables.
        If row.Table.Columns.Contains("Posted") AndAlso Not IsDBNull(row.Item("Posted")) AndAlso Convert.ToBoolean(row.Item("Posted")) Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        ' Passes the business object's DataSet rather than the row; the row argument is not used
        ' here.
        RecalcHelper.RecalcServiceOrder(businessObject.DataSet)
    End Sub
End Class
#End Region

<Action("SendEmail")> _
Public Class SendEmailAction
    Inherits BaseAction

    ''' <summary>
    ''' Always enabled, without calling the base ShouldEnable check.
    ''' </summary>
    Public Overrides Function ShouldEnable(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
        Return True
    End Function

    Public Overrides Sub Perform(ByVal businessObject As Core.IBusinessObject, ByVal row As System.Data.DataRow, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing)
        'Don't do anything here, client action will take care of it
    End Sub

End Class

End Namespace
#End Region
