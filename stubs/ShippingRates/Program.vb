' Stand-in for the two carriers' public rate pages that src/Shipping/Shipping.vb reads: FedEx's
' ratefinder/shipInfo form and UPS's qcostcgi.cgi. It listens on localhost only and answers with no more
' than Shipping.vb reads, with prices from a plain formula; no carrier is ever called.
' Run: ShippingRates.exe [port] (default: Port in App.config). Point the settings FedExRateUrl at
' http://localhost:<port>/fedex and UpsRateUrl at http://localhost:<port>/ups.
Module Program
    ' Method (FedEx name or UPS code) -> base charge, charge per lb.
    ReadOnly Tariff As New Dictionary(Of String, Decimal()) From {
        {"FedEx First Overnight", {60D, 3D}}, {"FedEx Priority Overnight", {40D, 2.5D}},
        {"FedEx Standard Overnight", {35D, 2D}}, {"FedEx 2Day", {20D, 1.5D}},
        {"FedEx Express Saver", {15D, 1D}}, {"FedEx Home Delivery", {8D, 0.6D}}, {"FedEx Ground", {7D, 0.5D}},
        {"1DM", {55D, 3D}}, {"1DA", {38D, 2.5D}}, {"1DP", {33D, 2D}}, {"2DM", {22D, 1.6D}},
        {"2DA", {18D, 1.4D}}, {"3DS", {12D, 1D}}, {"GND", {6D, 0.5D}}}
    ReadOnly Express As String() = {"FedEx First Overnight", "FedEx Priority Overnight",
        "FedEx Standard Overnight", "FedEx 2Day", "FedEx Express Saver"}
    ' FedEx session (cookie sid) -> the query of its first page, which carries the route.
    ReadOnly Sessions As New Dictionary(Of String, NameValueCollection)

    Sub Main(ByVal args As String())
        Dim port As String = ConfigurationManager.AppSettings("Port")
        If args.Length > 0 Then port = args(0)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Console.WriteLine("Carrier rate pages stand-in on http://localhost:{0}/fedex and /ups", port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String
            Try
                If ctx.Request.Url.AbsolutePath.StartsWith("/ups") Then
                    body = Ups(ctx.Request.QueryString)
                Else
                    body = FedEx(ctx)
                End If
            Catch ex As Exception
                ctx.Response.StatusCode = 500
                body = ex.Message
            End Try
            Dim data As Byte() = Encoding.UTF8.GetBytes(body)
            ctx.Response.OutputStream.Write(data, 0, data.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ' Base + per lb * weight + 1.25 per step between the zips' first digits + 1% of the declared value.
    Function Price(ByVal method As String, ByVal weight As Integer, ByVal value As Decimal, ByVal zipFrom As String, ByVal zipTo As String) As String
        Dim zone As Integer = Math.Abs(CInt(Val(Left(zipFrom, 1)) - Val(Left(zipTo, 1))))
        Dim p As Decimal = Tariff(method)(0) + Tariff(method)(1) * weight + 1.25D * zone + value / 100
        Return Math.Round(p, 2).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ' One "%"-separated line whose field 0 ends in the status: 4 = rated, the total in field 10 (fields 1 to 9,
    ' which Shipping.vb does not read, are left empty); 6 = error, the message in field 1.
    Function Ups(ByVal q As NameValueCollection) As String
        Dim dest As String = q("19_destPostal")
        If Not Regex.IsMatch(dest, "^\d{5}$") Then Return "6%The destination postal code is invalid."
        Return "4" & New String("%"c, 10) & Price(q("13_product"), CInt(q("23_weight")), 0, q("15_origPostal"), dest)
    End Function

    ' GET: the ship-info page (it holds the "groundCOD" field) opening a session by cookie.
    ' POST: a cell with the price after a cell with the name of each method the session's route offers, or
    ' the over-150-lbs notice. A POST without a known session fails (500).
    Function FedEx(ByVal ctx As HttpListenerContext) As String
        If ctx.Request.HttpMethod = "GET" Then
            Dim sid As String = CStr(Sessions.Count + 1)
            Sessions(sid) = ctx.Request.QueryString
            ctx.Response.AddHeader("Set-Cookie", "sid=" & sid & "; path=/")
            Return "<input name=""groundCOD"">"
        End If
        Dim form As NameValueCollection = System.Web.HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream).ReadToEnd())
        Dim ship As NameValueCollection = Sessions(Regex.Match(ctx.Request.Headers("Cookie"), "sid=(\d+)").Groups(1).Value)
        Dim weight As Integer = CInt(form("packageForm.packageList[0].weight"))
        If weight > 150 Then Return "Rates are not available for packages exceeding 150 lbs."
        Dim value As Decimal = Decimal.Parse(form("packageForm.packageList[0].declaredValue"), CultureInfo.InvariantCulture)
        Dim methods As String()
        If ship("companyType") = "Express" Then
            methods = Express
        ElseIf ship("shipToResidence") = "true" Then
            methods = New String() {"FedEx Home Delivery"}
        Else
            methods = New String() {"FedEx Ground"}
        End If
        Dim sb As New StringBuilder()
        For Each meth As String In methods
            sb.AppendFormat("<TD>{0}</TD><TD>{1}</TD>", meth, Price(meth, weight, value, ship("origZip"), ship("destZip")))
        Next
        Return sb.ToString()
    End Function
End Module
