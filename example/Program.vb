' The start: drives the library the way the ERP's web pages do, against the stand-ins in stubs/.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

Module Program
    Function Main() As Integer
        Try
            ' Everything below runs after this login. The same IsAccessible check is printed again
            ' after LogOut at the end, so the two lines show access with and without the session.
            Dim security As ISecurityManager = DB.DataAccessor.GetSecurityManager()
            Console.WriteLine("log in as ADMIN: {0}", security.LogIn("DEMO", "DEFAULT", "DEFAULT", "ADMIN", "admin", Environment.MachineName, "127.0.0.1"))
            Console.WriteLine("Order accessible: {0}", DB.IsAccessible("Order"))

            Dim list As IDataEditState = EditFacade.Root.GetChildState(New DBDataKey("Order", "OrderHeader", DBTableType.List))
            Dim listView As IView = ViewFacade.CreateView(list, "OrderHeader")
            Dim approx As Integer
            ' Two pages of three rows sorted by OrderNumber: page 0 starts at row 0 and page 1 at
            ' row 3.
            For page As Integer = 0 To 1
                Console.WriteLine("orders, page {0}:", page + 1)
                For Each r As DataRowView In listView.ExecuteSelect("OrderNumber", page * 3, 3, approx)
                    Console.WriteLine("  {0}  {1,-8} {2,10:0.00}", r("OrderNumber"), r("CustomerID"), r("Total"))
                Next
            Next

            ' The filter holds company, division, department and order number, the values that
            ' pick out the single order 100003.
            Dim key As New FilterSet
            key("CompanyID") = "DEMO"
            key("DivisionID") = "DEFAULT"
            key("DepartmentID") = "DEFAULT"
            key("OrderNumber") = "100003"
            Dim orderKey As New DBDataKey("Order", "OrderHeader", DBTableType.EditView)
            orderKey.FilterSet = key
            Dim order As IDataEditState = EditFacade.Root.GetChildState(orderKey)
            PrintOrder("order opened", order.BusinessObject.DataSet)

            Dim line As DataRow = order.BusinessObject.DataSet.Tables("OrderDetail").Rows(0)
            ' CDbl does the arithmetic in Double whatever numeric type the column holds; the
            ' result is stored back in the same field.
            line("OrderQty") = CDbl(line("OrderQty")) + 1
            order.Flush()
            PrintOrder("quantity of line 1 raised by one", order.BusinessObject.DataSet)

            order.PerformAction("RecalcOrder")
            order.Accept()
            ' The order is read back by the same key into a new business object, so this print
            ' shows what was stored rather than the edited DataSet.
            Dim saved As IBusinessObject = DB.GetBusinessObject("Order", key, DBTableType.EditView, DBTableMode.Existing)
            PrintOrder("after RecalcOrder, saved and read back", saved.DataSet)

            security.LogOut()
            Console.WriteLine("logged out; Order accessible: {0}", DB.IsAccessible("Order"))
            Return 0
        Catch ex As Exception
            Console.WriteLine("error: {0}", ex)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Rows(0) assumes the OrderHeader table has at least one row. In the detail format, {2,8:0.00}
    ''' right-aligns the price in eight characters, so 12.5 prints as "   12.50".
    ''' </summary>
    Private Sub PrintOrder(ByVal title As String, ByVal ds As DataSet)
        Dim h As DataRow = ds.Tables("OrderHeader").Rows(0)
        Console.WriteLine("{0}: order {1} for {2}", title, h("OrderNumber"), h("CustomerID"))
        For Each d As DataRow In ds.Tables("OrderDetail").Rows
            Console.WriteLine("  {0,-10} {1,6} x {2,8:0.00} less {3}% = {4,9:0.00}", d("ItemID"), d("OrderQty"), d("ItemUnitPrice"), d("DiscountPerc"), d("Total"))
        Next
        Console.WriteLine("  subtotal {0:0.00}  tax {1:0.00}  total {2:0.00}  balance due {3:0.00}", h("SubTotal"), h("TaxAmount"), h("Total"), h("BalanceDue"))
    End Sub
End Module
