' After a fill, watches the TaxGroupDetailContent default view. On every list change it sums the
' TaxPercent values of the rows the view shows and writes the total into TotalPercent of the first
' row of the TaxGroupDetail view.
Imports System.ComponentModel

Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Exceptions
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Extenders

<ObjectExtender("TaxGroupDetailExtender")> _
Public Class TaxGroupDetailExtender
    Inherits EnterpriseClient.Core.DefaultObjectExtender

    Private m_TargetTable As String

    Private Sub ContentChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
        Dim inView As DataView = CType(sender, DataView)
        Dim detailTable As DataTable = inView.Table.DataSet.Tables("TaxGroupDetail")
        Dim value As Double

        value = 0

        ' Null percents are skipped. For example, 5, null and 2.5 give 7.5.
        For Each row As DataRowView In inView
            If Not IsDBNull(row("TaxPercent")) Then
                value += CDbl(row("TaxPercent"))
            End If
        Next

        detailTable.DefaultView(0)("TotalPercent") = value
    End Sub

    Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
        MyBase.Filled(businessObject)

        ' Changes made before this subscription are not handled.
        AddHandler businessObject.DataSet.Tables("TaxGroupDetailContent").DefaultView.ListChanged, New ListChangedEventHandler(AddressOf ContentChanged)
    End Sub

End Class

End Namespace
