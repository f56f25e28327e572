' Stand-in host: serves the web-service stand-in site (stubs/EnterpriseWS) on localhost, in place of the
' IIS site the product's web services run in (Debian's xsp4 does not start on this Mono).
' Usage: mono EnterpriseWSHost.exe [siteDir] [port]   (defaults: "site" next to this exe, appSetting "Port")
Imports System.Net
Imports System.Web
Imports System.Web.Hosting

Module Program
    ''' <summary>The site's SiteHost, which Serve hands every request to.</summary>
    Private s_Host As SiteHost

    Function Main(ByVal args As String()) As Integer
        Dim siteDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "site")
        If args.Length > 0 Then siteDir = args(0)
        Dim port As String = System.Configuration.ConfigurationManager.AppSettings("Port")
        If args.Length > 1 Then port = args(1)
        siteDir = IO.Path.GetFullPath(siteDir)

        ' The site's AppDomain loads SiteHost from the copy of this exe in siteDir/bin.
        s_Host = CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", siteDir), SiteHost)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://localhost:" & port & "/")
        listener.Start()
        Console.WriteLine("Serving {0} at http://localhost:{1}/", siteDir, port)
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Threading.ThreadPool.QueueUserWorkItem(AddressOf Serve, ctx)
        Loop
    End Function

    ''' <summary>Answers one request (state: its HttpListenerContext) through the site.</summary>
    Private Sub Serve(ByVal state As Object)
        Dim ctx As HttpListenerContext = CType(state, HttpListenerContext)
        Try
            Dim req As HttpListenerRequest = ctx.Request
            Dim headers As New List(Of String())
            For Each name As String In req.Headers.AllKeys
                headers.Add({name, req.Headers(name)})
            Next
            Dim body As New IO.MemoryStream
            req.InputStream.CopyTo(body)
            Dim path As String = req.Url.AbsolutePath
            Dim query As String = req.Url.Query.TrimStart("?"c)
            Dim r As SiteResponse = s_Host.Process(req.HttpMethod, path.TrimStart("/"c), query, headers.ToArray(), body.ToArray())

            Dim res As HttpListenerResponse = ctx.Response
            res.StatusCode = r.Status
            For Each h As String() In r.Headers
                Select Case h(0).ToLowerInvariant()
                    Case "content-length", "transfer-encoding", "connection", "keep-alive", "server"
                    Case "content-type"
                        res.ContentType = h(1)
                    Case Else
                        res.Headers.Add(h(0), h(1))
                End Select
            Next
            ' Each connection is closed after its response: one left open by a client's second AppDomain was seen to
            ' bring the client process down at its end.
            res.KeepAlive = False
            res.ContentLength64 = r.Body.Length
            res.OutputStream.Write(r.Body, 0, r.Body.Length)
            res.Close()
        Catch ex As Exception
            Console.Error.WriteLine(ex)
            Try
                ctx.Response.StatusCode = 500
                ctx.Response.Close()
            Catch
            End Try
        End Try
    End Sub
End Module

''' <summary>Status, headers and body of one response, carried back from the site's AppDomain.</summary>
<Serializable()>
Public Class SiteResponse
    Public Status As Integer = 200
    Public Headers As New List(Of String())
    Public Body As Byte()
End Class

''' <summary>Lives in the site's AppDomain and runs each request through ASP.NET.</summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Process(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As String()(), ByVal body As Byte()) As SiteResponse
        Dim wr As New ListenerWorkerRequest(verb, page, query, headers, body)
        HttpRuntime.ProcessRequest(wr)
        wr.Done.WaitOne()
        wr.Response.Body = wr.Output.ToArray()
        Return wr.Response
    End Function
End Class

''' <summary>Hands a request's method, headers and body to ASP.NET and collects status, headers and body.</summary>
Public Class ListenerWorkerRequest
    Inherits SimpleWorkerRequest

    Private m_Verb As String
    Private m_Headers As String()()
    Private m_Body As Byte()
    Public Response As New SiteResponse
    Public Output As New IO.MemoryStream
    Public Done As New Threading.ManualResetEvent(False)

    Public Sub New(ByVal verb As String, ByVal page As String, ByVal query As String, ByVal headers As String()(), ByVal body As Byte())
        MyBase.New(page, query, IO.TextWriter.Null)
        m_Verb = verb
        m_Headers = headers
        m_Body = body
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return m_Verb
    End Function

    Public Overrides Function GetUnknownRequestHeader(ByVal name As String) As String
        For Each h As String() In m_Headers
            If String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase) Then Return h(1)
        Next
        Return Nothing
    End Function

    Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
        Return GetUnknownRequestHeader(GetKnownRequestHeaderName(index))
    End Function

    Public Overrides Function GetUnknownRequestHeaders() As String()()
        Dim unknown As New List(Of String())
        For Each h As String() In m_Headers
            If GetKnownRequestHeaderIndex(h(0)) < 0 Then unknown.Add(h)
        Next
        Return unknown.ToArray()
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return m_Body
    End Function

    Public Overrides Function GetPreloadedEntityBodyLength() As Integer
        Return m_Body.Length
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return m_Body.Length
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function ReadEntityBody(ByVal buffer As Byte(), ByVal size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(ByVal statusCode As Integer, ByVal statusDescription As String)
        Response.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(ByVal index As Integer, ByVal value As String)
        Response.Headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(ByVal name As String, ByVal value As String)
        Response.Headers.Add({name, value})
    End Sub

    Public Overrides Sub SendResponseFromMemory(ByVal data As Byte(), ByVal length As Integer)
        Output.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Done.Set()
    End Sub
End Class
