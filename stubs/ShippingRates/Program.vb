' Stand-in for the two carriers' public rate pages that src/Shipping/Shipping.vb reads: FedEx's
' ratefinder/shipInfo form and UPS's qcostcgi.cgi. It listens on localhost only and answers in the
' shapes Shipping.vb parses, with prices from a plain formula; no carrier is ever called.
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

    Sub Main(args As String())
        Dim port As String = If(args.Length > 0, args(0), ConfigurationManager.AppSettings("Port"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Console.WriteLine("Carrier rate pages stand-in on http://localhost:{0}/fedex and /ups", port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim body As String
            Try
                body = If(ctx.Request.Url.AbsolutePath.StartsWith("/ups"), Ups(ctx.Request.QueryString), FedEx(ctx))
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
    Function Price(method As String, weight As Integer, value As Decimal, zipFrom As String, zipTo As String) As String
        Dim zone As Integer = Math.Abs(CInt(Val(Left(zipFrom, 1)) - Val(Left(zipTo, 1))))
        Dim p As Decimal = Tariff(method)(0) + Tariff(method)(1) * weight + 1.25D * zone + value / 100
        Return Math.Round(p, 2).ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ' One "%"-separated line; the last char of field 0 is the status: 4 = rated (total in field 10),
    ' 6 = error (message in field 1).
    Function Ups(q As NameValueCollection) As String
        Dim dest As String = q("19_destPostal")
        If Not Regex.IsMatch(If(dest, ""), "^\d{5}$") Then Return "UPSOnLine6%The destination postal code is invalid.%"
        Dim p As String = Price(q("13_product"), CInt(q("23_weight")), 0, q("15_origPostal"), dest)
        Return String.Join("%", "UPSOnLine4", q("13_product"), q("15_origPostal"), q("14_origCountry"),
            dest, q("22_destCountry"), q("23_weight"), p, "0.00", "0.00", p, "")
    End Function

    ' GET: the ship-info page (holds the "groundCOD" field) opening a session by cookie.
    ' POST: the rates table for the session's route, or the over-150-lbs notice.
    Function FedEx(ctx As HttpListenerContext) As String
        If ctx.Request.HttpMethod = "GET" Then
            Dim sid As String = CStr(Sessions.Count + 1)
            Sessions(sid) = ctx.Request.QueryString
            ctx.Response.AddHeader("Set-Cookie", "sid=" & sid & "; path=/")
            Return "<html><body><form method=""post""><input type=""hidden"" name=""groundCOD"" value=""false""></form></body></html>"
        End If
        Dim form As NameValueCollection = System.Web.HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream).ReadToEnd())
        Dim m As Match = Regex.Match(If(ctx.Request.Headers("Cookie"), ""), "sid=(\d+)")
        If Not m.Success OrElse Not Sessions.ContainsKey(m.Groups(1).Value) Then Return "<html><body>Your session has expired.</body></html>"
        Dim ship As NameValueCollection = Sessions(m.Groups(1).Value)
        Dim weight As Integer = CInt(form("packageForm.packageList[0].weight"))
        If weight > 150 Then Return "<html><body>Rates are not available for packages exceeding 150 lbs.</body></html>"
        Dim value As Decimal = Decimal.Parse(form("packageForm.packageList[0].declaredValue"), CultureInfo.InvariantCulture)
        Dim methods As String() = If(ship("companyType") = "Express", Express,
            If(ship("shipToResidence") = "true", {"FedEx Home Delivery"}, {"FedEx Ground"}))
        Dim sb As New StringBuilder("<html><body><TABLE>")
        For Each meth As String In methods
            sb.AppendFormat("<TR><TD>{0}</TD><TD>{1}&nbsp;</TD></TR>", meth, Price(meth, weight, value, ship("origZip"), ship("destZip")))
        Next
        Return sb.Append("</TABLE></body></html>").ToString()
    End Function
End Module
