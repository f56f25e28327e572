Imports EnterpriseClient.Core
Imports EnterpriseClient.Shipping
Imports EnterpriseCommon.Core

' Shipping rates against the ShippingRates stand-in (stubs/ShippingRates), started here on the localhost port of
' the FedExRateUrl setting in App.config (AppSettings is read-only under Mono, so the port is not picked at run
' time).
<TestFixture>
Public Class ShippingTests
    Private server As Diagnostics.Process

    <OneTimeSetUp>
    Public Sub StartRateServer()
        Dim port As Integer = New Uri(System.Configuration.ConfigurationManager.AppSettings("FedExRateUrl")).Port
        server = StartStandIn(IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "ShippingRates.exe"), CStr(port), "rate stand-in on port " & port)
    End Sub

    <OneTimeTearDown>
    Public Sub StopRateServer()
        server.Kill()
        server.WaitForExit()
    End Sub

    Private Shared Function Rate(ByVal method As String, ByVal weight As Integer, ByVal zipTo As String, ByRef calcError As String) As Decimal
        Dim price, handling As Decimal
        ShippingRate.GetRate("US", "10001", "US", zipTo, weight, 200D, False, False, 0D, method, price, handling, calcError)
        Return price
    End Function

    ' The carrier's price comes back as it is, or with the handling added: 4 % of the 200.00 order amount.
    <TestCase("FedEx 2Day"), TestCase("Ground")>
    Public Sub RateIsTheCarriersPricePlusHandling(ByVal method As String)
        Dim err As String = Nothing
        Dim carrier As Decimal = Rate(method, 10, "94105", err)
        Assert.IsNull(err)
        Dim price As Decimal
        Dim handling As Decimal
        ShippingRate.GetRate("US", "10001", "US", "94105", 10, 200D, True, True, 4D, method, price, handling, err)
        Assert.AreEqual(8D, handling)
        Assert.AreEqual(carrier + 8D, price)
    End Sub

    <Test>
    Public Sub CarrierErrorsComeBackAsText()
        Dim err As String = Nothing
        Assert.AreEqual(0D, Rate("FedEx 2Day", 151, "94105", err))
        Assert.AreEqual("overweight", err)
        Assert.AreEqual(0D, Rate("Ground", 10, "941", err))
        Assert.AreEqual("The destination postal code is invalid.", err)
    End Sub

    ' Order 100003 (10 lb) and invoice 200001 (7 lb) go by UPS Ground from the company's 62701, whose flat handling
    ' is 5: Freight is the carrier's rate for that route and weight, plus the handling, and the total (subtotal + tax
    ' + freight) does not add the handling again.
    <TestCase("Order", "OrderHeader", "OrderNumber", "100003", 10, 238.19), TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", 7, 86.13)>
    Public Sub ShippingRecalcStoresFreightAndHandling(ByVal objectName As String, ByVal table As String, ByVal numberColumn As String, ByVal number As String, ByVal weight As Integer, ByVal total As Decimal)
        ResetDatabase()
        Assert.IsTrue(LogIn())
        Dim document As EnterpriseClient.Edit.IDataEditState = OpenRecord(objectName, table, RecordKey(numberColumn, number))
        document.PerformAction("Recalc" & objectName & "Shipping")
        Dim header As DataRow = LoadRecord(objectName, RecordKey(numberColumn, number)).DataSet.Tables(table).Rows(0)
        Dim carrier As Decimal
        Dim handling As Decimal
        Dim err As String = Nothing
        ShippingRate.GetRate("US", "62701", "US", CStr(header("ShippingZip")), weight, CDec(header("SubTotal")), False, False, 0D, "UPS Ground", carrier, handling, err)
        Assert.AreEqual(carrier + 5D, CDec(header("Freight")))
        Assert.AreEqual(5D, CDec(header("Handling")))
        Assert.AreEqual(total, CDec(header("Total")))

        ' The type in lower case, on lines that weigh under half a pound each (1 lb in all).
        Dim ds As DataSet = LoadRecord(objectName, RecordKey(numberColumn, number)).DataSet
        For Each line As DataRow In ds.Tables(objectName & "Detail").Rows
            line("ItemWeight") = 0.1
        Next
        Assert.IsTrue(New TransactionShippingRate(objectName.ToLower()).Calculate(ds))
        ShippingRate.GetRate("US", "62701", "US", CStr(header("ShippingZip")), 1, CDec(ds.Tables(table).Rows(0)("SubTotal")), False, False, 0D, "UPS Ground", carrier, handling, err)
        Assert.AreEqual(carrier + 5D, CDec(ds.Tables(table).Rows(0)("Freight")))
    End Sub
End Class
