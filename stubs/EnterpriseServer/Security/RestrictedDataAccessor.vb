' Stand-in for the product's server: EnterpriseServer.Security.RestrictedDataAccessor, which src/Core/DB.vb
' puts in front of Core.ServerDataAccessor.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Security

Namespace Security
    ''' <summary>
    ''' Passes every call to DataAccessor. Calls about one business object are refused with
    ''' AccessDeniedException when nobody is logged in or the employee has no right on that object;
    ''' GetSecurityManager, GetTranslator and GetObjectNames pass without log-in. The pumps it hands out
    ''' refuse Update when the employee may only read the object.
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
            Return New RestrictedDataPump With {.DataPump = DataAccessor.GetDataPump(objectName, type), .ObjectName = objectName}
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

    ''' <summary>Passes every call to DataPump; Update is refused when the employee may not update ObjectName.</summary>
    Public Class RestrictedDataPump
        Implements IDataPump

        Public Property DataPump As IDataPump
        Public Property ObjectName As String

        Public Property SessionFilters As FilterSet Implements IDataPump.SessionFilters
            Get
                Return DataPump.SessionFilters
            End Get
            Set(ByVal value As FilterSet)
                DataPump.SessionFilters = value
            End Set
        End Property

        Public Property FormFilters As FilterSet Implements IDataPump.FormFilters
            Get
                Return DataPump.FormFilters
            End Get
            Set(ByVal value As FilterSet)
                DataPump.FormFilters = value
            End Set
        End Property

        Public Property ExtraFilters As FilterSet Implements IDataPump.ExtraFilters
            Get
                Return DataPump.ExtraFilters
            End Get
            Set(ByVal value As FilterSet)
                DataPump.ExtraFilters = value
            End Set
        End Property

        Public Property SearchExpr As QExpr Implements IDataPump.SearchExpr
            Get
                Return DataPump.SearchExpr
            End Get
            Set(ByVal value As QExpr)
                DataPump.SearchExpr = value
            End Set
        End Property

        Public ReadOnly Property Filters As FilterInfo() Implements IDataPump.Filters
            Get
                Return DataPump.Filters
            End Get
        End Property

        Public Function GetPositionInfo(ByVal tableName As String) As PositionInfo Implements IDataPump.GetPositionInfo
            Return DataPump.GetPositionInfo(tableName)
        End Function

        Public Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing) Implements IDataPump.Fill
            DataPump.Fill(dataSet, lookupOnly, tableToFill)
        End Sub

        Public Sub PopulateDefaultValues(ByVal dataSet As DataSet) Implements IDataPump.PopulateDefaultValues
            DataPump.PopulateDefaultValues(dataSet)
        End Sub

        Public Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet Implements IDataPump.Update
            If Not PermissionLoader.Load(New ObjectInfo With {.Name = ObjectName}).CanUpdate Then
                Throw New AccessDeniedException(ObjectName, AccessType.Update, False)
            End If
            Return DataPump.Update(dataSet, inPlace)
        End Function

        Public Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = Nothing) As DataSet Implements IDataPump.ExecuteStoredProc
            Return DataPump.ExecuteStoredProc(name, messageParamName, messageParamOut, args, output_args, dataSet, inPlace, commandTimeout)
        End Function

        Public Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet Implements IDataPump.ExecuteStoredProcReturningDataSet
            Return DataPump.ExecuteStoredProcReturningDataSet(name, messageParamName, messageParamOut, args, output_args, dataSet, inPlace)
        End Function
    End Class
End Namespace
