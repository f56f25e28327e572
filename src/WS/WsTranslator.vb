Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports WsTranslationNS = EnterpriseClient.WsTranslationNS
Imports System.Web.Services.Protocols

Namespace WS
    ''' <summary>
    ''' Implements ITranslator by forwarding each call to one translation web service proxy and
    ''' turning SOAP faults into the exceptions returned by ExceptionTransport.UnwrapException.
    ''' </summary>
    Friend Class WsTranslator
        Implements ITranslator

        ''' <summary>
        ''' The proxy is created and prepared once here, while InitSession runs again before every
        ''' request.
        ''' </summary>
        Public Sub New()
            m_WS = New WsTranslationNS.TranslationService
            WsHelper.PrepareWebService(m_WS)
        End Sub

        ''' <summary>
        ''' This one proxy serves every call made for the lifetime of this instance.
        ''' </summary>
        Private m_WS As WsTranslationNS.TranslationService
        ''' <summary>
        ''' Texts are requested in English until Language is set.
        ''' </summary>
        Private m_Language As SupportedLanguage = SupportedLanguage.EN

        ''' <summary>
        ''' Requests send this value's enum member name, so EN is sent as "EN".
        ''' </summary>
        Public Property Language() As SupportedLanguage Implements ITranslator.Language
            Get
                Return m_Language
            End Get
            Set(ByVal Value As SupportedLanguage)
                m_Language = Value
            End Set
        End Property

        ''' <summary>
        ''' Only the "Translation" table is replaced, and it must exist in both the sent and the
        ''' returned data set. Other tables in the reply are ignored.
        ''' </summary>
        Public Sub Translate(ByVal ds As System.Data.DataSet) Implements ITranslator.Translate
            WsHelper.InitSession(m_WS)
            Dim tmpDS As System.Data.DataSet
            Try
                ' The reply is a separate DataSet, and ds is changed only by the two steps below.
                tmpDS = m_WS.TranslateDataSet(m_Language.ToString(), ds)
            Catch ex As SoapException
                ' The SoapException itself is not rethrown; the exception built by UnwrapException
                ' is thrown in its place.
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
            ' Clearing first means Merge adds only the reply's rows, so old rows do not survive or
            ' mix with them.
            ds.Tables("Translation").Clear()
            ds.Tables("Translation").Merge(tmpDS.Tables("Translation"))
        End Sub

        Public Function Translate(ByVal ObjID As String) As String Implements ITranslator.Translate
            WsHelper.InitSession(m_WS)
            Try
                ' Passes Nothing as the default text.
                Return m_WS.Translate(m_Language.ToString(), ObjID, Nothing)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        ''' <summary>
        ''' DefValue goes to the service unchanged, and the service picks what comes back when there
        ''' is no translation.
        ''' </summary>
        Public Function Translate(ByVal ObjID As String, ByVal DefValue As String) As String Implements ITranslator.Translate
            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.Translate(m_Language.ToString(), ObjID, DefValue)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        ''' <summary>
        ''' Unlike the other calls, this one sends no language.
        ''' </summary>
        Public Function GetLanguageList() As System.Data.DataSet Implements ITranslator.GetLanguageList
            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.GetLanguageList()
            Catch ex As Web.Services.Protocols.SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function

        ''' <summary>
        ''' With no access modifier, this class method is Public.
        ''' </summary>
        Function TranslateLabel(ByVal LabelName As String) As String Implements ITranslator.TranslateLabel
            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.TranslateLabel(m_Language.ToString(), LabelName)
            Catch ex As Web.Services.Protocols.SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

        End Function
    End Class
End Namespace
