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
        Return Run(Function() Translator(language).TranslateLabel(labelName))
    End Function

    ''' <summary>DefValue Nothing is the one-argument Translate (src/WS/WsTranslator.vb).</summary>
    <WebMethod(EnableSession:=True)>
    Public Function Translate(ByVal language As String, ByVal ObjID As String, ByVal DefValue As String) As String
        Return Run(Function() If(DefValue Is Nothing, Translator(language).Translate(ObjID), Translator(language).Translate(ObjID, DefValue)))
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function TranslateDataSet(ByVal language As String, ByVal ds As DataSet) As DataSet
        Return Run(Function()
                       Translator(language).Translate(ds)
                       Return ds
                   End Function)
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetLanguageList() As DataSet
        Return Run(Function() Accessor.GetTranslator().GetLanguageList())
    End Function
End Class
