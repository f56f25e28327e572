Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Edit

Namespace Views

    ''' <summary>
    ''' Provides data-binding code for main tables in the Unified mode and one-to-many tables. The behavior 
    ''' of the functions is different for each type of the table, but it is the same for one-to-many tables
    ''' and almost the same for all main tables.
    ''' </summary>
    Friend Class ListModeView
        Inherits ViewBase

        ''' <summary>
        ''' Creates a new instance of the <strong>ListModeView</strong> class.
        ''' </summary>
        ''' <param name="state">The DataEditState to which the view is attached.</param>
        ''' <param name="tableName">Name of a table for which the view is created.</param>
        Public Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            MyBase.New(state, tableName)
            Diag.Trace()
            ' Only a List state for the state's own main table is accepted.
            Diag.Assert(Me.State.Key.TableType = DBTableType.List, "ListModeView supports only DBTableType.List DataEditStates")
            Diag.Assert(tableName = Me.State.Key.TableName, "table name mismatch")
        End Sub

        ''' <summary>
        ''' Always returns False since inserts are not supported in List mode.
        ''' </summary>
        ''' <value>Returns False.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanInsert() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Always returns False since updating is not supported in List mode.
        ''' </summary>
        ''' <value>Returns False.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns True if rows may be deleted from the data view.
        ''' </summary>
        ''' <value>Returns True if rows may be deleted from the data view.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property. The derived class may set more specific permissions.
        ''' </remarks>
        Public Overrides ReadOnly Property CanDelete() As Boolean
            Get
                ' Only the view-level flag is checked here; ExecuteDelete also checks the
                ' permission for the individual row.
                Return MyBase.State.DataView.AllowDelete
            End Get
        End Property

        ''' <summary>
        ''' Always returns True since paging is the main feature of List mode
        ''' (and it is not supported in Insert and Edit modes).
        ''' </summary>
        ''' <value>Always returns True.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanPage() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Blocked method - cannot add new row in List mode.
        ''' </summary>
        ''' <param name="values">An <strong>IDictionary</strong> interface which contains column names and values.</param>
        ''' <returns>Never returns.</returns>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function AddNew(ByVal values As System.Collections.IDictionary) As Object
            Diag.Trace()
            Throw New NotSupportedException("AddNew is not supported for List mode")
        End Function

        ''' <summary>
        ''' Cancels creation of the new row in the default view of the table, if there is one.
        ''' </summary>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Sub CancelNew()
            Diag.Trace()
            ' The pending new row is looked up in the table's DefaultView, not in State.DataView.
            Dim rowView As DataRowView = DataHelper.GetNewRowView(State.BusinessObject.DataSet.Tables(TableName).DefaultView)
            If rowView IsNot Nothing Then rowView.CancelEdit()
        End Sub

        ''' <summary>
        ''' Checks whether the current position of the cursor within the data set, 
        ''' suppposedly controlled by the <see cref="BusinessObject.DataPump">DataPump</see>, is 
        ''' adequate to the requested range of records.
        ''' </summary>
        ''' <param name="posInfo">The <see cref="PositionInfo"/> to check</param>
        ''' <param name="startRecord">The number of the first record requested.</param>
        ''' <param name="maxRecords">The number of records requested.</param>
        ''' <param name="orderBy">The sort order of the requested data..</param>
        ''' <param name="currentDataSize">The number of records actually returned by the
        ''' <see cref="EnterpriseCommon.Core.BusinessObject">BusinessObject</see>.</param>
        ''' <returns>True if the data in the data set in not adequate to the request, therefore, if the new
        ''' portion of the data needs to be fetched.</returns>
        ''' <remarks>
        ''' <para>This method returns True if any of the following is true:</para>
        ''' <list type="number">
        ''' <item>The DataSet does not represent the current view position of the cursor, in other words, the
        ''' <see cref="BusinessObject.DataPump">DataPump</see> is unaware of the current position of the data in the
        ''' <see cref="DataSet"/>.</item>
        ''' <item>The range of required records lays outside of the range of currently viewed records.</item>
        ''' <item>The sorting order is not the same.</item>
        ''' </list>
        ''' </remarks>
        ''' <seealso cref="BusinessObject.DataPump"/>
        Private Shared Function ShouldChangeBlock(ByVal posInfo As PositionInfo, _
            ByVal startRecord As Integer, ByVal maxRecords As Integer, ByVal orderBy As String, _
            ByVal currentDataSize As Integer) As Boolean

            ' The loaded block is refetched when its position is unknown, the request starts
            ' before the block, the request reaches or passes the block's end, or the order
            ' changed. Example: a block starting at 0 with 50 rows serves start 40 with max 9,
            ' because 49 < 50. Start 40 with max 10 refetches, because 50 >= 50. The sum is
            ' computed in Long because maxRecords can be Integer.MaxValue.
            If posInfo.StartRecord < 0 OrElse posInfo.MaxRecords <= 0 Then
                ' DataPump is unaware
                Return True
            ElseIf startRecord < posInfo.StartRecord Then
                ' out of range
                Return True
            ElseIf CLng(startRecord) + maxRecords >= CLng(posInfo.StartRecord) + currentDataSize Then
                ' out of range
                Return True
            ElseIf orderBy <> posInfo.OrderBy Then
                ' order by changed
                Return True
            End If
            Return False

        End Function

        ''' <summary>
        ''' Advanced paging.
        ''' </summary>
        ''' <param name="startRecord">The number of the first record requested.</param>
        ''' <param name="maxRecords">The number of records requested.</param>
        ''' <param name="sortExpression">The sort order of the requested data..</param>
        ''' <param name="approxRecords">The total (approximate) number of records.</param>
        ''' <returns><strong>DataRowView</strong> collection representing current screenful.</returns>
        Private Function HandlePaging(ByVal startRecord As Integer, _
            ByVal maxRecords As Integer, ByVal sortExpression As String, _
            ByRef approxRecords As Integer) As System.Collections.IEnumerable

            Diag.Trace(startRecord, maxRecords, sortExpression)
            Dim posInfo As PositionInfo = State.BusinessObject.DataPump.GetPositionInfo(Me.TableName)

            ' The data in the pump might be incorrectly adjusted (due to deletes or inserts
            ' along with paging) or the new portion of data needs to be fetched. Moreover,
            ' the pump my be unaware of which portion of data is actually loaded into the data set.

            If ShouldChangeBlock(posInfo, startRecord, maxRecords, sortExpression, State.DataView.Count) Then
                ' (re-)fetch if there is a chance that data in the pump is incorrect
                Diag.Dbg("readjusting: posInfo.StartRecord = {0}, State.DataView.Count = {1}, posInfo.ApproxRecords = {2}", _
                    posInfo.StartRecord, State.DataView.Count, posInfo.ApproxRecords)
                posInfo.StartRecord = startRecord
                ' The block is at least ConfigSettings.BlockSize, so several small screenfuls are
                ' served from one fetch. Example: with a block size of 100 and maxRecords 10, rows
                ' 100 to 199 are loaded for startRecord 100.
                posInfo.MaxRecords = Math.Max(ConfigSettings.BlockSize, maxRecords)
                posInfo.OrderBy = sortExpression
                State.BusinessObject.Fill(Nothing)
                Diag.Dbg("adjusted: MaxRecords = {0}", posInfo.MaxRecords)
                Diag.Dbg("adjusted: posInfo.StartRecord = {0}, State.DataView.Count = {1}, posInfo.ApproxRecords = {2}", _
                    posInfo.StartRecord, State.DataView.Count, posInfo.ApproxRecords)
            End If

            Dim delta As Integer
            ' The approximate total is the pump's count of all matching rows, not only the loaded
            ' block, so the pager can reach later pages.
            approxRecords = posInfo.ApproxRecords

            ' ...calculating the delta (startRecord might an absolute position in the recordset).
            delta = startRecord - posInfo.StartRecord

            ' ...calculating the requested amount of records and checking if
            ' current slice of data contains at least these records.

            Dim requested As Integer = Math.Min(State.DataView.Count - delta, maxRecords)

            ' Zero or fewer means the request starts at or past the end of the loaded rows.
            ' Example: 30 loaded rows with delta 40 gives -10, so an empty array is returned.
            If requested <= 0 Then
                Return New DataRowView() {}
            End If

            ' The request is mapped to indexes inside the loaded block. Example: block start 100,
            ' startRecord 120, maxRecords 10 and 100 loaded rows give delta 20, requested Min(80,
            ' 10) = 10, and indexes 20 to 29.
            Dim result As New List(Of DataRowView)()
            Dim firstIndex As Integer = delta
            Dim lastIndex As Integer = delta + requested - 1

            ' Filling the output array with DataRowView objects.

            Dim i As Integer
            For i = firstIndex To lastIndex
                result.Add(State.DataView.Item(i))
            Next

            ' A fixed array of row views is returned, not the DataView itself.
            Return result.ToArray()

        End Function

        ''' <summary>
        ''' Queries the table for a range of records.
        ''' </summary>
        ''' <param name="startRecord">Zero-based index of the first record to be returned. 
        ''' A value less than zero is treated as zero.</param>
        ''' <param name="maxRecords">Maximum number of records to be read in this request.</param>
        ''' <param name="sortExpression">The sort order of the requested data..</param>
        ''' <param name="approxRecords">Total number of records in a table.</param>
        ''' <returns><strong>DataRowView</strong> collection representing current screenful.</returns>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function ExecuteSelect(ByVal sortExpression As String, _
            ByVal startRecord As Integer, ByVal maxRecords As Integer, ByRef approxRecords As Integer) _
            As System.Collections.IEnumerable

            Diag.Trace()
            Diag.Dbg("*** start rec - {0}, max recs - {1}", startRecord, maxRecords)

            ' Any value of startRecord below zero is treated as zero.
            ' A value of maxRecords below 1 is replaced with
            ' Integer.MaxValue, so that all available records are requested.

            If startRecord < 0 Then
                ' Negative start positions are clamped to the first record.
                startRecord = 0
            End If
            If maxRecords < 1 Then
                ' A maxRecords of 0 becomes Integer.MaxValue, meaning all records. With that
                ' value the range test in ShouldChangeBlock always triggers, so every such select
                ' refetches.
                maxRecords = Integer.MaxValue
            End If

            Return HandlePaging(startRecord, maxRecords, sortExpression, approxRecords)

        End Function

        ''' <summary>
        ''' Deletes the current record.
        ''' </summary>
        ''' <param name="keys">An <strong>IDictionary</strong> interface describing the
        ''' primary key value of the row to delete.</param>
        ''' <returns>The number of rows affected.</returns>
        ''' <exception cref="AccessDeniedException">Insufficient permissions to delete the record.</exception>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function ExecuteDelete(ByVal keys As System.Collections.IDictionary) As Integer
            Diag.Trace()
            Dim rowView As DataRowView = DataHelper.FindRowView(State.DataView, keys, False)
            If rowView Is Nothing Then Return 0
            ' EnterpriseCommon.Security.AccessPermissions class allows setting more specific
            ' permissions that permissions set up with the GUI.
            If State.BusinessObject.AccessPermissions.CanDeleteRow(rowView.Row) Then
                rowView.Delete()
                ' RejectChanges runs on the whole data set, so any other pending change in it is
                ' discarded along with this delete. The original exception is then rethrown.
                Try
                    State.BusinessObject.Update()
                Catch
                    ' an access update failure leaves the dataview in the modified state;
                    ' therefore, we have to reject the changes manually
                    State.BusinessObject.DataSet.RejectChanges()
                    Throw
                End Try
            Else
                Throw New AccessDeniedException(Me.TableName, AccessType.Delete, False)
            End If
            Return 1 'for compliance with the interface
        End Function

        ''' <summary>
        ''' Updates an existing record.
        ''' </summary>
        ''' <param name="keys">An <strong>IDictionary</strong> interface describing the
        ''' primary key value of the row to update. Although the primary key columns are specified in the table name,
        ''' any other columns may be used as well. In the future, updatable views will rely on this information
        ''' to correctly identify the record to be modified.</param>
        ''' <param name="values">An <strong>IDictionary</strong> interface which column names and values. 
        ''' The row identified by primary key value (<paramref name="keys"/>)
        ''' will updated according to this dictionary.</param>
        ''' <returns>The number of rows affected.</returns>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function ExecuteUpdate(ByVal keys As System.Collections.IDictionary, ByVal values As System.Collections.IDictionary) As Integer
            Diag.Trace()
            Dim rowView As DataRowView = DataHelper.FindRowView(State.DataView, keys, False)
            If rowView Is Nothing Then Return 0 'for compliance with the interface
            ' Values are written as given, with no read-only skip and no Nothing-to-DBNull
            ' mapping. EndEdit commits them to the row before Update sends them.
            rowView.BeginEdit()
            Dim column As String
            For Each column In values.Keys
                rowView(column) = values(column)
            Next
            rowView.EndEdit()
            State.BusinessObject.Update()
            Return 1
        End Function

    End Class

End Namespace
