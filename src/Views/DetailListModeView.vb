Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Edit

Namespace Views

    ''' <summary>
    ''' Provides data-binding code for controls bound to a many-to-many table in the unified mode.
    ''' </summary>
    ''' <remarks>
    ''' This class is the counterpart for <see cref="ListModeView"/> class specific to <see cref="SuportingTables.ManyToMany">
    ''' many-to-many tables</see>. For each record that can be displayed in the detail-list mode, the <see cref="DetailListModeView"/> accepts a record 
    ''' displayed in
    ''' the detail view. <see cref="DetailListModeView"/> duplicates some of the <see cref="ListModeView"/> to a greater extent.
    ''' </remarks>
    Friend Class DetailListModeView
        Inherits ViewBase

        Private m_DataView As DataView

        ''' <summary>
        ''' Creates a new instance of the <see cref="DetailListModeView"/> class.
        ''' </summary>
        ''' <param name="state">The DataEditState to which the view is attached.</param>
        ''' <param name="tableName">Name of the detail-list table.</param>
        Public Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            MyBase.New(state, tableName)
            Diag.Trace()
            ' The state must be a Detail state, and the view must be for a table other than the
            ' state's main table. The table must also exist in the data set, because it is indexed
            ' by name on the next lines.
            Diag.Assert(Me.State.Key.TableType = DBTableType.Detail, "DetailListModeView supports only DBTableType.List DataEditStates")
            Diag.Assert(tableName <> Me.State.Key.TableName, "cannot use main table with DetailListModeView")
            Diag.Assert(state.BusinessObject.DataSet.Tables.Contains(tableName), "table not found: {0}", tableName)
            ' The default view is taken once here; later calls always work on this same view
            ' instance.
            m_DataView = state.BusinessObject.DataSet.Tables(tableName).DefaultView
        End Sub

        ''' <summary>
        ''' Returns True if new rows may be added to the data view.
        ''' </summary>
        ''' <value>Returns True if new rows may be added to the data view.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanInsert() As Boolean
            Get
                ' Insert, update and delete flags follow the DataView settings only. The row-level
                ' delete permission is checked separately in ExecuteDelete.
                Return m_DataView.AllowNew
            End Get
        End Property

        ''' <summary>
        ''' Returns True if rows may be edited in the data view.
        ''' </summary>
        ''' <value>Returns True if rows may be edited in the data view.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                Return m_DataView.AllowEdit
            End Get
        End Property

        ''' <summary>
        ''' Returns True if rows may be deleted from the data view.
        ''' </summary>
        ''' <value>Returns True if rows may be deleted from the data view.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanDelete() As Boolean
            Get
                Return m_DataView.AllowDelete
            End Get
        End Property

        ''' <summary>
        ''' Always returns False because the DetailListModeView does not support moving to previous screenful.
        ''' </summary>
        ''' <value>The DetailListModeView does not support moving to previous screenful and always returns False.</value>
        ''' <remarks>
        ''' This property overrides the ViewBase property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanPage() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Queries the table for a range of records.
        ''' </summary>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function ExecuteSelect(ByVal sortExpression As String, _
            ByVal startRecord As Integer, ByVal maxRecords As Integer, _
            ByRef approxRecords As Integer) As System.Collections.IEnumerable

            Diag.Trace()
            ' An empty or missing sort expression keeps the current sort. Comparing first avoids
            ' resetting Sort when it already matches. The view is the table's DefaultView, so the
            ' new sort is seen by every other control bound to that view.
            If Not StringHelper.Nihil(sortExpression, False) AndAlso m_DataView.Sort <> sortExpression Then
                m_DataView.Sort = sortExpression
            End If
            Diag.Dbg("*** returning dataview with {0} rows", m_DataView.Count)
            ' The whole view is returned in one call. startRecord and maxRecords are ignored and
            ' approxRecords is left as passed in, which matches CanPage returning False.
            Return m_DataView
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

            ' A row that cannot be found, for example one already deleted or filtered out, yields
            ' 0 instead of an exception.
            Dim rowView As DataRowView = DataHelper.FindRowView(m_DataView, keys, False)
            If rowView Is Nothing Then Return 0
            If State.BusinessObject.AccessPermissions.CanDeleteRow(rowView.Row) Then
                ' This only marks the row deleted in the data set. Unlike
                ' ListModeView.ExecuteDelete, no business object Update is called here, and
                ' nothing is rejected on failure.
                rowView.Delete()
            Else
                Throw New AccessDeniedException(Me.TableName, AccessType.Delete, False)
            End If
            Return 1 'for compliance with the interface
        End Function

        ''' <summary>
        ''' Adds new record to the data view.
        ''' </summary>
        ''' <param name="values">An <strong>IDictionary</strong> interface which contains column names and values.</param>
        ''' <returns>The <strong>DataRowView</strong> representing the newly created row in the data view.</returns>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function AddNew(ByVal values As System.Collections.IDictionary) As Object
            Diag.Trace()
            Diag.Assert(values IsNot Nothing, "values not specified")
            ' The state is saved before the new row is created, so this save runs while the new
            ' row does not exist yet.
            State.Save()
            Dim rv As DataRowView = DataHelper.NewDetailRowView(m_DataView)
            Dim de As DictionaryEntry
            For Each de In values
                ' Values are assigned as given. There is no read-only skip and no DBNull fallback
                ' as in ExecuteUpdate, so a failing assignment propagates to the caller.
                rv(CStr(de.Key)) = de.Value
            Next
            Return rv
        End Function

        ''' <summary>
        ''' Cancels creation of the new row in the the data view.
        ''' </summary>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Sub CancelNew()
            Diag.Trace()
            Dim rv As DataRowView = DataHelper.GetNewRowView(m_DataView)
            ' Nothing happens when no new row is pending.
            If rv IsNot Nothing Then rv.CancelEdit()
        End Sub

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
            Diag.Assert(keys IsNot Nothing, "keys not specified")
            Diag.Assert(values IsNot Nothing, "values not specified")

            Dim rowView As DataRowView = DataHelper.FindRowView(m_DataView, keys, False)
            If rowView Is Nothing Then Return 0 'for compliance with the interface
            rowView.BeginEdit()
            Dim column As String
            For Each column In values.Keys
                ' Read-only columns in values are skipped without any error.
                If Not rowView.DataView.Table.Columns(column).ReadOnly Then
                    ' A Nothing value clears the field to DBNull.
                    If values(column) Is Nothing Then
                        Diag.Dbg("setting {0} = DBNull.Value", column)
                        rowView(column) = DBNull.Value
                    Else
                        Try
                            Diag.Dbg("setting {0} = '{1}'", column, values(column))
                            rowView(column) = values(column)
                        Catch e As Exception
                            Diag.Dbg("setting {0} = '{1}': invalid field format", column, values(column))
                            rowView(column) = DBNull.Value
                        End Try
                    End If
                End If
            Next
            ' The state is saved after all columns are written. The result is 1 no matter how many
            ' columns were actually changed.
            State.Save()
            Return 1
        End Function

    End Class

End Namespace
