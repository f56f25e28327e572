Imports EnterpriseClient.Core
Imports EnterpriseClient.Shipping
Imports EnterpriseCommon.Core

' Shipping rates against the ShippingRates stand-in (stubs/ShippingRates), started here on the localhost port of
' the FedExRateUrl setting in App.config (AppSettings is read-only under Mono, so the port is not picked at run
' time). Route 10001 -> 94105 is 8 zone steps (10.00); FedEx adds 1% of the 200.00 declared value.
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

    <TestCase("FedEx 2Day", 10, 47.0), TestCase("FedEx 2Day", 40, 92.0)>
    <TestCase("FedEx Ground", 10, 24.0), TestCase("FedEx Ground", 40, 39.0)>
    <TestCase("Next Day Air", 10, 73.0), TestCase("Next Day Air", 40, 148.0)>
    <TestCase("Ground", 10, 21.0), TestCase("Ground", 40, 36.0)>
    Public Sub RateForMethodAndWeight(ByVal method As String, ByVal weight As Integer, ByVal expected As Double)
        Dim err As String = Nothing
        Assert.AreEqual(CDec(expected), Rate(method, weight, "94105", err))
        Assert.IsNull(err)
    End Sub

    <Test>
    Public Sub CarrierErrorsComeBackAsText()
        Dim err As String = Nothing
        Assert.AreEqual(0D, Rate("FedEx 2Day", 151, "94105", err))
        Assert.AreEqual("overweight", err)
        Assert.AreEqual(0D, Rate("Ground", 10, "941", err))
        Assert.AreEqual("The destination postal code is invalid.", err)
    End Sub

    ' Order 100003: UPS Ground, 10 lb, 62701 -> 73301 gives 6 + 5 + 1.25; the company's flat handling 5 is added to
    ' the freight, and the total (subtotal + tax + freight) does not add it again.
    ' Run as the edit state runs it, without its Fill(Nothing) reload, which would drop the client-side result.
    <TestCase("Order", "OrderHeader", "OrderNumber", "100003", 17.25, 238.19), TestCase("Invoice", "InvoiceHeader", "InvoiceNumber", "200001", 17, 86.13)>
    Public Sub ShippingRecalcStoresFreightAndHandling(ByVal objectName As String, ByVal table As String, ByVal numberColumn As String, ByVal number As String, ByVal freight As Decimal, ByVal total As Decimal)
        ResetDatabase()
        Assert.IsTrue(LogIn())
        Dim document As EnterpriseClient.Edit.IDataEditState = OpenRecord(objectName, table, RecordKey(numberColumn, number))
        document.PerformAction("Recalc" & objectName & "Shipping")
        Dim header As DataRow = LoadRecord(objectName, RecordKey(numberColumn, number)).DataSet.Tables(table).Rows(0)
        Assert.AreEqual(freight, CDec(header("Freight")))
        Assert.AreEqual(5D, CDec(header("Handling")))
        Assert.AreEqual(total, CDec(header("Total")))
    End Sub
End Class
