Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Edit

Namespace Views

    ''' <summary>
    ''' Provides data-binding code for controls bound to a many-to-one table in the unified mode.
    ''' </summary>
    ''' <remarks>
    ''' This class overrides methods from the <see cref="SingleRowModeViewBase"/> class to apply the
    ''' appropriate behavior on any given event. Therefore, the comments in this section specify only the behavior
    ''' of <strong>DetailModeView</strong> that differs from the <see cref="SingleRowModeViewBase"></see> class. Refer
    ''' to the comments in that class to find the complete interface of <strong>DetailModeView</strong> class around
    ''' the calls to these methods.
    ''' </remarks>
    Friend Class DetailModeView
        Inherits SingleRowModeViewBase

        ''' <summary>
        ''' Creates a new instance of the <strong>DetailModeView</strong> class.
        ''' </summary>
        ''' <param name="state">The DataEditState to which the view is attached.</param>
        ''' <param name="tableName">Name of many-to-one table for which the view is created. The name must correspond
        ''' to the main table name specified in the <em>state</em> parameter.</param>
        Public Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            MyBase.New(state, tableName)
            Diag.Trace()
            ' This view edits the state's own row, so the table name must equal the state's main
            ' table.
            Diag.Assert(tableName = Me.State.Key.TableName, "table name mismatch: requesting DetailModeView for table {0}, key {1}", tableName, Me.State.Key)
        End Sub

        ''' <summary>
        ''' Returns the <strong>DetailModeView</strong>.
        ''' </summary>
        ''' <returns>Returns the <strong>DetailModeView</strong> represented by DataEditState.</returns>
        ''' <remarks>
        ''' This method overrides the <see cref="SingleRowModeViewBase.GetRowView"/> method.
        ''' </remarks>
        Protected Overrides Function GetRowView() As System.Data.DataRowView
            ' The row is never looked up here; it is the state's current row view, which is why
            ' the constructor requires the state's main table.
            Return State.RowView
        End Function

        ''' <summary>
        ''' Returns the state of the <see cref="ViewBase.CanUpdate"/> property exposed by the view.
        ''' </summary>
        ''' <value>Returns True if rows may be edited in the data view of the state.</value>
        ''' <remarks>
        ''' This property overrides the <see cref="ViewBase.CanUpdate"/> property.
        ''' </remarks>
        Public Overrides ReadOnly Property CanUpdate() As Boolean
            Get
                ' The edit permission comes from the state's data view, not from a per-row check.
                Return State.DataView.AllowEdit
            End Get
        End Property

        ''' <summary>
        ''' Returns True if the control bound to the given field should be enabled in the current state.
        ''' </summary>
        ''' <param name="fieldName">The field name used to bind the control to a table field.</param>
        ''' <returns>Returns True if the field may be edited.</returns>
        ''' <remarks>
        ''' This method overrides the <see cref="SingleRowModeViewBase.ShouldEnableField"/> method and checks whether
        ''' the field is not a part of the primary key since the <see cref="DetailModeView"/> does not allow
        ''' updating the reference fields.
        ''' </remarks>
        Public Overrides Function ShouldEnableField(ByVal fieldName As String) As Boolean
            ' Disable fields that belong to the primary key and also 
            ' fields that form a part of the linked object's key on the TableEditor.
            If Not MyBase.ShouldEnableField(fieldName) Then Return False
            ' Which fields are locked depends on whether the row is new. A new row (Detached or
            ' Added) keeps its primary key fields editable but locks the fields that link it to
            ' the master, so the link cannot be broken. A stored row locks its primary key fields.
            Select Case State.RowView.Row.RowState
                Case DataRowState.Detached, DataRowState.Added
                    Return Not DataHelper.IsLinkedKeyField(State.DataView.Table, fieldName)
                Case Else
                    Return Not IsPrimaryKeyField(fieldName)
            End Select
        End Function

    End Class

End Namespace
