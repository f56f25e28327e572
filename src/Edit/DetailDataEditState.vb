' Edits the single row of a business object's root table, Tables(0), below a parent state. The
' constructor either adds one new row, first copying defaults from the parent's row when the key
' is ExternalChild or ExternalLookup, or opens the one existing row matched by the key's filters.
' Flush saves the row and child-table views, accepts every child state, writes through the
' business object and then updates the key. Database actions flush first and reload the business
' object afterwards, whether they succeed or throw StoredProcedureException. CreateChildState
' picks a list, detail-detail or detail state from the child key.
Imports System.Runtime.CompilerServices
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace Edit

    ''' <summary>
    ''' Состояние редактирования Detail-уровня.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class DetailDataEditState
        Inherits BaseDetailDataEditState

#Region "Constructor"

        ''' <summary>
        ''' 
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="key"></param>
        ''' <remarks>Можно создавать новые записи, если
        ''' для нового <see cref="DBDataKey"/> фильтры пусты.
        ''' </remarks>
        Public Sub New(ByVal parent As IDataEditState, ByVal key As DBDataKey)
            ' False makes the base build a separate business object from this key rather than
            ' sharing the parent's.
            MyBase.New(parent, key, False)

            ' Runs first because the defaults code below relies on the root table name and, for
            ' ExternalLookup, on LookupRelationName.
            VerifyKey()

            If key.IsNewRecord Then
                Dbg("new record")
                ' Defaults must be on the columns before AddNew, so that the new row picks up each
                ' column's DefaultValue.
                DefaultsFromParentKey()
                Assert(MyTable.Rows.Count = 0, "adding new record to non-empty Detail DataSet")
                ' The added row stays pending in DefaultView, which gives the view its single
                ' entry that RowView reads at index 0.
                MyTable.DefaultView.AddNew()
            Else
                Dbg("not new record")
                ' The business object was loaded with the key's filters, so an empty table means
                ' no row matched them.
                If MyTable.Rows.Count = 0 Then
                    Throw New DataException("record not found")
                End If
                Assert(MyTable.Rows.Count = 1, "excess records in Root table of Detail DataSet")
                Assert(MyTable.DefaultView.Count = 1, "invalid N of rows in DefaultView")
                ' A view that forbids edits leaves the row without an open edit.
                If MyTable.DefaultView.AllowEdit Then
                    MyTable.DefaultView(0).BeginEdit()
                End If
            End If
            ' Holds for both branches and is what lets RowView and DataView assume exactly one
            ' row.
            Assert(MyTable.DefaultView.Count = 1, "should have excactly one record in DefaultView")
        End Sub

        Private Sub VerifyKey()
            Assert(Key.TableName = BusinessObject.DataSet.Tables(0).TableName, "attempt to associate DetailDataEditState with non-root table")
            ' DefaultsFromExtraLookupFields finds the lookup relation by this name, so
            ' ExternalLookup keys must carry it.
            Assert(Not (Key.EditMode = EditMode.ExternalLookup AndAlso Key.LookupRelationName.Nihil), "must specify LookupRelationName for EditMode.ExternalLookup")
        End Sub

#End Region

#Region "Implementation of DataEditState"

        ''' <summary>
        ''' ExternalLookup first copies the lookup fields and then, because the ElseIf is skipped,
        ''' also runs the relation code below; ExternalChild runs only the relation code; any other
        ''' mode returns with no defaults.
        ''' </summary>
        Private Sub DefaultsFromParentKey()
            Trace()
            If Key.EditMode = EditMode.ExternalLookup Then
                DefaultsFromExtraLookupFields()
            ElseIf Key.EditMode <> EditMode.ExternalChild Then
                Return
            End If
            ' The relation is looked up in the parent's data set from the parent key's table to
            ' this table; when none exists no defaults are set.
            Dim relation As DataRelation = FindRelation(Parent.BusinessObject.DataSet, Parent.Key.TableName, MyTable.TableName)
            If Not (relation Is Nothing) Then
                Dim column As DataColumn
                For i As Integer = 0 To relation.ParentColumns.Length - 1
                    column = MyTable.Columns(relation.ChildColumns(i).ColumnName)
                    ' Columns filled from the parent are marked non-editable, so the link to the
                    ' parent row cannot be changed on the form.
                    EditableColumns.MarkNonEditableColumn(column)
                    ' Example: a parent column Id holding 42 makes 42 the default of the matching
                    ' child column, so the new row starts linked to that parent.
                    column.DefaultValue = Parent.RowView(relation.ParentColumns(i).ColumnName)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Copies every lookup field except the last one: each field's Target column in this table
        ''' gets, as its default, the parent row's value in the column named by Name. Example: 3
        ''' fields copy indices 0 and 1; with fewer than 2 fields nothing is copied.
        ''' </summary>
        Private Sub DefaultsFromExtraLookupFields()
            Trace()
            Dim tiRoot As TableInfo = Parent.BusinessObject.ObjectInfo.GetTableInfo(Parent.Key.TableName)
            Dim relInfo As LookupRelationInfo = tiRoot.GetLookupRelationInfo(Key.LookupRelationName)
            Assert(Not relInfo Is Nothing, "no such lookup relation: {0}", Key.LookupRelationName)
            If relInfo.Fields.Length < 2 Then
                Dbg("too few fields ({0}) in relation -- {1}", relInfo.Fields.Length, Key.LookupRelationName)
                Return
            End If
            Dim column As DataColumn
            For i As Integer = 0 To relInfo.Fields.Length - 2
                Dim f As LookupRelationColumnInfo = relInfo.Fields(i)
                column = MyTable.Columns(f.Target)
                EditableColumns.MarkNonEditableColumn(column)
                column.DefaultValue = Parent.RowView(f.Name)
                Dbg("set default: {0} <- {1}", column.ColumnName, column.DefaultValue)
            Next
        End Sub

        ''' <summary>
        ''' Returns the first relation whose parent and child table names both match, or Nothing if
        ''' none does.
        ''' </summary>
        Private Shared Function FindRelation(ByVal dataSet As DataSet, ByVal parentTable As String, ByVal childTable As String) As DataRelation
            For Each relation As DataRelation In dataSet.Relations
                If relation.ParentTable.TableName = parentTable AndAlso relation.ChildTable.TableName = childTable Then
                    Return relation
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Первичная запись в таблице биз-объекта
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Для "обычных", не ExternalLookup-ных форм
        ''' возвращает единственную запись в BusinessObject.Table. 
        ''' Для ExternalLookup-ных возвращает запись, являющуюся
        ''' связанной с родительской записью отношением [0,n]-[1,1].</remarks>
        Public Overrides ReadOnly Property RowView() As DataRowView
            Get
                ' Index 0 is safe because the constructor leaves exactly one row in DefaultView.
                Return MyTable.DefaultView(0)
            End Get
        End Property

        Public Overrides ReadOnly Property DataView() As DataView
            Get
                ' no check
                Return MyTable.DefaultView
            End Get
        End Property

        ''' <summary>
        ''' Save ends the pending edits before the children accept, and CommitChanges writes only
        ''' after that; UpdateKey comes last, once the row has been written.
        ''' </summary>
        Public Overrides Sub Flush()
            Save()
            For Each child As IDataEditState In Children
                child.Accept()
            Next
            ' Checks that accepting each child also removed it from this state.
            Assert(Children.Length = 0, "no child states should remain")
            CommitChanges()
            UpdateKey()
        End Sub

        Public Overrides Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction
            ' The keys argument is not used, and the business object always receives True for its
            ' last argument, whatever needFlush was.
            If BusinessObject.IsDBAction(name) Then

                Dim action As IAction = Nothing

                ' A flush first writes the current edits, so the action sees the saved row.
                If needFlush Then
                    Flush()
                End If

                ' перехватывем все исключения
                ' откатываем все изменения в случае возникновения любого исключения
                Try
                    action = BusinessObject.PerformAction( _
                       name, RowView.Row, additionalParams, outputParams, True)
                Catch ex As StoredProcedureException
                    BusinessObject.Fill(Nothing)
                    Throw
                End Try

                ' A reload after success as well, so the data shows what the action changed.
                BusinessObject.Fill(Nothing)

                Return action
            Else
                ' Non-database actions run on the current row without a flush or a reload.
                Return BusinessObject.PerformAction(name, RowView.Row, additionalParams, outputParams, True)
            End If
        End Function

        ''' <summary>
        ''' Accept and Reject both mark the business object obsolete once the base has finished.
        ''' </summary>
        Public Overrides Sub Accept()
            MyBase.Accept()
            BusinessObject.MarkAsObsolete()
        End Sub

        Public Overrides Sub Reject()
            MyBase.Reject()
            BusinessObject.MarkAsObsolete()
        End Sub

        Protected Overrides Sub CommitChanges()
            ' Writes only when both the general update right and the row-level right for the
            ' current row allow it; otherwise nothing is written and no error is raised.
            If BusinessObject.AccessPermissions.CanUpdate AndAlso BusinessObject.AccessPermissions.CanUpdateRow(RowView.Row) Then
                BusinessObject.Update()
            End If
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Itself keys get a list state; another table of the same object gets a detail-detail
        ''' state sharing this business object; any other object gets its own detail state.
        ''' </summary>
        Protected Overrides Function CreateChildState(ByVal childKey As DBDataKey) As IDataEditState
            If childKey.TableType = DBTableType.Itself Then
                Return New ListDataEditState(Me, childKey)
            ElseIf childKey.ObjectName = Key.ObjectName Then
                Return New DetailDetailDataEditState(Me, childKey)
            Else
                Return New DetailDataEditState(Me, childKey)
            End If
        End Function

#End Region

#Region "Private parts"

        ''' <summary>
        ''' Table 0 is the root table; VerifyKey asserts that the key names it.
        ''' </summary>
        Private ReadOnly Property MyTable() As DataTable
            Get
                Return BusinessObject.DataSet.Tables(0)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' After the base saves this row, pending rows in each table related as a child of the root
        ''' table are validated and ended too, so Update later sees them.
        ''' </summary>
        Protected Overrides Sub SaveSelf()
            MyBase.SaveSelf()
            ' а теперь обработаем все DataView-хи дочерних таблиц
            For Each relation As DataRelation In MyTable.ChildRelations

                SaveDataView(relation.ChildTable.DefaultView)
            Next
        End Sub

    End Class

End Namespace
