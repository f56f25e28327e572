' Ensures the table named by TargetTable holds a row tied to the main row, which is the first row
' of the DataSet's first table. If the main row exists after filling, the child is created at
' once, with its primary key values copied from main-row columns of the same name. Otherwise
' handlers wait for a new main row, or for changes to non-nullable main columns, and then create
' the child or copy the changed value into its first row. Filled stores the business object, and
' those handlers use it.
Imports EnterpriseClient.Core
Namespace Extenders
    <ObjectExtender("CreateNewChildRecordExtender")> _
    Public Class CreateNewChildRecordExtender
        Inherits DefaultObjectExtender

        Private m_TargetTable As String
        Private m_BussinessObject As IBusinessObject
        Public Property TargetTable() As String
            Get
                Return Me.m_TargetTable
            End Get
            Set(ByVal value As String)
                Me.m_TargetTable = value
            End Set
        End Property

        ''' <summary>
        ''' Returns early when the target already has a row, so at most one child is created this
        ''' way.
        ''' </summary>
        Private Sub CreateChildRow(ByVal sender As Object, ByVal e As System.Data.DataTableNewRowEventArgs)

            Dim Table As DataTable = Me.m_BussinessObject.DataSet.Tables(Me.TargetTable)
            If Table.Rows.Count > 0 Then
                Exit Sub
            End If

            Dim NewChild As DataRow = Table.NewRow()


            'set.EnforceConstraint to false to copy key value with the next command
            Dim enforceConstraints As Boolean = Me.m_BussinessObject.DataSet.EnforceConstraints
            Me.m_BussinessObject.DataSet.EnforceConstraints = False

            ' Only key columns whose names also exist in the main table are copied; the other key
            ' columns stay at their defaults.
            For Each Col As DataColumn In Me.m_BussinessObject.DataSet.Tables(Me.TargetTable).PrimaryKey
                If (e.Row.Table.Columns.Contains(Col.ColumnName)) Then
                    NewChild(Col.ColumnName) = e.Row(Col.ColumnName)
                End If
            Next


            ' If the add fails, the new child is deleted and the exception is not passed on.
            Try
                Table.Rows.Add(NewChild)
            Catch ex As Exception
                NewChild.Delete()
            End Try
            ' A new main row is not in its table yet and has no key, so constraints stay off for it.
            If e.Row.RowState <> DataRowState.Detached Then
                ' Constraints are restored only when the main row is already in its table.
                Me.m_BussinessObject.DataSet.EnforceConstraints = enforceConstraints
            End If
        End Sub

        ''' <summary>
        ''' Nullable columns are ignored, as are columns absent from the target table; otherwise the
        ''' child is created, or its first row takes the new value.
        ''' </summary>
        Private Sub PrimaryKeyChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
            If (e.Column.AllowDBNull) Then
                Exit Sub
            End If

            Dim Table As DataTable = Me.m_BussinessObject.DataSet.Tables(Me.TargetTable)
            If (Not Table.Columns.Contains(e.Column.ColumnName)) Then
                Exit Sub
            End If

            If Table.Rows.Count = 0 Then
                ' Wraps the changed main row in new-row event args so that CreateChildRow can be
                ' reused.
                Me.CreateChildRow(sender, New DataTableNewRowEventArgs(e.Row))
            Else
                Table.Rows(0)(e.Column.ColumnName) = e.Row(e.Column.ColumnName)
            End If
        End Sub

        Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
            MyBase.Filled(businessObject)

            'set m_Bussinessobject, gets filled just once
            Me.m_BussinessObject = businessObject
            Dim mainTable As DataTable = businessObject.DataSet.Tables(0)
            If (mainTable.Rows.Count > 0) Then
                Dim Table As DataTable = Me.m_BussinessObject.DataSet.Tables(Me.TargetTable)
                If Table.Rows.Count = 0 Then
                    Me.CreateChildRow(mainTable, New DataTableNewRowEventArgs(mainTable.Rows(0)))
                End If
            Else
                ' Attached only when the main table is empty at fill time, so the child follows
                ' the main row once it is created.
                AddHandler mainTable.TableNewRow, New DataTableNewRowEventHandler(AddressOf Me.CreateChildRow)
                AddHandler mainTable.ColumnChanged, New DataColumnChangeEventHandler(AddressOf Me.PrimaryKeyChanged)

            End If

        End Sub

    End Class

End Namespace
