Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core
<TestFixture>
Public Class FinanceDebugTmp
    <Test>
    Public Sub Dbg()
        ResetDatabase()
        Assert.IsTrue(LogIn())
        Dim l As New System.Diagnostics.TextWriterTraceListener(Console.Out)
        Dim group As IDataEditState = OpenRecord("TaxGroup", "TaxGroups", RecordKey("TaxGroupID", "STATE"))
        System.Diagnostics.Trace.Listeners.Add(l)
        Try
        Dim v = ViewFacade.CreateView(group, "TaxGroupContent")
        Dim county As DataRowView = CType(v.AddNew(New Hashtable From {{"TaxGroupDetailID", "COUNTY"}}), DataRowView)
        Console.WriteLine("XX ===== flush")
        group.BusinessObject.Flush()
        Console.WriteLine("XX after flush: {0} isnew={1} state={2} total={3}", county("TotalPercent"), county.IsNew, county.Row.RowState, group.RowView("TotalPercent"))
        Finally
        System.Diagnostics.Trace.Listeners.Remove(l)
        End Try
    End Sub
End Class
