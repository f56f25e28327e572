' Computes shipping charges by requesting FedEx and UPS web rate pages, scraping the price for a
' named shipping method, and adding an optional handling fee for a sales document.
' TransactionShippingRate reads origin, destination, weight, subtotal and method name from an
' order or invoice DataSet. It passes them to the shared ShippingRate.GetRate and writes freight
' and handling back before totals are recalculated. ShippingRate.GetRate keeps one
' ShippingRateData across calls and refetches a carrier's whole rate table only when the shipment
' differs from that carrier's last query. It then finds the method by exact or nearest name in
' hashtables that both carriers share.
Imports System.IO
Imports System.Net
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports EnterpriseCLR.Core

Namespace Shipping
    Public Class ShippingRate
        ''' <summary>
        ''' Shipment parameters that double as the cache key for each carrier's last rate query.
        ''' </summary>
        <Serializable()> _
        Public Structure ShippingInfo
            Public CountryFrom, ZipFrom, CountryTo, ZipTo As String
            Public Weight As Integer
            Public Amount As Decimal

            ''' <summary>
            ''' Returns the structure to the state in which Same can never succeed, so the next
            ''' GetRate for that carrier always refetches rates.
            ''' </summary>
            Public Sub Reset()
                CountryFrom = Nothing
                ZipFrom = Nothing
                CountryTo = Nothing
                ZipTo = Nothing
                Weight = 0
                Amount = 0
            End Sub
            ''' <summary>
            ''' Reports whether this and c describe the same shipment; a freshly created or reset
            ''' value never matches, which is how the first call forces a query.
            ''' </summary>
            Public Function Same(ByVal c As ShippingInfo) As Boolean
                ' if one is empty => return false
                If (CountryFrom Is Nothing) Or (ZipFrom Is Nothing) Or _
                    (CountryTo Is Nothing) Or (ZipTo Is Nothing) Or _
                    (c.CountryFrom Is Nothing) Or (c.ZipFrom Is Nothing) Or _
                    (c.CountryTo Is Nothing) Or (c.ZipTo Is Nothing) Then Return False
                ' Weight and Amount belong to the key as well, so a change in declared value alone
                ' triggers a new query for either carrier.
                Return CountryFrom = c.CountryFrom And ZipFrom = c.ZipFrom And _
                    CountryTo = c.CountryTo And ZipTo = c.ZipTo And _
                    Weight = c.Weight And Amount = c.Amount
            End Function
        End Structure

        ''' <summary>
        ''' Holds the scraped rates for both carriers plus the parameters they were fetched for; one
        ''' instance lives inside ShippingRate.GetRate across calls.
        ''' </summary>
        <Serializable()> _
        Public Class ShippingRateData

            ''' <summary>
            ''' Last shipment queried per carrier; compared in GetRate to decide whether the cached
            ''' Rates entries are still valid.
            ''' </summary>
            Private FedExShipInfo, UPSShipInfo As ShippingInfo
            ''' <summary>
            ''' Maps a method display name (from FedExMethods or UPSMethods) to its Decimal price; 0
            ''' is stored whenever a price could not be obtained.
            ''' </summary>
            Public Rates As New Hashtable
            ''' <summary>
            ''' Parallel to Rates: per-method error text, or Nothing when the price is valid.
            ''' </summary>
            Private Errors As New Hashtable
            ''' <summary>
            ''' Carrier-level failure text, cleared by GetRate before a recalculation and reported
            ''' as "UPS: ..." or "FedEx: ...".
            ''' </summary>
            Public UPSError, FedExError As String


            ''' <summary>
            ''' Keys written for FedEx; FedExCalcRates zeroes exactly these before querying.
            ''' </summary>
            Private FedExMethods() As String = {"FedEx First Overnight", _
                "FedEx Priority Overnight", "FedEx Standard Overnight", _
                "FedEx 2Day", "FedEx Express Saver", "FedEx Home Delivery", _
                "FedEx Ground"}

            ''' <summary>
            ''' Kept in the same order as the Codes array in UPSCalcRates, which pairs them by
            ''' index.
            ''' </summary>
            Private UPSMethods() As String = {"Next Day Air Early AM", _
                "Next Day Air", "Next Day Air Saver", "2nd Day Air AM", _
                "2nd Day Air", "3 Day Select", "Ground"}

            ''' <summary>
            ''' Performs one HTTP GET, or a form POST when PostData is given, returns the body, and
            ''' updates Cookie from the response's Set-Cookie header so later calls continue the
            ''' same session.
            ''' </summary>
            Private Function ReadUrl(ByVal Url As String, ByRef Cookie As String, _
                Optional ByVal PostData As String = Nothing, Optional ByVal IgnoreCookie As Boolean = False) As String
                DebugPrint("shippingrate: ReadUrl: {0}", Url)
                Dim req As WebRequest = WebRequest.Create(Url)
                ' Sends the current session cookie unless told to ignore it.
                If Cookie IsNot Nothing And Not IgnoreCookie Then req.Headers.Add("Cookie", Cookie)
                ' PostData is encoded as ASCII and sent form-encoded with an explicit length
                ' before the response is requested.
                If Not PostData Is Nothing Then
                    Dim encoding As New ASCIIEncoding()
                    Dim data As Byte() = encoding.GetBytes(PostData)
                    req.Method = "POST"
                    req.ContentType = "application/x-www-form-urlencoded"
                    req.ContentLength = data.Length
                    Dim reqstream As Stream = req.GetRequestStream()
                    reqstream.Write(data, 0, data.Length)
                    reqstream.Close()
                End If
                Dim resp As WebResponse = req.GetResponse()
                Dim sr As StreamReader = New StreamReader(resp.GetResponseStream())
                Dim result As String = sr.ReadToEnd()
                ' When the server sends no Set-Cookie header, the caller's cookie is left as it
                ' was.
                If Not IgnoreCookie Then
                    Dim newcookie As String = resp.Headers("Set-Cookie")
                    If Not newcookie Is Nothing Then
                        Cookie = newcookie
                        DebugPrint("shippingrate: New cookie: '{0}'", Cookie)
                    End If
                End If
                sr.Close()
                Return result
            End Function

            ''' <summary>
            ''' Queries FedEx for one group of methods sharing a residence flag and company type,
            ''' then stores a rate and error text for each name in methods. It opens a session with
            ''' the shipment form, posts package details, and scrapes each method's price from the
            ''' returned HTML; Cookie carries the session between the two requests and across calls.
            ''' </summary>
            Private Sub FedExCalcRatesForMethods(ByVal ShipInfo As ShippingInfo, _
                ByVal ToResidence As Boolean, _
                ByVal ShipType As String, _
                ByRef Cookie As String, _
                ByVal ParamArray methods() As String)

                Dim url As String = EnterpriseCommon.Configuration.Config.GetSetting("FedExRateUrl", "http://www.fedex.com/ratefinder/shipInfo")
                Dim postData As String
                Dim response As String

                ' The session form is requested at most four times: attempt reaches 4 after the
                ' fourth response lacking the second form, and the method then gives up.
                Dim attempt As Integer = 0
                Dim groupError As String = "query error"
                While True ' keep new session cycle
                    Try
                        ' warm up for new session
                        response = Me.ReadUrl(String.Format("{0}?cc=US&language=en&locId=&origCountry={1}" + _
                            "&origZip={2}&destCountry={3}&destZip={4}&shipToResidence={5}" + _
                            "&companyType={6}&submitShipInfo=Continue", _
                            url, ShipInfo.CountryFrom, ShipInfo.ZipFrom, _
                            ShipInfo.CountryTo, ShipInfo.ZipTo, CStr(ToResidence).ToLower, ShipType), Cookie)
                    Catch ex As Exception
                        ' ReadUrl error
                        DebugPrint("FedEx: ReadUrl: {0}", ex.Message)
                        ' A transport failure marks every method of this group with groupError, which
                        ' is still "query error" here.
                        GoTo SetErrors
                    End Try
                    ' The marker only appears once FedEx has accepted the addresses and returned
                    ' the package form, meaning the session is usable.
                    If InStr(response, """groundCOD""") > 0 Then
                        DebugPrint("obtained 2nd form")
                        Exit While
                    End If
                    DebugPrint("fedex: no cookie or fedex session expired")
                    attempt += 1
                    ' On this path the method returns without touching Rates or Errors, so the
                    ' group keeps the 0 and Nothing that FedExCalcRates put there; the failure
                    ' surfaces through FedExError.
                    If attempt > 3 Then
                        DebugPrint("fedex: failed to begin session")
                        FedExError = "query error"
                        Return
                    End If
                End While


                ' The flags follow from the group: Express business yields isExpress=true and
                ' isGround=false, Ground business yields isGround=true, and Home Delivery
                ' (residence) sets both to false.
                Dim IsExpressSelected As Boolean = Not ToResidence And (ShipType = "Express")
                Dim IsGroundSelected As Boolean = Not ToResidence And (ShipType = "Ground")

                ' Amount is formatted with the invariant culture so the declared value always uses
                ' a period as decimal separator, whatever the server's locale.
                postData = String.Format("cc=US&language=en&locId=&groundCOD=false" + _
                    "&isExpress={0}&isGround={1}&packageForm.packageList" + _
                    "%5B0%5D.weight={2}&packageForm.packageList%5B0%5D.weightUnit=lbs" + _
                    "&packageForm.packageList%5B0%5D.packageType=1&packageForm.packageList" + _
                    "%5B0%5D.dimLength=0.1&packageForm.packageList%5B0%5D.dimWidth=0.1" + _
                    "&packageForm.packageList%5B0%5D.dimHeight=0.1" + _
                    "&packageForm.packageList%5B0%5D.dimUnit=in" + _
                    "&packageForm.packageList%5B0%5D.declaredValue={3}" + _
                    "&optionsList%5B0%5D.optionCode=999&optionsList%5B1%5D" + _
                    ".optionCode=4&optionsList%5B2%5D.optionCode=14&submitGetRates=Continue+%3E%3E", _
                    CStr(IsExpressSelected).ToLower, CStr(IsGroundSelected).ToLower, _
                    ShipInfo.Weight, ShipInfo.Amount.ToString(CultureInfo.InvariantCulture))
                DebugPrint("PostData: {0}", postData)

                Try
                    response = Me.ReadUrl(url, Cookie, postData)
                Catch ex As Exception
                    ' ReadUrl error
                    DebugPrint("FedEx: ReadUrl: {0}", ex.Message)
                    GoTo SetErrors
                End Try
                ' The overweight notice replaces the rate table, so every method in the group gets
                ' "overweight" instead of a price.
                If response.IndexOf("for packages exceeding") >= 0 Then
                    DebugPrint("FedEx: overweight")
                    groupError = "overweight"
                Else

                    For i As Integer = 0 To methods.Length - 1
                        Dim m As String = methods(i)
                        ' Clears any earlier error so a method found now reports success.
                        Errors(m) = Nothing

                        ' Finds the first cell containing the method name, then the first number
                        ' that sits between ">" and "<". For example, "FedEx 2Day</TD><TD>
                        ' 45.10&nbsp;<" yields 45.10.
                        Dim rx As Match = _
                        Regex.Match(response, "<TD[^>]*>.*?" + m + ".*?>\s*(\d+|\d+\.\d+)\s*(&nbsp;)?\s*<",
                            RegexOptions.Singleline)
                        ' A price that matches the pattern but fails Decimal parsing still yields
                        ' 0 with "query error".
                        If rx.Success Then
                            Dim s As String = rx.Groups(1).Captures(0).Value
                            DebugPrint("fedex: '{0}' -> '{1}'", m, s)
                            Try
                                Rates(m) = Decimal.Parse(s, CultureInfo.InvariantCulture)
                            Catch
                                DebugPrint("fedex: invalid numeric value")
                                Rates(m) = 0
                                Errors(m) = "query error"
                            End Try
                        Else
                            DebugPrint("fedex: could not find method '{0}'", methods(i))
                            Rates(m) = 0
                            Errors(m) = "query error"
                            FedExShipInfo.Reset()
                        End If
                    Next
                    ' Leaves before the shared error block, which only the overweight and
                    ' transport-failure paths should reach.
                    Exit Sub
                End If
                ' overweight or other error case
SetErrors:
                ' Shared exit for failures: every method of this group gets a 0 rate and the
                ' current groupError text.
                For i As Integer = 0 To methods.Length - 1
                    Dim m As String = methods(i)
                    Rates(m) = 0
                    Errors(m) = groupError
                Next
            End Sub

            ''' <summary>
            ''' Refreshes all seven FedEx rates for ShipInfo in three grouped queries: five express
            ''' services, home delivery, then business ground.
            ''' </summary>
            Public Sub FedExCalcRates(ByVal ShipInfo As ShippingInfo)
                For Each m As String In FedExMethods
                    Rates(m) = 0
                    Errors(m) = Nothing
                Next
                Try

                    ' do not want to reset session with every single query
                    Dim cookie As String = ""
                    ' The same cookie variable is passed ByRef to all three calls, so the session
                    ' opened by the first group is reused by the later ones.
                    FedExCalcRatesForMethods(ShipInfo, False, "Express", _
                        cookie, "FedEx First Overnight", "FedEx Priority Overnight", _
                        "FedEx Standard Overnight", "FedEx 2Day", "FedEx Express Saver")
                    FedExCalcRatesForMethods(ShipInfo, True, _
                        "Ground", cookie, "FedEx Home Delivery")
                    FedExCalcRatesForMethods(ShipInfo, False, _
                        "Ground", cookie, "FedEx Ground")
                Catch ex As Exception
                    DebugPrint("fedex: caught exception: {0}", ex.Message)
                    FedExShipInfo.Reset()
                    FedExError = "Query error"
                End Try
            End Sub

            ''' <summary>
            ''' Fetches one UPS service price from a single GET and stores its rate and error under
            ''' Method. The reply is a "%"-delimited record whose first field ends in a status
            ''' digit.
            ''' </summary>
            Public Sub UPSCalcRateForMethod(ByVal ShipInfo As ShippingInfo, ByVal Code As String, ByVal Method As String)
                Errors(Method) = Nothing
                Dim response As String
                Dim result As String
                Dim responseFields() As String

                ' Each UPS request starts without a cookie; no session carries over between
                ' methods.
                Dim cookie As String = ""
                Try
                    response = ReadUrl(String.Format(EnterpriseCommon.Configuration.Config.GetSetting("UpsRateUrl", "http://www.ups.com/using/services/rave/qcostcgi.cgi") + "?accept_UPS_license_agreement=yes" + _
                        "&10_action=3&13_product={0}&14_origCountry={1}&15_origPostal={2}" + _
                        "&19_destPostal={3}&22_destCountry={4}&23_weight={5}&49_residential=1", _
                        Code, ShipInfo.CountryFrom, ShipInfo.ZipFrom, _
                        ShipInfo.ZipTo, ShipInfo.CountryTo, ShipInfo.Weight), cookie)
                Catch ex As Exception
                    DebugPrint("UPS: ReadUrl: {0}", ex.Message)
                    Rates(Method) = 0
                    Errors(Method) = "query error"
                    Exit Sub
                End Try

                DebugPrint("UPS: response: '{0}'", response.Trim)

                ' For example, a reply whose first field ends in 3 takes the price from field
                ' index 10, while status 5 or 6 puts the carrier's message from field index 1 into
                ' Errors and the rate becomes 0.
                responseFields = Split(response, "%")
                ' A non-digit status character, or a reply with fewer than eleven fields on a
                ' success code, throws here; UPSCalcRates catches it, stops the loop and sets
                ' UPSError.
                Select Case CShort(Right(responseFields(0), 1))
                    Case 3
                        result = responseFields(10)
                    Case 4
                        result = responseFields(10)
                    Case 5
                        Errors(Method) = responseFields(1)
                        result = "0"
                    Case 6
                        Errors(Method) = responseFields(1)
                        result = "0"
                    Case Else
                        Errors(Method) = "query error"
                        result = "0"
                End Select


                DebugPrint("UPS: got value = '{0}'", result)
                ' The success codes can still carry an empty price field, which is reported as a
                ' query error rather than a zero rate.
                If result <> "" Then
                    Try
                        Rates(Method) = Decimal.Parse(result, CultureInfo.InvariantCulture)
                    Catch
                        Rates(Method) = 0
                        DebugPrint("UPS: invalid numeric value")
                        Errors(Method) = "query error"
                    End Try
                Else
                    Rates(Method) = 0
                    DebugPrint("UPS: blank price field")
                    Errors(Method) = "query error"
                End If
            End Sub

            ''' <summary>
            ''' Zeroes all UPS entries, then queries each service in order; an exception stops the
            ''' remaining services, which then keep rate 0 with no per-method error.
            ''' </summary>
            Public Sub UPSCalcRates(ByVal ShipInfo As ShippingInfo)
                For Each m As String In UPSMethods
                    Rates(m) = 0
                    Errors(m) = Nothing
                Next
                ' Service codes paired by index with UPSMethods: Codes(i) is requested and stored
                ' under UPSMethods(i).
                Dim Codes() As String = {"1DM", "1DA", "1DP", "2DM", _
                        "2DA", "3DS", "GND"}

                Try
                    For i As Integer = 0 To Codes.Length - 1
                        UPSCalcRateForMethod(ShipInfo, Codes(i), UPSMethods(i))
                    Next

                Catch ex As Exception
                    DebugPrint("UPS: caught exception: {0}", ex.Message)
                    UPSShipInfo.Reset()
                    UPSError = "query error"
                End Try
            End Sub

            ''' <summary>
            ''' Returns the price for Method and sets CalcError when the rate is unavailable. Names
            ''' starting with "FEDEX" in any case go to FedEx and everything else goes to UPS, and
            ''' rates are refetched only when ShipInfo differs from that carrier's cached shipment.
            ''' </summary>
            Public Function GetRate(ByVal ShipInfo As ShippingInfo, ByVal Method As String, ByRef CalcError As String) As Decimal

                If Method.Trim.ToUpper.StartsWith("FEDEX") Then
                    ' The cache key is stored after the query, so even a failed query is reused
                    ' for the same shipment until something resets it.
                    If Not FedExShipInfo.Same(ShipInfo) Then
                        CalcError = Nothing
                        FedExError = Nothing
                        DebugPrint("FedEx: need recalc")
                        FedExCalcRates(ShipInfo)
                        FedExShipInfo = ShipInfo
                        If Not FedExError Is Nothing Then CalcError = "FedEx: " + FedExError
                    End If
                Else
                    If Not UPSShipInfo.Same(ShipInfo) Then
                        CalcError = Nothing
                        UPSError = Nothing
                        DebugPrint("UPS: need recalc")
                        UPSCalcRates(ShipInfo)
                        UPSShipInfo = ShipInfo
                        If Not UPSError Is Nothing Then CalcError = "UPS: " + UPSError
                    End If
                End If

                ' Rates is keyed case-sensitively, so the exact lookup only works when the trimmed
                ' name matches a stored method name character for character.
                Dim m As String = Method.Trim
                Dim res As Object = Rates(m)
                Dim s As String = Nothing

                ' Fallback: choose the longest stored method name contained in Method, ignoring
                ' case. For "FedEx Ground Service", both "Ground" (6 chars) and "FedEx Ground"
                ' (12) are contained, and "FedEx Ground" wins.
                If res Is Nothing Then
                    DebugPrint("shippingrate: '{0}': looking for near match", Method)
                    m = m.ToUpper
                    Dim l As Integer = -1
                    Dim t As String

                    ' Keys from both carriers are searched, since Rates is shared; only names from
                    ' carriers already queried are present.
                    For Each t In Rates.Keys
                        If (InStr(m, t.ToUpper) > 0) And t.Length > l Then
                            ' found a better match
                            DebugPrint("shippingrate: match: '{0}'", t)
                            l = t.Length
                            res = Rates(t)
                            s = Errors(t)
                        End If
                    Next t

                    ' No name matched: the carrier's cache is reset so the next call queries
                    ' again, and the price is 0.
                    If res Is Nothing Then
                        DebugPrint("shippingrate: unknown method '{0}'", Method)
                        If Method.Trim.ToUpper.StartsWith("FEDEX") Then
                            FedExShipInfo.Reset()
                        Else
                            UPSShipInfo.Reset()
                        End If
                        ' A carrier-level error set above takes priority over the unknown-method
                        ' text.
                        If CalcError Is Nothing Then CalcError = "unknown method"
                        res = 0
                    End If
                Else
                    s = Errors(m)
                End If

                ' A per-method error replaces any carrier-level message in CalcError.
                If Not s Is Nothing Then CalcError = s

                Return CType(res, Decimal)
            End Function

        End Class

        ''' <summary>
        ''' Formats and writes a trace line through Debug.WriteLine, whose output appears only in
        ''' builds with the DEBUG symbol defined.
        ''' </summary>
        Private Shared Sub DebugPrint(ByVal fmt As String, _
            ByVal ParamArray args As String())
            Debug.WriteLine(String.Format(fmt, args))
        End Sub

        ''' <summary>
        ''' Returns the carrier price for Method plus an optional handling fee. Handling is either a
        ''' fixed HandlingRate or HandlingRate percent of Amount; any CalcError zeroes both outputs.
        ''' </summary>
        Public Shared Sub GetRate(ByVal CountryFrom As String, _
            ByVal ZipFrom As String, _
            ByVal CountryTo As String, _
            ByVal ZipTo As String, _
            ByVal Weight As Integer, _
            ByVal Amount As Decimal, _
            ByVal ChargeHandling As Boolean, _
            ByVal HandlingAsPercent As Boolean, _
            ByVal HandlingRate As Decimal, _
            ByVal Method As String, _
            ByRef Price As Decimal, _
            ByRef Handling As Decimal, _
            ByRef CalcError As String)

            ' Static local: one ShippingRateData lives for the whole process, so its cached rates
            ' are shared by every caller of this method.
            Static data As ShippingRateData = Nothing
            If data Is Nothing Then
                DebugPrint("shippingrate: creating new ShippingRateData")
                data = New ShippingRateData
            Else
                DebugPrint("shippingrate: reusing ShippingRateData")
            End If
            Dim sinfo As New ShippingInfo
            sinfo.CountryFrom = CountryFrom
            sinfo.ZipFrom = ZipFrom
            sinfo.CountryTo = CountryTo
            sinfo.ZipTo = ZipTo
            sinfo.Weight = Weight
            sinfo.Amount = Amount
            With data
                Price = .GetRate(sinfo, Method, CalcError)
                If CalcError Is Nothing Then
                    If ChargeHandling Then
                        ' Percent handling is based on the order amount, not the shipping price:
                        ' Amount 200 with HandlingRate 5 gives Handling 10, so a 23.40 rate
                        ' becomes a Price of 33.40.
                        If HandlingAsPercent Then
                            Handling = Amount * HandlingRate / 100
                        Else
                            Handling = HandlingRate
                        End If
                        Price += Handling
                    Else
                        Handling = 0
                    End If
                Else
                    Price = 0
                    Handling = 0
                End If
            End With

        End Sub


    End Class

    ''' <summary>
    ''' Calculates freight and handling for an order or invoice held in a DataSet and writes them
    ''' into the header row, using tables named from the transaction type ("OrderHeader",
    ''' "InvoiceDetail" and the like).
    ''' </summary>
    Public Class TransactionShippingRate
        ''' <summary>
        ''' The check ignores case, but tableBase keeps the caller's spelling, which then forms the
        ''' table names.
        ''' </summary>
        Public Sub New(ByVal TransType As String)
            Dim s As String = TransType.ToLower
            If s <> "order" And s <> "invoice" Then Throw New ApplicationException("Only Order and Invoice transaction types supported")
            tableBase = TransType
        End Sub
        ''' <summary>
        ''' Runs the steps in a fixed order: company settings, a recalculation so subtotal and
        ''' detail weights are current, document values, the rate request, writing freight and
        ''' handling, and a final recalculation to include them in totals. Any exception makes it
        ''' return False, and its message is discarded.
        ''' </summary>
        Public Function Calculate(ByVal ds As DataSet) As Boolean
            success = True
            Try
                GetCompanyShippingInfo(ds)
                Recalc(ds)
                GetDocShippingInfo(ds)
                RequestShippingRate(ds)
                UpdateDoc(ds)
                Recalc(ds)
            Catch ex As Exception
                success = False
            Finally

            End Try
            Return success
        End Function
        ''' <summary>
        ''' Fields carry values between the Calculate steps; each step reads what an earlier step
        ''' stored.
        ''' </summary>
        Private tableBase As String
        Private success As Boolean
        Private CountryFrom As String
        Private ZipFrom As String
        Private ChargeHandling As Boolean
        Private HandlingAsPercent As Boolean
        Private HandlingRate As Decimal
        Private CountryTo As String
        Private ZipTo As String
        Private Weight As Integer
        Private Method As String
        Private Amount As Decimal
        Private Shipping As Decimal
        Private Handling As Decimal

        ''' <summary>
        ''' Reads origin address and handling settings from the first Companies row.
        ''' </summary>
        Private Sub GetCompanyShippingInfo(ByVal ds As DataSet)
            CountryFrom = ds.Tables("Companies").Rows(0).Item("CompanyCountry").ToString
            ZipFrom = ds.Tables("Companies").Rows(0).Item("CompanyZip").ToString
            ChargeHandling = CType(ds.Tables("Companies").Rows(0).Item("ChargeHandling"), Boolean)
            HandlingAsPercent = CType(ds.Tables("Companies").Rows(0).Item("HandlingAsPercent"), Boolean)
            HandlingRate = CDec(ds.Tables("Companies").Rows(0).Item("HandlingRate"))
        End Sub
        ''' <summary>
        ''' Totals the detail weights and reads subtotal, destination and shipping method name from
        ''' the header's first row.
        ''' </summary>
        Private Sub GetDocShippingInfo(ByVal ds As DataSet)
            Dim dr As DataRow
            Dim totalWeight As Double = 0
            For Each dr In ds.Tables(tableBase & "Detail").Rows
                totalWeight += CDbl(dr.Item("TotalWeight"))
            Next
            ' The sum is rounded to whole units, with banker's rounding: 2.5 becomes 2 and 3.5
            ' becomes 4.
            Weight = CInt(totalWeight)
            Amount = CType(ds.Tables(tableBase & "Header").Rows(0).Item("Subtotal"), Decimal)
            CountryTo = ds.Tables(tableBase & "Header").Rows(0).Item("ShippingCountry").ToString
            ZipTo = ds.Tables(tableBase & "Header").Rows(0).Item("ShippingZip").ToString
            ' The method name comes from the ShipmentMethods row matching the header's company,
            ' division, department and method IDs; with several matches the last one wins, and
            ' with none Method keeps its prior value, which on a new instance is Nothing.
            For Each dr In ds.Tables("ShipmentMethods").Rows
                If (dr.Item("CompanyID").ToString = ds.Tables(tableBase & "Header").Rows(0).Item("CompanyID").ToString) And _
                     (dr.Item("DivisionID").ToString = ds.Tables(tableBase & "Header").Rows(0).Item("DivisionID").ToString) And _
                     (dr.Item("DepartmentID").ToString = ds.Tables(tableBase & "Header").Rows(0).Item("DepartmentID").ToString) And _
                     (dr.Item("ShipMethodID").ToString = ds.Tables(tableBase & "Header").Rows(0).Item("ShipMethodID").ToString) Then
                    Method = dr.Item("ShipMethodDescription").ToString
                End If
            Next
        End Sub
        ''' <summary>
        ''' Fills Shipping and Handling through ShippingRate.GetRate and turns any error text into
        ''' an ApplicationException, which Calculate reports as failure.
        ''' </summary>
        Public Sub RequestShippingRate(ByVal ds As DataSet)
            Dim s As String = Nothing
            ShippingRate.GetRate(CountryFrom, ZipFrom, CountryTo, ZipTo, Weight, Amount, ChargeHandling, HandlingAsPercent, HandlingRate, Method, Shipping, Handling, s)
            If s IsNot Nothing Then
                ' The generic "query error" text covers transport and parsing failures, so the
                ' message names both likely causes; other texts, such as a carrier message,
                ' "overweight" or "unknown method", are shown as they are.
                If s = "query error" Then
                    Throw New ApplicationException("An error ocurred while calculating shipping rate." & vbCrLf & _
                        "This can be caused by either overweight or problems with remote " & vbCrLf & _
                        "shipping rate calculation service.")
                Else
                    Throw New ApplicationException("Cannot calculate shipping rate: " & s)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Overwrites the header's Freight and Handling columns; a later Recalc is needed for
        ''' document totals to reflect them.
        ''' </summary>
        Public Sub UpdateDoc(ByVal ds As DataSet)
            ds.Tables(tableBase & "Header").Rows(0).Item("Freight") = Shipping
            ds.Tables(tableBase & "Header").Rows(0).Item("Handling") = Handling
        End Sub
        ''' <summary>
        ''' Dispatches to the recalculation for the document type; the constructor guarantees
        ''' tableBase is one of the two names.
        ''' </summary>
        Public Sub Recalc(ByVal ds As DataSet)
            If tableBase.ToLower = "order" Then
                RecalcHelper.RecalcOrder(ds)
            ElseIf tableBase.ToLower = "invoice" Then
                RecalcHelper.RecalcInvoice(ds)
            End If
        End Sub
    End Class
End Namespace
