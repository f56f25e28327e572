Imports System.Data
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseClient.Edit

Namespace Views

    ''' <summary>
    ''' Provides data-binding code for controls used to edit fields of one-to-one tables not represented on the 
    ''' screen requesting the editing of the main record in the Unified mode.
    ''' </summary>
    ''' <remarks>
    ''' This class overrides methods from the <see cref="SingleRowModeViewBase"/> class to apply the
    ''' appropriate behavior on any given event. Therefore, the comments in this section specify only the behavior
    ''' of <strong>EditableLookupModeView</strong> that differs from the <see cref="SingleRowModeViewBase"></see> class. Refer
    ''' to the comments in that class to find the complete interface of <strong>EditableLookupModeView</strong> class around
    ''' the calls to these methods.
    ''' </remarks>
    Friend Class EditableLookupModeView
        Inherits SingleRowModeViewBase

        ''' <summary>
        ''' Creates a new instance of the <strong>EditableLookupModeView</strong> class.
        ''' </summary>
        ''' <param name="state">The DataEditState to which the view is attached.</param>
        ''' <param name="tableName">Name of one-to-one table for which the view is created. The name must differ
        ''' from the main table name specified in the <em>state</em> parameter.</param>
        Public Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            MyBase.New(state, tableName)
            Diag.Trace()
            ' The one-to-one table must not be the state's main table; the row is reached through
            ' the main row.
            Diag.Assert(tableName <> Me.State.Key.TableName, "cannot use the main table of DataEditState as lookup")
        End Sub

        ''' <summary>
        ''' Returns the <strong>DataView</strong> object associated with the one-to-one table.
        ''' </summary>
        ''' <returns>The <strong>DataView</strong> representing records of the one-to-one table.
        ''' </returns>
        ''' <remarks>
        ''' The returned <strong>DataView</strong> object contains no more than one record.
        ''' </remarks>
        Private Function GetDataView() As DataView
            ' The one-to-one view is built from the state's current row on every call. It
            ' therefore follows the main row as that row changes, and the table name is passed
            ' with a "*" prefix.
            Return State.BusinessObject.GetDataView(State.RowView.Row, "*" + Me.TableName)
        End Function

        ''' <summary>
        ''' Returns the <strong>DataRowView</strong> object representing a record that must be edited by the one-to-one view.
        ''' </summary>
        ''' <returns>The <strong>DataRowView</strong> object representing a record that must be edited by 
        ''' the one-to-one view. Returns Nothing if the record has not been found in the data set.</returns>
        Protected Overrides Function GetRowView() As System.Data.DataRowView
            Diag.Trace()
            Dim dv As DataView = GetDataView()
            ' A one-to-one relation allows at most one row. Extra rows only raise an assertion,
            ' and the first row is the one used.
            Diag.Assert(dv.Count <= 1, "excess rows in *DataView")
            If dv.Count = 0 Then
                Diag.Dbg("no rows in {0}", Me.TableName)
                ' Nothing means no one-to-one row exists yet for the current main row.
                Return Nothing
            Else
                Diag.Dbg("returning rowview for {0}:", Me.TableName)
                DataDiag.DumpDataRowView(dv(0))
                Return dv(0)
            End If
        End Function

        ''' <summary>
        ''' Returns the state of the <see cref="ViewBase.CanUpdate"/> property exposed by the view.
        ''' </summary>
        ''' <value>This property checks whether the one-to-one data view is updateable.</value>
        ''' <remarks>
        ''' This method overrides the <see cref="SingleRowModeViewBase.CanUpdate"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                ' The data view is rebuilt on each read, so the result reflects the current main
                ' row.
                Return GetDataView.AllowEdit
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the control bound to the given field should be enabled in the current state.
        ''' </summary>
        ''' <param name="fieldName">The field name used to bind the control to a table field.</param>
        ''' <returns>Returns True if the field may be edited.</returns>
        ''' <remarks>
        ''' This method overrides the <see cref="SingleRowModeViewBase.ShouldEnableField"/> property. It checks
        ''' whether the field is updateable, but does not belong to the primary key.
        ''' </remarks>
        Public Overrides Function ShouldEnableField(ByVal fieldName As String) As Boolean
            ' Primary key fields are locked in every row state. This differs from DetailModeView,
            ' which unlocks them for new rows.
            Return MyBase.ShouldEnableField(fieldName) AndAlso Not IsPrimaryKeyField(fieldName)
        End Function

    End Class

End Namespace
