Imports System.Web.Services.Protocols
Imports System.Data
Imports EnterpriseClient.WsMetaInfoNS
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.ErrorHandling
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace WS
    ''' <summary>
    ''' Implementation of <see cref="EnterpriseCommon.Core.IDataAccessor" /> interface for web services.
    ''' </summary>
    Friend Class WsDataAccessor : Implements IDataAccessor
        ''' <summary>
        ''' One proxy per accessor, prepared once in the constructor and reused by every call that
        ''' reaches the server.
        ''' </summary>
        Private m_WS As MetaInfoService

        ''' <summary>
        ''' Creates a <see cref="WsDataAccessor" /> object.
        ''' </summary>
        Public Sub New()
            m_WS = New MetaInfoService
            ' Must run before any call goes through the proxy.
            WsHelper.PrepareWebService(m_WS)
        End Sub

        ''' <summary>
        ''' Creates a <see cref="WsDataPump" /> object over a filtered database object (table or view).
        ''' </summary>
        ''' <param name="objectName">Name of the business object to create object info for.</param>
        ''' <param name="type">Type (Table or View) of the DB object for which the data pump is requested.</param>
        ''' <returns>Requested data pump.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetDataPump" />
        Public Function GetDataPump(ByVal objectName As String, ByVal type As DBTableType) As IDataPump Implements IDataAccessor.GetDataPump
            Diag.Trace(objectName, type)
            ' Every method that calls the server initializes the session first, on each call
            ' rather than once.
            WsHelper.InitSession(m_WS)
            Try
                ' WsDataPump receives only a Boolean: true for a table, false for any other type.
                Return New WsDataPump(Me, objectName, type = DBTableType.Table)
            Catch e As SoapException
                ' Only SoapException is translated. Other exceptions pass through unchanged.
                Throw ExceptionTransport.UnwrapException(e)
            End Try
        End Function

        ''' <summary>
        ''' Creates a web services lock wrapper.
        ''' </summary>
        ''' <param name="key">Filters used to perform a original data query.</param>
        ''' <param name="objectName">Name of the object to work over.</param>
        ''' <param name="tableName">Name of the table to work over.</param>
        ''' <param name="userName">The string being a display name of the user.</param>
        ''' <returns>Created locker instance.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetLocker" />
        Public Function GetLocker(ByVal key As FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String) As ILocker Implements IDataAccessor.GetLocker
            Diag.Trace(key, objectName, tableName, userName)
            ' This method makes no server call, so there is no session setup and no exception
            ' translation.
            Return New WsLocker(key, objectName, tableName, userName)
        End Function

        ''' <summary>
        ''' Retrieves business object meta information.
        ''' </summary>
        ''' <param name="objectName">Name of the business object to be described.</param>
        ''' <returns>Retrieved object meta information.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetObjectInfo" />
        Public Function GetObjectInfo(ByVal objectName As String) As ObjectInfo Implements IDataAccessor.GetObjectInfo
            Diag.Trace(objectName)
            WsHelper.InitSession(m_WS)
            Try
                ' The server returns serialized text. Deserialization errors are not caught here
                ' and propagate as they are.
                Return SimpleXmlSerializer.Deserialize(Of ObjectInfo)(m_WS.GetObjectInfo(objectName))
            Catch e As SoapException
                Throw ExceptionTransport.UnwrapException(e)
            End Try
        End Function

        ''' <summary>
        ''' Retrieves a schema of a business object data.
        ''' </summary>
        ''' <param name="objectName">Name of the business object to retrieve a schema for.</param>
        ''' <param name="type">Type of a schema to be retrieved.</param>
        ''' <returns>Requested schema.</returns>
        ''' <remarks>Even though <paramref name="type" /> is used as a enumeration constant for identifying a type
        ''' of retrieved schema (full or partial), <b>just an empty DataSet with a DataTable of a correct schema
        ''' (the types of fields should be valid) should be returned.</b></remarks>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetSchema" />
        Public Function GetSchema(ByVal objectName As String, ByVal type As DBTableType) As DataSet Implements IDataAccessor.GetSchema
            Diag.Trace(objectName, type)
            WsHelper.InitSession(m_WS)
            Try
                ' The enum is reduced to a Boolean: Table gives true, every other value gives
                ' false.
                Return m_WS.GetSchema(objectName, type = DBTableType.Table)
            Catch e As SoapException
                Throw ExceptionTransport.UnwrapException(e)
            End Try
        End Function

        ''' <summary>
        ''' Creates and returns a translator instance.
        ''' </summary>
        ''' <returns>Created translator instance.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetTranslator" />
        Public Function GetTranslator() As ITranslator Implements IDataAccessor.GetTranslator
            Diag.Trace()
            ' A new instance is created on every call, and it does not use this accessor's proxy.
            Return New WsTranslator
        End Function

        ''' <summary>
        ''' Creates and returns a security provider instance.
        ''' </summary>
        ''' <returns>Created provider instance.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetSecurityManager" />
        Public Function GetSecurityManager() As ISecurityManager Implements IDataAccessor.GetSecurityManager
            Diag.Trace()
            ' A new instance is created on every call, and it does not use this accessor's proxy.
            Return New WsSecurityManager
        End Function

        ''' <summary>
        ''' Retrieves list of object names which are available for current user.
        ''' </summary>
        ''' <returns>Array of object names.</returns>
        ''' <seealso cref="EnterpriseCommon.Core.IDataAccessor.GetObjectNames" />
        Public Function GetObjectNames() As String() Implements IDataAccessor.GetObjectNames
            Diag.Trace()
            WsHelper.InitSession(m_WS)
            Try
                Return m_WS.GetObjectNames()
            Catch ex As Exception
                ' Unlike the other methods, this one catches every exception, so transport errors
                ' also go through UnwrapException.
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
        End Function
    End Class
End Namespace
