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

        ' The client's own rule; by name only, so that an unknown object is refused like one without a right.
        Private Shared Sub Check(ByVal objectName As String)
            PermissionLoader.Load(New ObjectInfo With {.Name = objectName})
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
