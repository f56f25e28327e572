' Edits a whole table view rather than one row, so RowView and Lock always throw. Children are
' detail states for Extension keys and further list states otherwise, each with its own business
' object. Flush only flushes the children, and CommitChanges does nothing. PerformAction runs a
' named action on every row found by the given filter sets, and reloads the business object after
' database actions, whether they succeed or throw StoredProcedureException. SaveSelf ends pending
' row edits without validating them.
Imports EnterpriseClient.Core
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Diagnostics

Namespace Edit

    ''' <summary>
    ''' Состояние редактирования спискового уровня.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ListDataEditState
        Inherits FormDataEditState

#Region "Constructor"

        ''' <summary>
        ''' Creates an instance of the class based on <see cref="DBDataKey"/>-value.
        ''' </summary>
        ''' <param name="parent"></param>
        ''' <param name="key"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal parent As IDataEditState, ByVal key As DBDataKey)
            ' False gives this state its own business object, loaded from the key.
            MyBase.New(parent, key, False)
            Assert(key.TableType = DBTableType.Itself, "invalid form type ListDataEditState: {0}", key.TableType)
        End Sub

#End Region

#Region "DataEditState implementation"

        ''' <summary>
        ''' В списковых состояниях не используем
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property RowView() As DataRowView
            Get
                Throw New InternalErrorException("unable to get RowView of ListDataEditState")
            End Get
        End Property

        Public Overrides ReadOnly Property DataView() As DataView
            Get
                ' Uses the key's table, which need not be table 0 of the business object.
                Return BusinessObject.DataSet.Tables(Key.TableName).DefaultView
            End Get
        End Property

        Public Overrides Function Lock(ByVal userName As String, ByVal TableName As String, ByVal bLock As Boolean) As Boolean
            Throw New InternalErrorException("unable to lock a ListDataEditState")
        End Function

        Protected Overrides Function CreateChildState(ByVal childKey As DBDataKey) As IDataEditState
            ' Extension keys open one record in a detail state; any other type opens another list.
            If childKey.TableType = DBTableType.Extension Then
                Return New DetailDataEditState(Me, childKey)
            Else
                Return New ListDataEditState(Me, childKey)
            End If
        End Function

        ''' <summary>
        ''' A list has no row of its own to save, so only the children are flushed.
        ''' </summary>
        Public Overrides Sub Flush()
            For Each child As IDataEditState In Children
                child.Flush()
            Next
        End Sub

        Public Overrides Sub Accept()
            MyBase.Accept()
            BusinessObject.MarkAsObsolete()
        End Sub

        Public Overrides Sub Reject()
            MyBase.Reject()
            BusinessObject.MarkAsObsolete()
        End Sub

        ''' <summary>
        ''' Each filter is looked up in the view, and a filter that matches no row is skipped.
        ''' Example: 3 filters with 2 matches run the action twice and return the second result;
        ''' with no match the result is Nothing. outputParams holds whatever the last call left in
        ''' it.
        ''' </summary>
        Private Function DoPerformAction(ByVal name As String, ByVal keys() As FilterSet, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction
            Dim action As IAction = Nothing
            For Each filter As FilterSet In keys
                Dim foundRowView As DataRowView = DataHelper.FindRowView(DataView, filter, False)
                If Not foundRowView Is Nothing Then
                    action = BusinessObject.PerformAction(name, foundRowView.Row, additionalParams, outputParams, needFlush)
                End If
            Next
            Return action
        End Function

        Public Overrides Function PerformAction(ByVal name As String, Optional ByVal keys() As FilterSet = Nothing, Optional ByVal additionalParams As FilterSet = Nothing, Optional ByRef outputParams As FilterSet = Nothing, Optional ByVal needFlush As Boolean = True) As IAction
            ' Unlike the detail states, a list action needs explicit keys to know which rows to
            ' act on.
            Assert(Not name.Nihil, "name not specified")
            Assert(keys IsNot Nothing, "keys not specified")
            If BusinessObject.IsDBAction(name) Then
                ' перехватываем все исключения

                Try
                    Dim action As IAction
                    action = DoPerformAction(name, keys, additionalParams, outputParams, needFlush)
                    ' The reload after success shows the changes the action made.
                    BusinessObject.Fill(Nothing)
                    Return action

                Catch ex As StoredProcedureException
                    ' откатываем все изменения в случае возникновения любого исключения
                    BusinessObject.Fill(Nothing)
                    Throw
                End Try
            Else
                Return DoPerformAction(name, keys, additionalParams, outputParams, needFlush)
            End If

        End Function

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Unlike SaveDataView, pending rows are ended here without validation.
        ''' </summary>
        Protected Overrides Sub SaveSelf()
            ' при UpdateRowView переходимо от DataView до временного набора TableView 
            ' для сохранения текущего состояния
            ' Так как DataView может меняться в процессе обновления
            Dim rows As New List(Of DataRowView)
            For Each drv As DataRowView In DataView
                rows.Add(drv)
            Next

            For Each drv As DataRowView In rows
                If drv.IsEdit OrElse drv.IsNew Then
                    drv.EndEdit()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Deliberately empty; a list state writes nothing itself.
        ''' </summary>
        Protected Overrides Sub CommitChanges()
        End Sub

#End Region

    End Class

End Namespace
