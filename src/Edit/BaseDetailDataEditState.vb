Imports EnterpriseCommon.Core
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Diagnostics


Namespace Edit


    ''' <summary>
    ''' Base class for states that represent detail forms in the application.
    ''' 
    ''' Detail forms work with a single-record object loaded in memory.
    ''' 
    ''' </summary>
    Friend MustInherit Class BaseDetailDataEditState
        Inherits FormDataEditState


        Public Sub New(ByVal parentState As IDataEditState, ByVal stateKey As DBDataKey, Optional ByVal inheritBusinessObject As Boolean = False)
            MyBase.New(parentState, stateKey, inheritBusinessObject)
            ' Detail states are meant only for edit-view keys; list or other table types trip this
            ' assertion.
            Diag.Assert(stateKey.TableType = DBTableType.EditView, "invalid form type BaseDetailDataEditState: {0}", stateKey.TableType)
        End Sub

        ''' <summary>
        ''' Lock/unlock record for the current user.
        ''' </summary>
        ''' <param name="userName"></param>
        ''' <param name="TableName">Locks/unlocks all records in DB with transaction key
        ''' associated with this form, but not belonging to this table.</param>
        ''' <param name="bLock">If true the record is locked, otherwise unlocked.</param>
        ''' <returns>If true then operation succeeded.</returns>
        ''' <remarks>
        ''' UI form is responsible for the locking master record for transaction, if
        ''' this is transaction record.
        ''' 
        ''' For detail forms their transaction key always points to four parts record,
        ''' but their record is three-part.
        ''' </remarks>
        Public Overrides Function Lock(ByVal userName As String, ByVal TableName As String, ByVal bLock As Boolean) As Boolean

            ' Tables without a LockedBy column cannot be locked, so the request is reported as
            ' succeeded rather than failed.
            If Not BusinessObject.GetDataView(RowView.Row, TableName).Table.Columns.Contains("LockedBy") Then
                Diag.Dbg("table {0} contains no locking fields", TableName)
                Return True
            End If

            Dim fs As FilterSet
            ' The form's own table is locked through the state's key filters; any other table is
            ' locked through the primary key of its first related row.
            If TableName = Key.TableName Then
                fs = Key.FilterSet
            Else
                ' With no related rows there is nothing to lock, and this counts as success.
                If BusinessObject.GetDataView(RowView.Row, TableName).Count = 0 Then
                    Return True
                End If
                fs = FilterSet.CreateFromPrimaryKey(BusinessObject.GetDataView(RowView.Row, TableName)(0).Row)
            End If

            Dim locker As ILocker
            locker = DB.DataAccessor.GetLocker(fs, Key.ObjectName, TableName, userName)

            Return locker.Lock(bLock)
        End Function

        ''' <summary>
        ''' Rejects the changes, undoing everything.
        ''' </summary>
        Public Overrides Sub Reject()
            ' The pending row edit is cancelled first so the row is back at its original values
            ' before the base reject runs.
            If RowView.IsEdit Then
                RowView.CancelEdit()
            End If
            MyBase.Reject()
        End Sub

        ''' <summary>
        ''' Writes the changes for this state.
        ''' </summary>
        ''' <remarks>
        ''' Since this is detail form, changes are written 
        ''' to disk immediately, therefore it is necessary to 
        ''' update the keys and similar things.
        ''' </remarks>
        Protected Overrides Sub SaveSelf()
            ' When the business object suppresses validation the row is saved unchecked, but the
            ' key is still updated.
            If Not BusinessObject.SupressValidation Then
                ValidateRow(RowView.Row)
            End If
            UpdateKey()
        End Sub

        ''' <summary>
        ''' After the record is saved, the compound transaction key
        ''' might change. Therefore it is necessary to update 
        ''' the children states, which are accessed by the
        ''' transaction key.
        ''' </summary>
        ''' <remarks>
        ''' Most negative side effect of this approach is that
        ''' all children states become detached from the detail's
        ''' omni-table, so they have to populate their own DB 
        ''' tables when they are created.
        ''' 
        ''' On the positive side, the state tree is maintained
        ''' and different detail forms can change the transaction
        ''' key, ensuring that the tree remains connected.
        ''' </remarks>
        Protected Sub UpdateKey()
            ' Explanation: when the record is committed, if included
            ' into the transaction its first three fields are filled
            ' in from the transaction record. I.e. the detail form has
            ' the reference to the transaction master. Therefore it is
            ' possible that part of the key is not known before accept
            ' is pressed.
            RowView.EndEdit() ' hope that this is settled by now

            ' The transaction key is specified by two parts,
            ' omni-table and non-omni key. We can use them, because
            ' the non-omni key specifies usually unique criteria.

            ' If the key changed, we have to shift the states in the 
            ' children dictionary.

            Parent.RemoveChild(Me)
            ' The parent finds children by Key, and this loop rewrites Key's filter values, so the
            ' state must be removed from the parent before it and registered again after it.
            For Each column As DataColumn In RowView.DataView.Table.PrimaryKey
                Key.FilterSet(column.ColumnName) = RowView(column.ColumnName)
            Next
            ' The data pump gets a clone of the updated filters, so later fills target the saved
            ' record's key.
            BusinessObject.DataPump.FormFilters = Key.FilterSet.Clone

            Parent.RegisterChild(Me)
        End Sub
    End Class
End Namespace
