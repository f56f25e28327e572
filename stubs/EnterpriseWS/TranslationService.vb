' Stand-in for the product's TranslationService web service (proxy: src/WsTranslationNS). Its SOAP namespace
' (ProxyNamespace.Translation) is read from that proxy at build time, see EnterpriseWS.vbproj.
Imports EnterpriseCommon.Core

<WebService(Namespace:=ProxyNamespace.Translation)>
Public Class TranslationService
    Inherits WebService

    Private Shared Function Translator(ByVal language As String) As ITranslator
        Dim t As ITranslator = Accessor.GetTranslator()
        t.Language = CType([Enum].Parse(GetType(SupportedLanguage), language, True), SupportedLanguage)
        Return t
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function TranslateLabel(ByVal language As String, ByVal labelName As String) As String
        Try
            Return Translator(language).TranslateLabel(labelName)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    ''' <summary>DefValue Nothing is the one-argument Translate (src/WS/WsTranslator.vb).</summary>
    <WebMethod(EnableSession:=True)>
    Public Function Translate(ByVal language As String, ByVal ObjID As String, ByVal DefValue As String) As String
        Try
            If DefValue Is Nothing Then Return Translator(language).Translate(ObjID)
            Return Translator(language).Translate(ObjID, DefValue)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function TranslateDataSet(ByVal language As String, ByVal ds As DataSet) As DataSet
        Try
            Translator(language).Translate(ds)
            Return ds
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetLanguageList() As DataSet
        Try
            Return Accessor.GetTranslator().GetLanguageList()
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function
End Class
