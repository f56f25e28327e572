Imports System.Data
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util

Namespace Core
''' <summary>
''' Queues edits per field handler and runs the handlers in Flush, outside the ColumnChanging event.
''' It also gathers lookup tables to reload and handler errors for later retrieval.
''' </summary>
Public Class DataEventManager
    Friend Sub New()
    End Sub
    Friend Sub New(ByVal businessObject As IBusinessObject)
        m_BusinessObject = businessObject
    End Sub

    ''' <summary>pointer back to the Business Object</summary>
    Public Property BusinessObject() As IBusinessObject
        Get
            Return m_BusinessObject
        End Get
        Set(ByVal value As IBusinessObject)
            m_BusinessObject = value
        End Set
    End Property

#Region " Fields - dictionary mapping of field names to handlers "

    ''' <summary>add a field handler for a specified field name</summary>
    ''' <param name="tableName">name of master table</param>
    ''' <param name="handler">IFieldHandler to attach</param>
    Public Sub AddFieldHandler(ByVal tableName As String, ByVal handler As IFieldHandler)
        Diag.Trace(tableName, handler)

        ' tell the field how to get a reference to the businessobject
        handler.BusinessObject = m_BusinessObject

        ' stick handler in the table
        For Each fieldName As String In handler.FieldNames
            ' Keys take the form TableName.FieldName, and one handler may own several keys. A
            ' duplicate key is reported, but the later handler replaces the earlier one.
            Dim key As String = tableName & "." & fieldName

            If m_FieldHandlers.ContainsKey(key) Then
                Diag.Fail("duplicate field handler for {0}: was {1}, added {2}", _
                    key, m_FieldHandlers(key).GetType(), handler.GetType())
            End If

            ' add this handler
            m_FieldHandlers(key) = handler
        Next

        ' add a listener for this table
        AddNotification(tableName)
    End Sub

#Region " Notifications - respond to table updates "

    ''' <summary>initialize Notifications when table of lookup triggers exists</summary>
    ''' <remarks>This is used so that flush() is called before a table with lookup triggers is modified</remarks>
    Public Sub InitLookupTriggers()
        ' Tables with lookup trigger fields are hooked even when they have no field handlers, so
        ' their edits still reach CheckLookupTrigger.
        For Each tableInfo As EnterpriseCommon.Meta.TableInfo In m_BusinessObject.ObjectInfo.Tables
            If tableInfo.LookupTriggerFields IsNot Nothing AndAlso _
                    tableInfo.LookupTriggerFields.Length > 0 Then
                AddNotification(tableInfo.Name)
            End If
        Next
    End Sub

#End Region

#End Region

#Region " Changes / Flush code - processing that must be done after a series of events "

    ''' <summary>a store of changes yet to be processed</summary>
    ''' <remarks>set up here to store all the business objects, so we do not need to save the business object and field on changes.</remarks>
    Public Class RowValuePair
        Public m_row As DataRow
        Public m_value As Object

        Public Sub New(ByVal row As DataRow, ByVal value As Object)
            m_row = row
            m_value = value
        End Sub
    End Class

#Region " Flush - process the changes "

    ''' <summary>
    ''' flush the event queue.  Triggers changes in IFieldHandlers, which may in turn
    ''' cause the changes of rows and tables.
    ''' </summary>
    ''' <remarks>note that this may trigger events that call flush() when flushing begins, so we need to prevent flushing flush()</remarks>
    Public Sub Flush()
        Diag.Trace()

        ' record that we are flushing, to stop event processing while we process a Flush. A Flush
        ' called from inside another keeps the flag set for the outer one.
        Dim wasFlushing As Boolean = m_Flushing
        m_Flushing = True

        ' While m_Flushing is set, ColumnChanging queues nothing, so edits made by handlers are
        ' not requeued. Changes added by ForceChange or Cascade during a handler still extend the
        ' loop.
        Try
            ' keep processing events until there are no more events to process
            While m_Changes.Count <> 0
                ' make a list of changes, because m_changes may change if we
                ' make a change, and we don't want the collection to change during our
                ' for loop
                Dim changedFieldHandlers(m_Changes.Count - 1) As IFieldHandler
                ' Handlers may queue more changes while they run. The While loop picks these up on
                ' its next pass.
                m_Changes.Keys.CopyTo(changedFieldHandlers, 0)

                ' foreach currently outstanding change...
                For Each changedFieldHandler As IFieldHandler In changedFieldHandlers
                    Diag.Dbg("processing changes for {0} (table {1})", _
                        changedFieldHandler.GetType(), _
                        changedFieldHandler.TargetTable)

                    ' A handler that saved (a Flush inside it runs the queue) or reloaded the
                    ' record (Fill clears the queue) took this handler's pending change, so it is
                    ' not run here.
                    If Not m_Changes.ContainsKey(changedFieldHandler) Then Continue For

                    ' get the pending change
                    Dim changedFieldEvent As RowValuePair = m_Changes(changedFieldHandler)

                    ' remove it from the changes list
                    m_Changes.Remove(changedFieldHandler)
                    ' Only FieldHandlerException is collected for CheckAndClearErrors. Any other
                    ' exception leaves Flush, and Finally still discards the tables queued for
                    ' refresh.
                    Try
                        ' handle the field
                        changedFieldHandler.Handle(changedFieldEvent.m_row, changedFieldEvent.m_value)
                    Catch ex As FieldHandlerException
                        m_Errors.Add(ex.Message)
                    End Try
                Next

                ' record that we have performed updates
                m_HasChanges = True
            End While

            ' refresh needed tables
            For Each tableToRefresh As String In m_TablesToRefresh
                ' Each triggered table is refilled once per Flush, after all handlers have run.
                m_BusinessObject.DataPump.Fill(m_BusinessObject.DataSet, False, tableToRefresh)
            Next
            ' DataChange fires only when notifications are on and a change has been seen since the
            ' last event or since notifications were enabled.
            If m_EnableNotifications AndAlso m_HasChanges Then
                m_HasChanges = False
                OnDataChange(EventArgs.Empty)
            End If
        Finally
            ' stop recording an pending flush operation (ensure this is called even if we catch an exception during flush)
            m_Flushing = wasFlushing

            ' we've processed the lookup tables now, so erase the table from our list of tables needing refresh
            m_TablesToRefresh.Clear()
        End Try
    End Sub

#End Region

    ''' <summary>record an event that data has changed</summary>
    ''' <param name="row">DataRow where change occurred</param>
    ''' <param name="columnName">name of column which changed</param>
    Public Sub Cascade(ByVal row As DataRow, ByVal columnName As String)
        AddChange(row, columnName)
    End Sub

#Region " RecalculationEvents - test-related functions "

    Public Sub Clear()
        ' Drops only the queued handler events. Tables queued for refresh and collected errors are
        ' kept.
        m_Changes.Clear()
    End Sub

#End Region

#Region " Errors - process / store errors encoutered during a flush "

    Public Function CheckAndClearErrors() As String()
        ' Each error is returned once; the next call sees only errors raised after this one.
        Dim errors() As String = m_Errors.ToArray()
        m_Errors.Clear()
        Return errors
    End Function

#End Region

#End Region

#Region " Local Methods "

    ''' <summary>process a DataColumnChangeEvent</summary>
    ''' <param name="sender">DataTable where change occurred</param>
    ''' <param name="e">DataColumnChangeEventArgs containing details of the event</param>
    Private Sub ColumnChanging(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Diag.Trace(sender, e)

        Diag.Dbg("{0}.{1}: new value = <{2}>", e.Column.Table.TableName, e.Column.ColumnName, e.ProposedValue)

        ' record that there may be changes that need to be processed on Flush().
        ' this keeps us out of the state where the DataEventManager doesn't know there
        ' are pending changes (thinking the user has changed their mind)
        If m_EnableNotifications Then m_HasChanges = True

        ' if this object is obsolete, don't process any more data events
        If m_Obsolete Then
            Diag.Dbg("obsolete DataEventManager, ignoring")
            Exit Sub
        End If

        ' ignore events where the value hasn't changed
        If e.ProposedValue IsNot Nothing AndAlso e.ProposedValue.Equals(e.Row(e.Column)) Then
            ' A Nothing proposed value is never treated as unchanged. DBNull proposed over DBNull
            ' counts as unchanged and is ignored.
            Diag.Dbg("ignoring change (value unchanged)")
            Return
        End If

        ' if we're flushing don't issue any more interest
        If Not m_Flushing Then
            Diag.Dbg("recording change")
            ' During Flush this branch also skips CheckLookupTrigger, so lookup tables affected
            ' only by handler edits are not queued for refresh.
            AddChange(e.Row, e.Column.ColumnName)
        Else
            Diag.Dbg("ignoring change (flushing)")
        End If
    End Sub

    ''' <summary>force a field handler to be run on a record</summary>
    ''' <param name="row">DataRow of interest</param>
    ''' <param name="columnName">name of column which changed</param>
    Public Sub ForceChange(ByVal row As DataRow, ByVal columnName As String)
        AddChange(row, columnName)
    End Sub

#Region " Obsolete Objects Code - handling obsolete data-events managers "

    ''' <summary>Mark this DataEventManager as obsolete so it stops processing events</summary>
    Public Sub MarkAsObsolete()
        ' Once obsolete, the idle hook is removed and ColumnChanging ignores edits. ForceChange
        ' and Cascade still reach AddChange, which asserts.
        m_Obsolete = True
        If m_IdleManager IsNot Nothing Then
            RemoveHandler m_IdleManager.Idle, AddressOf IdleManager_Idle
        End If
    End Sub

#End Region

    ''' <summary>see if a change in a master table has hit a lookup trigger</summary>
    ''' <param name="masterTableName">table being updated</param>
    ''' <param name="columnName">column in table being updated</param>
    ''' <remarks>If a change is found, add an entry to the TablesToRefresh list</remarks>
    Private Sub CheckLookupTrigger(ByVal masterTableName As String, ByVal columnName As String)
        Dim triggeredTableName As String = m_BusinessObject.ObjectInfo.GetTableInfo(masterTableName).GetLookupTriggerTable(columnName)
        If Not StringHelper.Nihil(triggeredTableName, False) Then
            ' A table is listed once, so it is refilled only once per Flush however many trigger
            ' columns change.
            If Not m_TablesToRefresh.Contains(triggeredTableName) Then
                Diag.Dbg("adding lookup-triggered table: {0}", triggeredTableName)
                m_TablesToRefresh.Add(triggeredTableName)
            End If
        End If
    End Sub

    ''' <summary>indicate that there are changes to be processed</summary>
    ''' <param name="row">row which has suffered the change</param>
    ''' <param name="columnName">name of column which changed</param>
    Private Sub AddChange(ByVal row As DataRow, ByVal columnName As String)
        Diag.Trace(row, columnName)
        Diag.Assert(Not m_Obsolete, "adding change to an obsolete DataEventManager")

        ' check whether the change triggers a lookup table refresh
        CheckLookupTrigger(row.Table.TableName, columnName)

        ' if we have a field handler on this field...
        Dim key As String = row.Table.TableName & "." & columnName
        ' The lookup trigger check above runs even for fields without a handler.
        If Not m_FieldHandlers.ContainsKey(key) Then
            ' ignore changes if the object has no IFieldhandler attached
            Diag.Dbg("ignoring change (no handlers): {0}", key)
            Return
        End If

        ' get the fieldhandler
        Dim fieldHandler As IFieldHandler = m_FieldHandlers(key)

        ' if there's an IFieldHandler for this update, and we don't already have a change queued...
        If Not m_Changes.ContainsKey(fieldHandler) Then
            ' add it to the queue...
            Diag.Dbg("adding change event to queue: {0}", key)
            ' When called from ColumnChanging, row(columnName) still holds the value from before
            ' the edit, so the queued value is the old one. A later edit routed to the same
            ' handler keeps the first queued pair.
            m_Changes.Add(fieldHandler, New RowValuePair(row, row(columnName)))
        Else
            Diag.Dbg("change evnent already in queue: {0}", key)
        End If

    End Sub

    ' when the idle manager tells us the user is idle...
    Private Sub IdleManager_Idle(ByVal sender As Object, ByVal e As EventArgs)
        ' ...fire any pending events
        If Not m_Obsolete Then
            ' The idle signal is the usual point at which queued edits are processed.
            Flush()
        End If
    End Sub

#End Region

#Region " Data Changes (Flush complete) "

    Protected Sub OnDataChange(ByVal e As EventArgs)
        RaiseEvent DataChange(Me, e)
    End Sub

    Public Event DataChange As EventHandler

#End Region

#Region " Properties and Private members "

    ''' <summary>a collection of fields whose values have changed</summary>
    Friend ReadOnly Property FieldHandlers() As IDictionary(Of String, IFieldHandler)
        Get
            Return m_FieldHandlers
        End Get
    End Property

    ''' <summary>the IIdleManager used to signal changes</summary>
    Public Property IdleManager() As IIdleManager
        Get
            Return m_IdleManager
        End Get
        Set(ByVal value As IIdleManager)
            ' Reassigning the same manager does nothing, so the handler is never attached twice.
            ' The old manager is unhooked before the new one is hooked.
            If Not m_IdleManager Is value Then
                If Not m_IdleManager Is Nothing Then
                    RemoveHandler m_IdleManager.Idle, AddressOf IdleManager_Idle
                End If
                m_IdleManager = value
                If Not m_IdleManager Is Nothing Then
                    AddHandler m_IdleManager.Idle, AddressOf IdleManager_Idle
                End If
            End If
        End Set
    End Property
    Private m_FieldHandlers As New Dictionary(Of String, IFieldHandler)
    Private m_IdleManager As IIdleManager
    Private m_BusinessObject As IBusinessObject

#Region " Notifications - respond to table updates "

    ''' <summary>add a notification the specified table has changed</summary>
    ''' <param name="tableName">name of table being observed</param>
    Private Sub AddNotification(ByVal tableName As String)
        ' if the notification doesn't yet exist, add it
        If Not m_WatchedTables.Contains(tableName) Then
            ' add the table
            m_WatchedTables.Add(tableName)

            ' listen for the table to be updated
            AddHandler Me.BusinessObject.DataSet.Tables(tableName).ColumnChanging, AddressOf Me.ColumnChanging
        End If
    End Sub

    ''' <summary>turn notifications on or off for this object</summary>
    Public Property EnableNotifications() As Boolean
        Get
            Return m_EnableNotifications
        End Get
        Set(ByVal value As Boolean)
            ' Enabling hooks ColumnChanging on every current table. Disabling leaves the hooks in
            ' place and only stops change marking and DataChange.
            If value = m_EnableNotifications Then Return
            m_EnableNotifications = value
            ' The pending flag resets on every toggle, so edits made before enabling never raise
            ' DataChange.
            m_HasChanges = False
            If Not m_EnableNotifications Then Return
            For Each dt As DataTable In m_BusinessObject.DataSet.Tables
                AddNotification(dt.TableName)
            Next
        End Set
    End Property
    Private m_WatchedTables As New List(Of String)
    Private m_Flushing As Boolean = False
    Private m_Changes As New Dictionary(Of IFieldHandler, RowValuePair)
    Private m_Obsolete As Boolean = False

#End Region

#Region " Errors - process / store errors encoutered during a flush "

    Private m_Errors As New List(Of String)
    Private m_EnableNotifications As Boolean = False
    Private m_HasChanges As Boolean = False

#End Region

#Region " TablesToRefresh - additional tables to refresh after recalculations "

    Private m_TablesToRefresh As New List(Of String)

#End Region

#End Region

End Class

End Namespace
