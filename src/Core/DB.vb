' Builds configured business objects from an object name through a shared data accessor, and
' answers whether an object may be selected. GetBusinessObject takes the schema, data pump and
' metadata from DataAccessor, hands the pump its session, form and extra filters, and wraps them
' in a BusinessObject. It then attaches the idle manager, permissions, actions and extenders, plus
' field handlers and a validator for edit views, and finally fills the object or prepares a new
' record. The DataAccessor getter runs InitDataAccessor on every read, which builds an accessor
' from configuration only while none is held, so assigning the property before the first read
' bypasses configuration.
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Discovery
Imports EnterpriseClient.Edit


Namespace Core


    ''' <summary>
    ''' DB provides access to underlining objects 
    ''' through the active fabric
    ''' </summary>
    ''' <remarks></remarks>
    Public Class DB

        ''' <summary>
        ''' Returns the CanSelect permission loaded for the object's metadata; an
        ''' AccessDeniedException from either lookup yields False, while any other exception reaches
        ''' the caller.
        ''' </summary>
        Public Shared Function IsAccessible(ByVal objectName As String) As Boolean
            Diag.Trace(objectName)
            ObjectFactory.EnsureAssemblyRegistered()
            Dim info As ObjectInfo
            Dim sec As EnterpriseCommon.Security.IAccessPermissions
            Try
                info = DataAccessor.GetObjectInfo(objectName)
                sec = EnterpriseCommon.Security.PermissionLoader.Load(info)
                Return sec.CanSelect
            Catch ex As EnterpriseCommon.Security.AccessDeniedException
                Diag.Dbg("caught AccessDeniedException")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the data object as requested.
        ''' </summary>
        ''' <param name="objectName">Name of the object to return. Corresponds to meta file name.</param>
        ''' <param name="formFilters">Additional filters to apply to required data.</param>
        ''' <param name="type">Whether table should be opened for edit, view or omni.</param>
        ''' <param name="mode">Whether table should be created new or used existing one. In latter case the table is filled in</param>
        ''' <param name="extraFilters">Filters to be ORed to the session filters specifying deleted and undeleted records.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetBusinessObject(ByVal objectName As String, ByVal formFilters As FilterSet, ByVal type As DBTableType, ByVal mode As DBTableMode, Optional ByVal extraFilters As FilterSet = Nothing) As IBusinessObject
            Diag.Trace(objectName, formFilters, mode)
            ObjectFactory.EnsureAssemblyRegistered()

            Diag.Assert(objectName IsNot Nothing, "null objectName")
            ' New records are only allowed for edit views: a List request must use Existing mode,
            ' so List with New fails this assertion.
            Diag.Assert(type = DBTableType.EditView OrElse mode = DBTableMode.Existing, "unable to create new record in List mode")

            Dim schema As DataSet
            Dim dataPump As IDataPump
            Dim objInfo As ObjectInfo
            ' All three lookups go through the DataAccessor property, so the first call here may
            ' create the accessor.
            schema = DataAccessor.GetSchema(objectName, type)
            dataPump = DataAccessor.GetDataPump(objectName, type)
            objInfo = DataAccessor.GetObjectInfo(objectName)

            ' set filters to data pump

            Dim sessionFilters As New FilterSet
            ' The pump gets the result of Clone rather than the session's own set, and a missing
            ' set is replaced by an empty FilterSet, so none of the three pump filters is Nothing.
            If SessionData.ActiveInstance.SessionFilters IsNot Nothing Then
                sessionFilters = SessionData.ActiveInstance.SessionFilters.Clone
            End If

            Dim fFilters As New FilterSet
            If formFilters IsNot Nothing Then
                fFilters = formFilters.Clone
            End If

            Dim eFilters As New FilterSet
            If extraFilters IsNot Nothing Then
                eFilters = extraFilters.Clone
            End If

            dataPump.SessionFilters = sessionFilters
            dataPump.FormFilters = fFilters
            dataPump.ExtraFilters = eFilters

            Dim bo As New BusinessObject(schema, dataPump, objInfo, type)

            ' Without a factory no idle manager is assigned here; with one, each call gets a fresh
            ' manager from CreateIdleManager.
            If s_IdleManagerFactory IsNot Nothing Then
                bo.DataEventManager.IdleManager = s_IdleManagerFactory.CreateIdleManager
            End If

            bo.AccessPermissions = EnterpriseCommon.Security.PermissionLoader.Load(objInfo)

            ' List objects get neither field handlers nor a validator.
            If type = DBTableType.EditView Then
                LoadFieldHandlers(objInfo, bo.DataEventManager)
                bo.Validator = EnterpriseCommon.Validation.ValidatorLoader.Load(objInfo)
            End If

            If objInfo.Actions IsNot Nothing Then
                Dim loader As New ObjectLoader(Of IAction)("action")
                bo.Actions = loader.LoadObjects(objInfo.Actions)
            End If

            If objInfo.Extenders IsNot Nothing Then
                Dim loader As New ObjectLoader(Of IObjectExtender)("object-extender")
                Dim oe As IObjectExtender() = loader.LoadObjects(objInfo.Extenders)
                ' One extender is used directly, several are wrapped in a CompositeObjectExtender,
                ' and an empty result leaves Extender unassigned here.
                If oe.Length = 1 Then
                    bo.Extender = oe(0)
                ElseIf oe.Length > 1 Then
                    Dim coe As New CompositeObjectExtender
                    coe.ObjectExtenders = oe
                    bo.Extender = coe
                End If
            End If

            If mode = DBTableMode.Existing Then
                ' Lists are paged: the first table's position info is set to start at record 0 and
                ' take ConfigSettings.BlockSize records, e.g. records 0 to 49 when the block size
                ' is 50, before Fill runs.
                If type = DBTableType.List Then
                    ' Set up the page parameters
                    Dim pi As PositionInfo
                    pi = bo.DataPump.GetPositionInfo(bo.DataSet.Tables(0).TableName)
                    pi.StartRecord = 0
                    pi.MaxRecords = ConfigSettings.BlockSize
                End If
                bo.Fill(Nothing)
            ElseIf mode = DBTableMode.New Then
                bo.PrepareForNewRecord()
            End If

            Return bo
        End Function

        ''' <summary>
        ''' Creates the field handlers according to metainformation given.
        ''' </summary>
        ''' <param name="objInfo"></param>
        ''' <param name="eventManager"></param>
        ''' <remarks></remarks>
        Private Shared Sub LoadFieldHandlers(ByVal objInfo As ObjectInfo, ByVal eventManager As DataEventManager)
            Diag.Trace(objInfo, eventManager)

            ' An object without field handler metadata keeps an event manager with no handlers
            ' added.
            If objInfo.FieldHandlers Is Nothing Then
                Diag.Dbg("no field handlers for {0}", objInfo.Name)
                Exit Sub
            End If

            Dim loader As New ObjectLoader(Of IFieldHandler)("field-handler")
            Dim handlers As IFieldHandler() = loader.LoadObjects(objInfo.FieldHandlers)

            Diag.Dbg("{0} field handlers for {1}", handlers.Length, objInfo.Name)
            For Each handler As IFieldHandler In handlers
                Diag.Dbg("handler: {0}", handler.GetType)
                Diag.Assert(handler.TargetTable IsNot Nothing, "target table not specified for field handler {0}", handler.GetType)
                ' Comma and semicolon both separate table names and are not trimmed, so "Orders,
                ' Lines" registers the same handler for "Orders" and " Lines", and a doubled
                ' separator passes an empty name.
                Dim tables() As String = handler.TargetTable.Split(",;".ToCharArray)
                For Each table As String In tables
                    eventManager.AddFieldHandler(table, handler)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Attempts to create the direct data accessor instance.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Sub InitDataAccessor()
            ' Returns at once when an accessor is already held, whether built earlier or assigned
            ' through the DataAccessor setter.
            If s_DataAccessor IsNot Nothing Then Return
            Dim strUseDirectAccessor As String = Config.GetSetting("UseDirectDataAccessor", "true")

            ' The setting defaults to "true" and is compared trimmed and case-insensitively: "
            ' True " selects the direct path, while "yes" or "false" selects the web service
            ' accessor.
            If strUseDirectAccessor Is Nothing _
                    OrElse strUseDirectAccessor.Trim.ToLower <> "true" _
                    Then
                s_DataAccessor = New WS.WsDataAccessor()
            Else
                ' Direct access loads the server assembly from ConfigSettings.ServerAssemblyPath,
                ' creates its ServerDataAccessor, and stores a RestrictedDataAccessor whose
                ' DataAccessor property is set to that inner instance, so callers only hold the
                ' restricted one.
                Dim serverAssembly As Reflection.Assembly
                serverAssembly = Reflection.Assembly.LoadFrom(ConfigSettings.ServerAssemblyPath)
                Dim serverDataAccessorType As Type = serverAssembly.GetType("EnterpriseServer.Core.ServerDataAccessor")
                Diag.Assert(serverDataAccessorType IsNot Nothing, "unable to find ServerDataAccessor class")

                Dim serverDataAccessor As IDataAccessor
                serverDataAccessor = CType(Activator.CreateInstance(serverDataAccessorType), IDataAccessor)

                Dim restrictedDataAccessorType As Type = serverAssembly.GetType("EnterpriseServer.Security.RestrictedDataAccessor")
                Diag.Assert(restrictedDataAccessorType IsNot Nothing, "unable to find RestrictedDataAccessor class")

                s_DataAccessor = CType(Activator.CreateInstance(restrictedDataAccessorType), IDataAccessor)
                ReflectionHelper.SetProperty(s_DataAccessor, "DataAccessor", serverDataAccessor)
            End If
        End Sub
        ''' <summary>
        ''' Shared across all callers; Nothing means the next DataAccessor read builds one from
        ''' configuration.
        ''' </summary>
        Private Shared s_DataAccessor As IDataAccessor = Nothing


        ''' <summary>
        ''' Gets and sets the data accessor
        ''' </summary>
        Public Shared Property DataAccessor() As EnterpriseCommon.Core.IDataAccessor
            Get
                InitDataAccessor()
                Return s_DataAccessor
            End Get
            Set(ByVal value As EnterpriseCommon.Core.IDataAccessor)
                s_DataAccessor = value
            End Set
        End Property

        ''' <summary>
        ''' Gets and sets the IdleManagerFactory responsible for handling the idle time.
        ''' </summary>
        Public Shared Property IdleManagerFactory() As IIdleManagerFactory
            Get
                Return s_IdleManagerFactory
            End Get

            Set(ByVal value As IIdleManagerFactory)
                s_IdleManagerFactory = value
            End Set
        End Property
        ''' <summary>
        ''' Starts as Nothing, so business objects get no idle manager until a factory is assigned;
        ''' changing it affects only objects created afterward.
        ''' </summary>
        Private Shared s_IdleManagerFactory As IIdleManagerFactory = Nothing
    End Class

End Namespace
