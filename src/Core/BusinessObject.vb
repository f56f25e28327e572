Imports EnterpriseCommon.Diagnostics

Namespace Core

''' <summary>
''' Holds one object's DataSet, data pump, metadata, actions and extender. Every instance adds a
''' weak reference to a shared list, so live objects can be listed without keeping them alive.
''' </summary>
Friend Class BusinessObject
    Implements IBusinessObject

    ''' <summary>
    ''' Shared by all instances. Entries for collected objects stay here until
    ''' GetLiveBusinessObjects removes them.
    ''' </summary>
    Private Shared s_BusinessObjects As New List(Of WeakReference)

    Private Sub New()
        ' The manager is created before any data is assigned. InitLookupTriggers waits for the
        ' public constructor because it needs ObjectInfo and DataSet.
        m_DataEventManager = New DataEventManager(Me)
        m_Actions = New IAction() {}
        ' A default extender and DetailTable apply until the caller replaces them.
        m_Extender = New DefaultObjectExtender()
        m_TableType = EnterpriseCommon.Core.DBTableType.DetailTable
        s_BusinessObjects.Add(New WeakReference(Me))
    End Sub

    Public Sub New(ByVal dataSet As DataSet, ByVal dataPump As EnterpriseCommon.Core.IDataPump, ByVal objectInfo As EnterpriseCommon.Meta.ObjectInfo, ByVal tableType As EnterpriseCommon.Core.DBTableType)
        Me.New()
        m_DataSet = dataSet
        m_DataPump = dataPump
        m_ObjectInfo = objectInfo
        m_TableType = tableType
        ' Must run after DataSet and ObjectInfo are assigned. It reads ObjectInfo.Tables and hooks
        ' ColumnChanging on DataSet tables by name.
        m_DataEventManager.InitLookupTriggers()
    End Sub

    Public Shared Function GetLiveBusinessObjects() As BusinessObject()
        ' Forces a full collection on every call, so objects with no strong references drop out of
        ' the result.
        GC.Collect()                     ' clean up, if possible
        Dim liveObjects As New List(Of BusinessObject)
        Dim deadWeakRefs As New List(Of WeakReference)
        For Each wr As WeakReference In s_BusinessObjects
            If wr.IsAlive Then
                liveObjects.Add(DirectCast(wr.Target, BusinessObject))
            Else
                deadWeakRefs.Add(wr)
            End If
        Next
        ' Dead entries are removed after the loop because a List cannot change while For Each
        ' enumerates it.
        For Each wr As WeakReference In deadWeakRefs
            s_BusinessObjects.Remove(wr)
        Next
        Return liveObjects.ToArray
    End Function

    ''' <summary>determine if we should be using the extender</summary>
    ''' <remarks>set up so we only need to call this to determine which bit of the extender code we should use</remarks>
    Private Function ShouldUseExtender() As Boolean
        ' MasterTable uses AppliesToList. Every other table type uses AppliesToDetail.
        If m_TableType = EnterpriseCommon.Core.DBTableType.MasterTable Then
            Return m_Extender.AppliesToList
        End If
        Return m_Extender.AppliesToDetail
    End Function

    ''' <summary>
    ''' Follows the same Filling, Clear, Fill, Filled order as Fill, but passes True with no table
    ''' name. Unlike Fill, it leaves queued DataEvents in place.
    ''' </summary>
    Public Sub PrepareForNewRecord()
        ' get default values for the row
        m_DataPump.PopulateDefaultValues(m_DataSet)
        If (ShouldUseExtender()) Then
            m_Extender.Filling(Me)
        Else
            Diag.Dbg("not using extender (filling)")
        End If
        ' Clear removes the rows of every table before the refill, so unsaved edits are lost.
        m_DataSet.Clear()
        m_DataPump.Fill(m_DataSet, True, Nothing)

        If (ShouldUseExtender()) Then
            m_Extender.Filled(Me)
        Else
            Diag.Dbg("not using extender (filling)")
        End If
    End Sub

    ''' <summary>the client-side DataSet</summary>
    Public Property DataSet() As DataSet Implements IBusinessObject.DataSet
        Get
            Return m_DataSet
        End Get
        Set(ByVal value As DataSet)
            m_DataSet = value
        End Set
    End Property

    ''' <summary>the DataPump used to process this object</summary>
    Public Property DataPump() As EnterpriseCommon.Core.IDataPump Implements IBusinessObject.DataPump
        Get
            Return m_DataPump
        End Get
        Set(ByVal value As EnterpriseCommon.Core.IDataPump)
            m_DataPump = value
        End Set
    End Property

    ''' <summary>Metadata associated with this object</summary>
    Public Property ObjectInfo() As EnterpriseCommon.Meta.ObjectInfo Implements IBusinessObject.ObjectInfo
        Get
            Return m_ObjectInfo
        End Get
        Set(ByVal value As EnterpriseCommon.Meta.ObjectInfo)
            m_ObjectInfo = value
        End Set
    End Property

    ''' <summary>the DataEvent processor, used when the screen is loading</summary>
    Public ReadOnly Property DataEventManager() As DataEventManager Implements IBusinessObject.DataEventManager
        Get
            Return m_DataEventManager
        End Get
    End Property

    ''' <summary>Access permissions on this business object</summary>
    Public Property AccessPermissions() As EnterpriseCommon.Security.IAccessPermissions Implements IBusinessObject.AccessPermissions
        Get
            Return m_AccessPermissions
        End Get
        Set(ByVal value As EnterpriseCommon.Security.IAccessPermissions)
            m_AccessPermissions = value
        End Set
    End Property

    ''' <summary>the validator used on this object</summary>
    Public Property Validator() As EnterpriseCommon.Validation.IValidator Implements IBusinessObject.Validator
        Get
            Return m_Validator
        End Get
        Set(ByVal value As EnterpriseCommon.Validation.IValidator)
            m_Validator = value
        End Set
    End Property

#Region " Actions - Custom Server-Side Actions "

    ''' <summary>action associated with this business object</summary>
    Public Property Actions() As IAction() Implements IBusinessObject.Actions
        Get
            Return m_Actions
        End Get
        Set(ByVal value As IAction())
            m_Actions = value
        End Set
    End Property

    Public Property Extender() As IObjectExtender Implements IBusinessObject.Extender
        Get
            Return m_Extender
        End Get
        Set(ByVal value As IObjectExtender)
            m_Extender = value
        End Set
    End Property

    Public Property TableType() As EnterpriseCommon.Core.DBTableType Implements IBusinessObject.TableType
        Get
            Return m_TableType
        End Get
        Set(ByVal value As EnterpriseCommon.Core.DBTableType)
            m_TableType = value
        End Set
    End Property

#End Region

    Public Property SupressValidation() As Boolean Implements IBusinessObject.SupressValidation
        Get
            Return m_SupressValidation
        End Get
        Set(ByVal value As Boolean)
            m_SupressValidation = value
        End Set
    End Property

    ''' <summary>validate a row</summary>
    ''' <param name="row">DataRow to be validated</param>
    Public Sub Validate(ByVal row As DataRow) Implements IBusinessObject.Validate
        Diag.Trace(row)
        m_Validator.Validate(row)
    End Sub

    ''' <summary>Fill specified table with data. If the table name is not given, fill the whole DataSet</summary>
    ''' <param name="tableToFill">Name of table to be filled</param>
    Public Sub Fill(Optional ByVal tableToFill As String = Nothing) Implements IBusinessObject.Fill
        ' flush existing DataEvents, to avoid thrashing when we refresh lookups
        m_DataEventManager.Clear()

        ' assert all pre-processing needed before filling the bo
        If ShouldUseExtender() Then
            m_Extender.Filling(Me)
        Else
            Diag.Dbg("not using extender (filling)")
        End If

        ' fill the specified table
        If tableToFill Is Nothing Then
            m_DataSet.Clear()
        End If
        ' False with a table name reloads only that table, and Nothing reloads all of them. Only a
        ' whole fill empties every table first; a single table is left to the pump.
        m_DataPump.Fill(m_DataSet, False, tableToFill)

        ' assert all post processing needed after filling the bo
        If ShouldUseExtender() Then
            m_Extender.Filled(Me)
        Else
            Diag.Dbg("not using extender (filled)")
        End If
    End Sub

    ''' <summary>Reload the Lookup tables</summary>
    Public Sub ReloadLookupTables() Implements IBusinessObject.ReloadLookupTables
        ' process pending DataEvents before we refresh lookups
        m_DataEventManager.Flush()

        ' get complete set of lookup tables
        m_DataPump.Fill(m_DataSet, True, Nothing)
    End Sub

    ''' <summary>
    ''' Queued field events are flushed first, so changes made by handlers are included in the save.
    ''' </summary>
    Public Sub Update() Implements IBusinessObject.Update
        ' push all pending data changes to the dataset
        Me.Flush()

        ' perform update
        Dim changes As DataSet = m_DataSet.GetChanges()
        Dim updatedDataSet As DataSet
        Try
            ' If the save fails, AcceptChanges is never reached, so the DataSet keeps its pending
            ' changes and the exception is rethrown.
            updatedDataSet = m_DataPump.Update(m_DataSet, False)
        Catch ex As Exception
            Diag.Dbg("error saving data to DB: {0}: {1}", ex.GetType(), ex.Message)
            Throw
        End Try
        ' The first AcceptChanges marks local edits as saved. The second clears the modified state
        ' that the Merge itself introduces.
        m_DataSet.AcceptChanges()
        If updatedDataSet IsNot Nothing Then
            ' DB may have generated some values: copy them back to the DataSet
            m_DataSet.Merge(updatedDataSet)
            m_DataSet.AcceptChanges()
        End If
    End Sub

#Region " Actions "

    ''' <summary>
    ''' Runs queued field events now instead of waiting for the idle signal.
    ''' </summary>
    Public Sub Flush() Implements IBusinessObject.Flush
        ' first, process all the waiting events
        Me.DataEventManager.Flush()
    End Sub

    ''' <summary>indicate whether an action is a DB action</summary>
    ''' <param name="name">action name</param>
    ''' <returns>if OnDB is set, then True else False</returns>
    Public Function IsDBAction(ByVal name As String) As Boolean Implements IBusinessObject.IsDBAction
        ' The first action with a matching name wins.
        For Each action As IAction In m_Actions
            If action.Name = name Then
                Return action.OnDB
            End If
        Next
        ' An unknown name is reported through Diag.Fail and treated as not a DB action.
        Diag.Fail("unable to locate the action: {0}", name)
        Return False
    End Function

    ''' <summary>Perform a named action</summary>
    ''' <param name="name">action name</param>
    ''' <param name="row">row on which to perform the action</param>
    ''' <param name="additionalParams">additional parameters</param>
    ''' <param name="outputParams">output parameters</param>
    ''' <param name="needFlush">should any errors be flushed at the end of the transaction (default true)</param>
    Public Function PerformAction(ByVal name As String, _
                        ByVal row As DataRow, _
                        Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                        Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                        Optional ByVal needFlush As Boolean = True) As IAction _
                            Implements IBusinessObject.PerformAction
        For Each action As IAction In m_Actions
            If action.Name = name Then
                ' and run the action
                action.Perform(Me, row, additionalParams, outputParams)

                ' return the action supplied
                Return action
            End If
        Next
        ' An unknown name returns Nothing after Diag.Fail, so callers must check the result before
        ' using it.
        Diag.Fail("unable to locate the action: {0}", name)
        Return Nothing
    End Function

#End Region

    Public Function GetDataView(ByVal masterRow As System.Data.DataRow, ByVal name As String) As System.Data.DataView Implements IBusinessObject.GetDataView
        Diag.Trace(masterRow, name)

        ' the * suffix indicates that they want the view associated with a DetailTable.
        ' in the codegen we don't distinguish detail tables from view tables, so we have
        ' to reference the view tables by name (prefixing the detail name with a *)
        Dim tableName As String = name
        ' A leading * is stripped only to find the table. The view filter lookup below still uses
        ' the name with the * included.
        If tableName.StartsWith("*") Then tableName = tableName.Substring(1)
        Diag.Dbg("tableName: {0}", tableName)
        ' The table must exist in the DataSet, because the collection returns Nothing for an
        ' unknown name. masterRow must not be Nothing either.
        Dim view As System.Data.DataView = m_DataSet.Tables(tableName).DefaultView

        Dim vfi As EnterpriseCommon.Meta.ViewFilterInfo = m_ObjectInfo.GetTableInfo(masterRow.Table.TableName).GetViewFilterInfo(name)
        If vfi IsNot Nothing Then
            Dim vf As New ViewFilter(vfi)
            view.RowFilter = vf.GetFilterString(masterRow)
        Else
            ' Without filter metadata, the shared DefaultView shows all rows again. This also
            ' clears a filter set earlier, including one from FilterTable.
            view.RowFilter = ""
        End If
        Diag.Dbg("view.RowFilter: {0}", view.RowFilter)

        Return view
    End Function

    Public Sub ForceChange(ByVal row As DataRow, ByVal columnName As String) Implements IBusinessObject.ForceChange
        m_DataEventManager.ForceChange(row, columnName)
    End Sub

    ''' <summary>Mark this DataEventManager as obsolete so it stops processing events</summary>
    Public Sub MarkAsObsolete() Implements IBusinessObject.MarkAsObsolete
        m_DataEventManager.MarkAsObsolete()
    End Sub

    ''' <summary>
    ''' An unknown table name is ignored. An invalid filter expression leaves the previous RowFilter
    ''' in place instead of throwing.
    ''' </summary>
    Public Sub FilterTable(ByVal tableName As String, ByVal filter As String) Implements IBusinessObject.FilterTable
        Diag.Trace(tableName, filter)
        If Not m_DataSet.Tables.Contains(tableName) Then
            Diag.Dbg("table not found")
            Return
        End If
        Dim view As DataView = m_DataSet.Tables.Item(tableName).DefaultView
        Dim orig As String = view.RowFilter
        Try
            view.RowFilter = filter
        Catch ex As Exception
            Diag.Dbg("bad filter: {0}: {1}", ex.GetType(), ex.Message)
            view.RowFilter = orig
        End Try
    End Sub

    Private m_DataSet As DataSet
    ''' <summary>the Data Pump used to process this object</summary>
    Private m_DataPump As EnterpriseCommon.Core.IDataPump

    ''' <summary>class to proces changes as they occur</summary>
    Private m_DataEventManager As DataEventManager

    ''' <summary>Metadata associated with this object</summary>
    Private m_ObjectInfo As EnterpriseCommon.Meta.ObjectInfo

    Private m_StartRecord As Integer = -1
    Private m_MaxRecords As Integer = -1

    ''' <summary>
    ''' A StandardValidator and DefaultAccessPermissions exist from construction, so Validate works
    ''' without any assignment.
    ''' </summary>
    Private m_Validator As EnterpriseCommon.Validation.IValidator = New EnterpriseCommon.Validation.StandardValidator()

    ''' <summary>action associated with this business object</summary>
    Private m_Actions() As IAction

    Private m_Extender As IObjectExtender
    Private m_AccessPermissions As EnterpriseCommon.Security.IAccessPermissions = New EnterpriseCommon.Security.DefaultAccessPermissions()
    Private m_TableType As EnterpriseCommon.Core.DBTableType
    Private m_SupressValidation As Boolean = False

End Class

End Namespace
