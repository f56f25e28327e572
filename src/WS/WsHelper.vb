' Shared helpers for SOAP proxies. PrepareWebService rebases a proxy's URL onto the configured
' base address and enables default credentials, and InitSession, called before each request,
' attaches the session cookie container.
Imports EnterpriseCommon
Imports EnterpriseCommon.Diagnostics

Namespace WS
    Friend Class WsHelper
        Private Const DefaultWebServicesBase As String = "http://localhost/Enterprise/EnterpriseWS/"

        ''' <summary>
        ''' Read from the WebServicesBase setting on every access, falling back to the built-in
        ''' default, and it always ends in a slash, so a setting of "svc" gives "svc/".
        ''' </summary>
        Public Shared ReadOnly Property WebServicesBase() As String
            Get
                Dim s As String = EnterpriseCommon.Configuration.Config.GetSetting("WebServicesBase")
                If s Is Nothing Then
                    s = DefaultWebServicesBase
                End If

                If Not s.EndsWith("/") Then
                    s += "/"
                End If

                Return s
            End Get
        End Property

        Public Shared Sub PrepareWebService(ByVal ws As System.Web.Services.Protocols.SoapHttpClientProtocol)
            Diag.Trace(ws)

            ws.UseDefaultCredentials = True

            ' Only the last path segment of the generated URL survives, so
            ' ".../x/LockService.asmx" becomes base plus "LockService.asmx", and a URL without a
            ' slash is appended whole.
            Dim s As String = ws.Url
            Dim lastIndex As Integer = s.LastIndexOf("/")
            If lastIndex >= 0 Then
                ws.Url = WebServicesBase + s.Substring(lastIndex + 1)
            Else
                ws.Url = WebServicesBase + s
            End If
        End Sub

        Public Shared Sub InitSession(ByVal ws As System.Web.Services.Protocols.SoapHttpClientProtocol)
            Diag.Trace(ws)

            ws.CookieContainer = Util.InterningSessionWrapper(Of System.Net.CookieContainer).Item
        End Sub
    End Class
End Namespace
