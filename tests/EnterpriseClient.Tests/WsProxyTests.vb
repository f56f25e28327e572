Imports System.Net
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core

' The web-service data path as a program configured for it runs it: a second AppDomain whose config file sets
' UseDirectDataAccessor "false", WebServicesBase (a free localhost port, listened to here) and, in its
' applicationSettings, the DataPumpService URL. AppSettings is read-only under Mono, hence the own domain.
<TestFixture>
Public Class WsProxyTests
    Private Const Ns As String = "http://www.enterprise.example/enterprise-web-services"

    <Test>
    Public Sub ProxiesCallWebServicesBasePlusTheirFileName()
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim config As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(config, "<configuration><configSections><sectionGroup name=""applicationSettings"" type=""System.Configuration.ApplicationSettingsGroup, System"">" &
            "<section name=""EnterpriseClient.Settings"" type=""System.Configuration.ClientSettingsSection, System"" /></sectionGroup></configSections>" &
            "<appSettings><add key=""UseDirectDataAccessor"" value=""false"" /><add key=""WebServicesBase"" value=""http://localhost:" & port & "/ws"" /></appSettings>" &
            "<applicationSettings><EnterpriseClient.Settings><setting name=""EnterpriseClient_WsDataPumpNS_DataPumpService"" serializeAs=""String"">" &
            "<value>http://elsewhere.invalid/x/Pump.asmx</value></setting></EnterpriseClient.Settings></applicationSettings></configuration>")
        Dim http As New HttpListener()
        http.Prefixes.Add("http://localhost:" & port & "/ws/")
        http.Start()
        Dim seen As New List(Of String)
        Dim server As New Threading.Thread(
            Sub()
                Try
                    Do
                        ' Answers each call with an empty result: an empty array for both methods used below.
                        Dim c As HttpListenerContext = http.GetContext()
                        Dim method As String = c.Request.Headers("SOAPAction").Trim(""""c).Substring(Ns.Length + 1)
                        SyncLock seen
                            seen.Add(c.Request.Url.AbsolutePath & " " & method)
                        End SyncLock
                        Dim body = Text.Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                            "<" & method & "Response xmlns=""" & Ns & """><" & method & "Result /></" & method & "Response></soap:Body></soap:Envelope>")
                        c.Response.ContentType = "text/xml; charset=utf-8"
                        c.Response.OutputStream.Write(body, 0, body.Length)
                        c.Response.Close()
                    Loop
                Catch ex As HttpListenerException
                End Try
            End Sub)
        server.IsBackground = True
        server.Start()
        Console.WriteLine("main: " & port)
        Try : Console.WriteLine(New WebClient().UploadString("http://localhost:" & port & "/ws/a.asmx", "x")) : Catch ex As Exception : Console.WriteLine("main fail " & ex.Message) : End Try
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory
        setup.ConfigurationFile = config
        Dim domain As AppDomain = AppDomain.CreateDomain("ws-client", Nothing, setup)
        Try
            domain.DoCallBack(AddressOf CallTwoServices)
        Finally
            AppDomain.Unload(domain)
            http.Close()
            IO.File.Delete(config)
        End Try
        Assert.AreEqual({"/ws/MetaInfoService.asmx GetObjectNames", "/ws/Pump.asmx GetDefaultValues"}, seen.ToArray())
    End Sub

    Private Shared Sub CallTwoServices()
        Console.WriteLine("base=" & EnterpriseCommon.Configuration.Config.GetSetting("WebServicesBase") & " direct=" & EnterpriseCommon.Configuration.Config.GetSetting("UseDirectDataAccessor") & " cfg=" & AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        Assert.AreEqual(0, DB.DataAccessor.GetObjectNames().Length)
        DB.DataAccessor.GetDataPump("Order", DBTableType.Table).PopulateDefaultValues(New DataSet)
    End Sub
End Class
