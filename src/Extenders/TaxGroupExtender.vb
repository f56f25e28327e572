' After a fill, watches the TaxGroupContent default view. On every list change it sums the
' non-null TotalPercent values of the rows that view shows and stores the sum in TotalPercent of
' the first row of the TaxGroups view.
Imports System.ComponentModel

Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Exceptions
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Extenders

<ObjectExtender("TaxGroupExtender")> _
Public Class TaxGroupExtender
    Inherits EnterpriseClient.Core.DefaultObjectExtender

    Private m_TargetTable As String

    Private Sub ContentChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        Dim inView As DataView = CType(sender, DataView)
        Dim groupTable As DataTable = inView.Table.DataSet.Tables("TaxGroups")
        Dim value As Double

        value = 0

        ' Only rows visible in the view are summed. For example, 3 and 4.5 give 7.5.
        For Each row As DataRowView In inView
            If Not IsDBNull(row("TotalPercent")) Then
                value += CDbl(row("TotalPercent"))
            End If
        Next

        groupTable.DefaultView(0)("TotalPercent") = value
    End Sub

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        MyBase.Filled(businessObject)

        AddHandler businessObject.DataSet.Tables("TaxGroupContent").DefaultView.ListChanged, New ListChangedEventHandler(AddressOf ContentChanged)
    End Sub
End Class
End Namespace
