Imports System.IO
Imports System.Net
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core

' The web-service data path as the library's callers run it: in an ASP.NET application domain whose web.config sets
' UseDirectDataAccessor "false" and WebServicesBase (a free localhost port, answered here). Not in NUnit's own domain:
' under Mono the first web-service proxy in any domain but the process's first swaps its configuration for
' machine.config, so the AppSettings of the test's App.config vanish for the rest of the run.
<TestFixture>
Public Class WsProxyTests
    Private Const Ns As String = "http://www.enterprise.example/enterprise-web-services"

    ''' <summary>Runs in the ASP.NET domain: one call through the meta-info proxy, one through the data pump's.</summary>
    Public Class Page
        Inherits MarshalByRefObject

        Public Sub CallTwoServices()
            DB.DataAccessor.GetObjectNames()
            DB.DataAccessor.GetDataPump("Order", DBTableType.Table).PopulateDefaultValues(New DataSet)
        End Sub
    End Class

    ''' <summary>The listener the proxies call and the calls it has seen, as "path method".</summary>
    Private m_Http As HttpListener
    Private m_Seen As List(Of String)

    ''' <summary>Answers every call with an empty result (an empty array for both methods called), until the listener is closed.</summary>
    Private Sub Answer()
        Try
            Do
                Dim c As HttpListenerContext = m_Http.GetContext()
                Dim method As String = c.Request.Headers("SOAPAction").Trim(""""c).Substring(Ns.Length + 1)
                SyncLock m_Seen
                    m_Seen.Add(c.Request.Url.AbsolutePath & " " & method)
                End SyncLock
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes("<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                    "<" & method & "Response xmlns=""" & Ns & """><" & method & "Result /></" & method & "Response></soap:Body></soap:Envelope>")
                c.Response.ContentType = "text/xml; charset=utf-8"
                c.Response.KeepAlive = False ' an open connection from the other domain kills the NUnit agent at its end
                c.Response.OutputStream.Write(body, 0, body.Length)
                c.Response.Close()
            Loop
        Catch ex As HttpListenerException
        End Try
    End Sub

    <Test>
    Public Sub ProxiesCallWebServicesBasePlusTheirFileName()
        Dim port As Integer = FreePort()
        Dim site As String = Path.Combine(Path.GetTempPath(), "ws-proxy-" & port)

        m_Http = New HttpListener()
        m_Http.Prefixes.Add("http://localhost:" & port & "/ws/")
        m_Http.Start()
        m_Seen = New List(Of String)
        Dim server As New Threading.Thread(AddressOf Answer)
        server.IsBackground = True
        server.Start()
        Try
            ClientSite(Of Page)(site, "http://localhost:" & port & "/ws").CallTwoServices()
        Finally
            m_Http.Close()
            server.Join()
            Directory.Delete(site, True)
        End Try
        Assert.AreEqual({"/ws/MetaInfoService.asmx GetObjectNames", "/ws/DataPumpService.asmx GetDefaultValues"}, m_Seen.ToArray())
    End Sub
End Class
