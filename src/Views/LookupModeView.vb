Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Edit

Namespace Views

    ''' <summary>
    ''' Provides data-binding code for controls bound to a many-to-one table 
    ''' that can be edited on a screen requesting editing of the main record.
    ''' </summary>
    ''' <remarks>
    ''' This class overrides methods from the <see cref="ViewBase"/> class to apply the
    ''' appropriate behavior on any given event. Therefore, the comments in this section specify only the behavior
    ''' of <strong>LookupModeView</strong> that differs from the <see cref="ViewBase"></see> class. Refer
    ''' to the comments in that class to find the complete interface of <strong>LookupModeView</strong> class around
    ''' the calls to these methods.
    ''' </remarks>
    Friend Class LookupModeView
        Inherits ViewBase

        Private m_MasterName As String
        Private m_RelationName As String

        ''' <summary>
        ''' The two arrays are parallel: index i pairs a lookup-table column with a master-table
        ''' column from the same relation field, and both have one element per field.
        ''' </summary>
        Private m_LookupColumns As String() 'in the lookup table
        Private m_MasterColumns As String() 'in the master table
        ''' <summary>
        ''' When the master is the state's main table this is the state's data view, so the state's
        ''' current filter applies. Otherwise it is the master table's default view.
        ''' </summary>
        Private m_MasterDataView As DataView

        ''' <summary>
        ''' Creates a new instance of the <strong>LookupModeView</strong> class.
        ''' </summary>
        ''' <param name="state">The DataEditState to which the view is attached.</param>
        ''' <param name="masterName">Name of the master table that holds the lookup relation.</param>
        ''' <param name="lookupName">Name of the lookup relation.</param>
        Public Sub New(ByVal state As IDataEditState, ByVal masterName As String, ByVal lookupName As String)
            ' No table name is given to the base class. InitTables sets TableName to the
            ' relation's target table.
            MyBase.New(state)
            Diag.Trace()
            m_MasterName = masterName
            m_RelationName = lookupName
            Diag.Assert(Me.State.Key.TableType = DBTableType.Detail, _
                "LookupModeView supports only DBTableType.Detail DataEditStates")
            Diag.Assert(Me.TableName <> Me.State.Key.TableName, _
                "cannot use the main table of DataEditState as lookup")
            ' InitTables must run before any select, because it fills the column arrays and the
            ' master view that Wrap uses.
            InitTables()
        End Sub

        ''' <summary>
        ''' Returns never-changing value False, since LookupModeView does not support inserts.
        ''' </summary>
        ''' <value>This property always returns False.</value>
        ''' <remarks>
        ''' This property overrides the <see cref="ViewBase.CanInsert"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanInsert() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns never-changing value False, since LookupModeView does not support updating.
        ''' </summary>
        ''' <value>This property always returns False.</value>
        ''' <remarks>
        ''' This property overrides the <see cref="ViewBase.CanUpdate"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns never-changing value False, since LookupModeView does not support deleting.
        ''' </summary>
        ''' <value>This property always returns False.</value>
        ''' <remarks>
        ''' This property overrides the <see cref="ViewBase.CanDelete"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanDelete() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns False, since the view presumes all required records are requested.
        ''' </summary>
        ''' <value>This property always returns False.</value>
        ''' <remarks>
        ''' This property overrides the <see cref="ViewBase.CanPage"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanPage() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Initializes the tables.
        ''' </summary>
        ''' <remarks>
        ''' Retrieves information on columns actually bound to the table using the 
        ''' <see cref="IDataEditState.BusinessObject">
        ''' BusinessObject</see> metadata.
        ''' </remarks>
        Private Sub InitTables()

            Dim info As TableInfo = Me.State.BusinessObject.ObjectInfo.GetTableInfo(m_MasterName)
            Diag.Assert(info IsNot Nothing, "master table not found: {0}", m_MasterName)
            Dim lookupInfo As LookupRelationInfo
            ' The first relation whose name matches is used; later ones with the same name are
            ' ignored.
            For Each lookupInfo In info.LookupRelations
                If lookupInfo.Name = m_RelationName Then

                    ' Setting up the column names.

                    Me.TableName = lookupInfo.TargetTable

                    Dim numFields As Integer = lookupInfo.Fields.Length
                    ' ReDim with numFields - 1 gives exactly numFields elements.
                    ReDim m_LookupColumns(numFields - 1)
                    ReDim m_MasterColumns(numFields - 1)
                    Dim i As Integer
                    For i = 0 To numFields - 1
                        ' Target names the column in the lookup table, and Name names the column
                        ' in the master table.
                        m_LookupColumns(i) = lookupInfo.Fields(i).Target
                        m_MasterColumns(i) = lookupInfo.Fields(i).Name
                    Next

                    Diag.Dbg("{0}.{1}: masterColumns = <{2}>, lookupColumns = <{3}>", _
                   m_MasterName, m_RelationName, String.Join(", ", m_MasterColumns), String.Join(", ", m_LookupColumns))

                    ' Retrieving the data view of the master - this needs to be done
                    ' only once.

                    If m_MasterName = Me.State.Key.TableName Then
                        m_MasterDataView = Me.State.DataView
                    Else
                        m_MasterDataView = Me.State.BusinessObject.DataSet.Tables(m_MasterName).DefaultView
                    End If

                    ' Returning on a match is the normal path. Falling out of the loop means the
                    ' relation is missing and Diag.Fail is reached.
                    Exit Sub 'reaching this point is normal

                End If
            Next
            Diag.Fail("no lookup relation {0} for table {1} in object {2}", _
                m_RelationName, m_MasterName, Me.State.BusinessObject.ObjectInfo.Name)

        End Sub

        ''' <summary>
        ''' if the lookup table is in a detail relation with the master table, this function
        ''' wraps and fixes the problem with associating detail tables (each detail row has no
        ''' associated master row because of the current filter applied to master).
        ''' </summary>
        ''' <param name="dataView">The table to check.</param>
        ''' <returns>Fixed list</returns>
        Private Function WrapDataView(ByVal dataView As DataView) As System.Collections.IEnumerable

            Diag.Dbg("fixing lookup view {0}.{1}: masterColumns = <{2}>, lookupColumns = <{3}>", _
                    m_MasterName, m_RelationName, String.Join(", ", m_MasterColumns), String.Join(", ", m_LookupColumns))

            ' Every call builds a new table, so changes to the returned view never reach the data
            ' set.
            Return LookupViewWrapper.Wrap(dataView, m_MasterDataView, m_LookupColumns, m_MasterColumns)

        End Function

        ''' <summary>
        ''' Blocked method - cannot add new row in Lookup mode because the BO does not support
        ''' updates.
        ''' </summary>
        ''' <param name="values">An <strong>IDictionary</strong> interface which contains column names and values.</param>
        ''' <returns>Never returns.</returns>
        ''' <exception cref="NotSupportedException">Always thrown</exception>
        ''' <remarks>
        ''' This method overrides the <see cref="ViewBase.AddNew"/> method.
        ''' </remarks>
        Public Overrides Function AddNew(ByVal values As System.Collections.IDictionary) As Object
            Diag.Trace()
            Throw New NotSupportedException("AddNew is not supported for Lookup mode")
        End Function

        ''' <summary>
        ''' Blocked method - cannot add new row in Lookup mode because the BO does not support
        ''' updates.
        ''' </summary>
        ''' <exception cref="NotSupportedException">Always thrown</exception>
        ''' <remarks>
        ''' This method overrides the <see cref="ViewBase.CancelNew"/> method.
        ''' </remarks>
        Public Overrides Sub CancelNew()
            Diag.Trace()
            ' Unlike the other views, this throws instead of doing nothing when no new row exists.
            Throw New NotSupportedException("CancelNew is not supported for Lookup mode")
        End Sub

        ''' <summary>
        ''' Retrieves the portion of the lookup table related to the master table.
        ''' </summary>
        ''' <param name="sortExpression">The sort order of the requested data..</param>
        ''' <param name="startRecord">Zero-based index of the first record to be returned.</param>
        ''' <param name="maxRecords">Maximum number of records to be read in this request.</param>
        ''' <param name="approxRecords">Total number of records in a table.</param>
        ''' <returns><strong>DataRowView</strong> collection representing current screenful.</returns>
        ''' <remarks>
        ''' This method overrides the <see cref="ViewBase.ExecuteSelect"/> method. Startrecord and maxRecords
        ''' arguments are not used.
        ''' </remarks>
        Public Overrides Function ExecuteSelect(ByVal sortExpression As String, _
            ByVal startRecord As Integer, ByVal maxRecords As Integer, _
            ByRef approxRecords As Integer) As System.Collections.IEnumerable

            Diag.Trace()
            ' The lookup rows come from the state's current row, so they change when the current
            ' row changes.
            Dim dataView As DataView = State.BusinessObject.GetDataView(State.RowView.Row, Me.TableName)
            ' The sort is applied before wrapping. Wrap copies rows in view order, so the copy
            ' keeps this order, with placeholder rows placed in front.
            If Not StringHelper.Nihil(sortExpression, False) AndAlso dataView.Sort <> sortExpression Then
                dataView.Sort = sortExpression
            End If
            Diag.Dbg("*** wrapping dataview with {0} rows", dataView.Count)
            ' startRecord, maxRecords and approxRecords are not used; every related row is
            ' returned at once.
            Return WrapDataView(dataView)

        End Function

        ''' <summary>
        ''' Blocked method - cannot delete a row in Lookup mode because the BO does not support
        ''' updates.
        ''' </summary>
        ''' <param name="keys">An <strong>IDictionary</strong> interface describing the
        ''' primary key value of the row to delete.</param>
        ''' <returns>Never returns.</returns>
        ''' <exception cref="NotSupportedException">Always thrown</exception>
        ''' <remarks>
        ''' This method overrides the ViewBase method.
        ''' </remarks>
        Public Overrides Function ExecuteDelete(ByVal keys As System.Collections.IDictionary) As Integer
            Diag.Trace()
            Throw New NotSupportedException("ExecuteDelete is not supported for Lookup mode")
        End Function

        ''' <summary>
        ''' Blocked method - cannot update a row in Lookup mode because the BO does not support
        ''' updates.
        ''' </summary>
        ''' <param name="keys">An <strong>IDictionary</strong> interface describing the
        ''' primary key value of the row to update.</param>
        ''' <param name="values">An <strong>IDictionary</strong> interface which column names and values.</param>
        ''' <returns>Never returns.</returns>
        ''' <exception cref="NotSupportedException">Always thrown</exception>
        ''' <remarks>
        ''' This method overrides the <see cref="ViewBase.ExecuteUpdate"/> method.
        ''' </remarks>
        Public Overrides Function ExecuteUpdate(ByVal keys As System.Collections.IDictionary, ByVal values As System.Collections.IDictionary) As Integer
            Diag.Trace()
            Throw New NotSupportedException("ExecuteUpdate is not supported for Lookup mode")
        End Function

    End Class

End Namespace
