' Client for a SOAP lock service, bound to one record key, object, table and user fixed at
' construction. Each Lock call reattaches session cookies, passes bLock and those values to the
' service and returns its Boolean answer. A SoapException is rethrown as the unwrapped exception.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports WsLockNS = EnterpriseClient.WsLockNS
Imports System.Web.Services.Protocols

Namespace WS
    Friend Class WsLocker
        Implements ILocker

        Sub New(ByVal key As EnterpriseCommon.Core.FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String)

            m_WS = New WsLockNS.LockService()
            WsHelper.PrepareWebService(m_WS)
            ' The key is converted to a jagged array once, here, and that array is what every Lock
            ' call sends.
            m_Key = key.ToJaggedArray()
            m_ObjectName = objectName
            m_TableName = tableName
            m_UserName = userName
        End Sub


        Private m_Key As String()()

        Private m_ObjectName As String

        Private m_TableName As String

        Private m_UserName As String

        Private m_WS As WsLockNS.LockService

        Public Function Lock(ByVal bLock As Boolean) As Boolean Implements ILocker.Lock
            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.Lock(m_Key, m_ObjectName, m_TableName, m_UserName, bLock)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function
    End Class
End Namespace
