Imports EnterpriseCommon
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Edit

    ''' <summary>
    ''' Snapshot of a row returned from another screen. Column values are copied at construction, so
    ''' later edits to the source row do not reach Apply.
    ''' </summary>
    Public Class ReturnedRow

        ''' <summary>
        ''' Determines whether this row represents a newly created one.
        ''' </summary>
        Private m_IsNew As Boolean

        ''' <summary>
        ''' Determines whether this row represents a child.
        ''' </summary>
        Private m_IsChild As Boolean

        ''' <summary>
        ''' Determines the name of the table this rows is from.
        ''' </summary>
        Private m_TableName As String

        ''' <summary>
        ''' Gets or sets the name of lookup relation which defines whether bussiness
        ''' object is lookup master and contains defails of lookup.
        ''' </summary>
        Private m_LookupRelationName As String

        ''' <summary>
        ''' Values of various columns in the row.
        ''' </summary>
        Private m_Values As IDictionary(Of String, Object)

        ''' <summary>
        ''' Create new instance of the ReturnedRow class.
        ''' </summary>
        Private Sub New(ByVal row As DataRow, ByVal isNew As Boolean, ByVal isChild As Boolean, ByVal lookupRelationName As String)
            Diag.Trace(row, isNew)

            m_IsNew = isNew
            m_IsChild = isChild
            m_TableName = row.Table.TableName
            m_Values = New Dictionary(Of String, Object)
            m_LookupRelationName = lookupRelationName

            ' Every source column becomes a key. The target table must have columns with the same
            ' names, or the row indexer in ApplyToRow and GetKeyValues throws.
            For Each column As DataColumn In row.Table.Columns
                m_Values.Add(column.ColumnName, row(column))
            Next
        End Sub

        ''' <summary>
        ''' Creates an instance of the ReturnedRow class that represents a new or modified
        ''' child data row for the specified state as a response from an external user interface.
        ''' </summary>
        ''' <param name="row">Represents a row from the user interface that can be new or modified
        ''' child for the specified state.</param>
        ''' <param name="isNew">A boolean value that shows is the row new or modified.</param>
        ''' <param name="lookupRelationName">Represents a name of the lookup relation.</param>
        ''' <returns>Instance of the ReturnedRow class that represents a new or modified
        ''' child data row for the specified state as a response from an external user interface</returns>
        Public Shared Function CreateForExternalChild(ByVal row As DataRow, ByVal isNew As Boolean, ByVal lookupRelationName As String) As ReturnedRow
            ' Child rows are always applied to the parent table. If a lookup relation name is also
            ' given, Apply updates the lookup master as well.
            Return New ReturnedRow(row, isNew, True, lookupRelationName)
        End Function

        ''' <summary>
        ''' Creates an instance of the ReturnedRow class that represents a new or modified
        ''' lookup data row for the specified state as a response from an external user interface.
        ''' </summary>
        ''' <param name="row">Represents a row from the user interface that can be new or modified
        ''' lookup for the specified state.</param>
        ''' <param name="lookupRelationName">Represents a name of the lookup relation.</param>
        ''' <returns>Instance of the ReturnedRow class that represents a new or modified
        ''' lookup data row for the specified state as a response from an external user interface.</returns>
        Public Shared Function CreateForExternalLookup(ByVal row As DataRow, ByVal lookupRelationName As String) As ReturnedRow
            Diag.Assert(Not StringHelper.Nihil(lookupRelationName, False), "lookupRelationName not specified")
            ' Lookup rows are never new and never children, so Apply only updates the lookup
            ' master for them.
            Return New ReturnedRow(row, False, False, lookupRelationName)
        End Function

        ''' <summary>
        ''' Determines whether the edited row is a lookup master.   
        ''' </summary>
        Private Function IsLookup() As Boolean
            Return Not StringHelper.Nihil(m_LookupRelationName, False)
        End Function

        ''' <summary>
        ''' Applies actual changes to the row.   
        ''' </summary>
        Private Sub ApplyToRow(ByVal bobj As IBusinessObject, ByVal row As DataRow)
            ' Values are written before a detached row is attached, so it enters the table fully
            ' filled and its key constraints are checked on the final values.
            For Each column As String In m_Values.Keys
                row(column) = m_Values(column)
            Next

            ' New rows from ApplyToParent are still detached. Modified rows were put into edit
            ' mode there and are closed here.
            If row.RowState = DataRowState.Detached Then
                row.Table.Rows.Add(row)
            Else
                row.EndEdit()
            End If

            ' Flush runs while the row still has its Added or Modified state; AcceptChanges then
            ' marks it Unchanged.
            bobj.Flush()

            row.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Constructs key values for the specified table from the specified row based
        ''' on the table primary key.
        ''' </summary>
        Private Function GetKeyValues(ByVal table As DataTable) As Object()
            Dim values As List(Of Object) = New List(Of Object)

            ' Values follow the table's primary key order, as Rows.Find expects. A table with no
            ' primary key makes Find throw.
            For Each column As DataColumn In table.PrimaryKey
                values.Add(m_Values(column.ColumnName))
            Next

            Return values.ToArray()
        End Function

        ''' <summary>
        ''' Applies actual changes to the lookup master.
        ''' </summary>
        Private Sub ApplyToLookupMaster(ByVal bobj As IBusinessObject, ByVal targetRow As DataRow)
            Diag.Trace(bobj)

            Dim table As DataTable = targetRow.Table
            Dim tableName As String = table.TableName
            Dim index As Integer

            'if the lookup table was updated we should reload it
            bobj.ReloadLookupTables()

            Dim tableInfo As TableInfo = bobj.ObjectInfo.GetTableInfo(tableName)
            Diag.Assert(Not tableInfo Is Nothing, "no such table: {0}", tableName)

            Dim relationInfo As LookupRelationInfo = tableInfo.GetLookupRelationInfo(m_LookupRelationName)
            Diag.Assert(Not relationInfo Is Nothing, "no such lookup relation: {0}", m_LookupRelationName)

            index = 0

            For Each columnInfo As LookupRelationColumnInfo In relationInfo.Fields
                Diag.Dbg("{0} <- {1}", columnInfo.Name, m_Values(columnInfo.Target))

                ' Each relation field copies the returned row's Target column into the master's
                ' Name column. DBNull compares equal to DBNull here.
                If Not targetRow(columnInfo.Name).Equals(m_Values(columnInfo.Target)) Then
                    Diag.Dbg("applying column change")

                    targetRow(columnInfo.Name) = m_Values(columnInfo.Target)
                ElseIf index = relationInfo.Fields.Length - 1 AndAlso _
                    Array.IndexOf(table.PrimaryKey, table.Columns(columnInfo.Name)) < 0 Then

                    ' This forced change happens only when nothing differed on the last relation
                    ' field and that field is not a primary key column.
                    Diag.Dbg("forcing column change")
                    bobj.ForceChange(targetRow, columnInfo.Name)
                End If

                index += 1
            Next

            bobj.Flush()
        End Sub

        ''' <summary>
        ''' Applies actual changes to the parent.
        ''' </summary>
        Private Sub ApplyToParent(ByVal bobj As IBusinessObject)
            Diag.Trace(bobj)

            ' If the parent data set has no such table, the returned row is dropped silently.
            If Not bobj.DataSet.Tables.Contains(m_TableName) Then
                Diag.Dbg("no such table {0} in {1} DataSet", m_TableName, bobj.DataSet.DataSetName)
                Return
            End If

            Dim table As DataTable = bobj.DataSet.Tables(m_TableName)
            Dim row As DataRow

            If m_IsNew Then
                Diag.Dbg("adding new row")
                row = table.NewRow()
            Else
                Diag.Dbg("modifying row")
                row = table.Rows.Find(GetKeyValues(table))

                ' A modified row whose key is no longer in the table is ignored.
                If row Is Nothing Then
                    Return
                End If

                ' Pairs with EndEdit in ApplyToRow, so all column writes land as one edit.
                row.BeginEdit()
            End If

            ApplyToRow(bobj, row)
        End Sub

        ''' <summary>
        ''' Applies changes to the target row.
        ''' </summary>
        ''' <param name="bobj">Business object.</param>
        ''' <param name="targetRow">Target data row.</param>
        Public Sub Apply(ByVal bobj As IBusinessObject, ByVal targetRow As DataRow)
            Diag.Trace(bobj)
            ' Lookup and child are independent. A row that is both updates the lookup master
            ' first, then the parent table.
            If (IsLookup()) Then
                ApplyToLookupMaster(bobj, targetRow)
            End If

            If (m_IsChild) Then
                ApplyToParent(bobj)
            End If
        End Sub

    End Class

End Namespace
