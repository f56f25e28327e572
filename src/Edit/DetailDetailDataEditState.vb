' Edits one row of a non-root table inside the business object it shares with its parent state. A
' new-record key adds a fresh row view to that table once the parent row is attached; any other
' key finds the existing row through the key's filters and opens it for editing. Flush is refused
' and CommitChanges does nothing, so these edits reach the database only when the owning detail
' state saves child-table views and updates. Database actions are asserted away, and same-object
' children are refused.
Imports System.Runtime.CompilerServices
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace Edit

    ''' <summary>
    ''' Детально-детальный уровень редактирования.
    ''' </summary>
    ''' <remarks>Таблицы детально-детального уровня
    ''' не отражаются на объекты состояний верхнего уровня.
    ''' </remarks>
    Friend Class DetailDetailDataEditState
        Inherits BaseDetailDataEditState

#Region "Constructor"

        Public Sub New(ByVal parent As IDataEditState, ByVal key As DBDataKey)
            ' True shares the parent's business object, so this row lives in the same data set as
            ' the parent row.
            MyBase.New(parent, key, True)
            Assert(Not key.TableName = BusinessObject.DataSet.Tables(0).TableName, "attempt to associate DetailDataEditState with non-root table")
            If key.IsNewRecord Then
                ' The parent row must already be in its table, not Detached, before a child row
                ' can be added under it.
                Assert(Not parent.RowView.Row.RowState = DataRowState.Detached, "trying to create a child DetailDetailDataEditState before Save()'ing the parent")
                m_RowView = DataHelper.NewDetailRowView(BusinessObject.DataSet.Tables(key.TableName).DefaultView)
            Else
                Dbg("N of rows in view: {0}", BusinessObject.DataSet.Tables(key.TableName).DefaultView.Count)
                ' Finds the existing row in the table's default view by the key's filter values.
                m_RowView = DataHelper.FindRowView(BusinessObject.DataSet.Tables(key.TableName).DefaultView, key.FilterSet, True)
                If m_RowView.DataView.AllowEdit Then
                    m_RowView.BeginEdit()
                End If
            End If
        End Sub

#End Region

#Region "Implementation of DataEditState"

        Private m_RowView As DataRowView

        Public Overrides ReadOnly Property RowView() As DataRowView
            Get
                Return m_RowView
            End Get
        End Property

        Public Overrides ReadOnly Property DataView() As DataView
            Get
                Return m_RowView.DataView
            End Get
        End Property

        ''' <summary>
        ''' Always throws; flushing happens at the owning detail level.
        ''' </summary>
        Public Overrides Sub Flush()
            Throw New InternalErrorException("flushing DetailDetail DataEditStates not supported")
        End Sub

        Public Overrides Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction
            Assert(Not BusinessObject.IsDBAction(name), "OnDB actions not supported for DetailDetails")
            ' needFlush is passed on unchanged, unlike the detail state, which always passes True.
            Return BusinessObject.PerformAction(name, RowView.Row, additionalParams, outputParams, needFlush)
        End Function

        ''' <summary>
        ''' Deliberately empty; the owning DetailDataEditState writes the shared business object.
        ''' </summary>
        Protected Overrides Sub CommitChanges()
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Another table of the same object would need a deeper level, which is refused; other
        ''' objects get their own detail state.
        ''' </summary>
        Protected Overrides Function CreateChildState(ByVal childKey As DBDataKey) As IDataEditState
            If childKey.TableType = DBTableType.Itself Then
                Return New ListDataEditState(Me, childKey)
            ElseIf childKey.ObjectName = Key.ObjectName Then
                Fail("DetailDetail state cannot have children within same BusinessObject")
                Return Nothing
            Else
                Return New DetailDataEditState(Me, childKey)
            End If
        End Function

#End Region

    End Class

End Namespace
