' Stand-in for the product's server: EnterpriseServer.Security.RestrictedDataAccessor, which src/Core/DB.vb
' puts in front of Core.ServerDataAccessor.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Security

Namespace Security
    ''' <summary>
    ''' Passes every call to DataAccessor. Calls about one business object are refused with
    ''' AccessDeniedException when nobody is logged in or the employee has no right on that object;
    ''' GetSecurityManager, GetTranslator and GetObjectNames pass without log-in.
    ''' </summary>
    Public Class RestrictedDataAccessor
        Implements IDataAccessor

        Public Property DataAccessor As IDataAccessor

        Private Shared Sub Check(ByVal objectName As String)
            Dim s As SessionData = SessionData.ActiveInstance
            If Not s.LoggedIn OrElse s.Permissions Is Nothing OrElse Not s.Permissions.ContainsKey(objectName) Then
                Throw New AccessDeniedException(objectName, AccessType.Select, False)
            End If
        End Sub

        Public Function GetDataPump(ByVal objectName As String, ByVal type As DBTableType) As IDataPump Implements IDataAccessor.GetDataPump
            Check(objectName)
            Return DataAccessor.GetDataPump(objectName, type)
        End Function

        Public Function GetLocker(ByVal key As FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String) As ILocker Implements IDataAccessor.GetLocker
            Check(objectName)
            Return DataAccessor.GetLocker(key, objectName, tableName, userName)
        End Function

        Public Function GetObjectInfo(ByVal objectName As String) As ObjectInfo Implements IDataAccessor.GetObjectInfo
            Check(objectName)
            Return DataAccessor.GetObjectInfo(objectName)
        End Function

        Public Function GetSchema(ByVal objectName As String, ByVal type As DBTableType) As DataSet Implements IDataAccessor.GetSchema
            Check(objectName)
            Return DataAccessor.GetSchema(objectName, type)
        End Function

        Public Function GetTranslator() As ITranslator Implements IDataAccessor.GetTranslator
            Return DataAccessor.GetTranslator()
        End Function

        Public Function GetSecurityManager() As ISecurityManager Implements IDataAccessor.GetSecurityManager
            Return DataAccessor.GetSecurityManager()
        End Function

        Public Function GetObjectNames() As String() Implements IDataAccessor.GetObjectNames
            Return DataAccessor.GetObjectNames()
        End Function
    End Class
End Namespace
