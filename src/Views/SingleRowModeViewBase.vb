' Base class for views that expose exactly one row of a detail-mode edit state; each subclass
' supplies that row through GetRowView. Selects return an array of zero or one row. Insert,
' cancel-new, delete and paging are refused. An update first confirms that the keys match the row.
' It then converts every incoming value before touching anything, so all unconvertible columns are
' reported together. Finally it assigns each value, skipping read-only columns and values that
' have not changed.
Imports EnterpriseCommon.Core
Imports EnterpriseClient.Edit
Imports EnterpriseCommon.Diagnostics

Namespace Views
    Friend MustInherit Class SingleRowModeViewBase
        Inherits ViewBase

        Protected Sub New(ByVal state As IDataEditState, ByVal tableName As String)
            MyBase.New(state, tableName)

            Diag.Trace()
            ' The table-type check is only a Diag assertion, so construction itself does not throw
            ' here.
            Diag.Assert(Me.State.Key.TableType = DBTableType.Detail, _
                "DetailModeView supports only DBTableType.Detail DataEditStates")
        End Sub

        ''' <summary>
        ''' Returning Nothing means there is no current row: ExecuteSelect then yields an empty
        ''' array and CheckKey fails.
        ''' </summary>
        Protected MustOverride Function GetRowView() As DataRowView

        ' Verify that key matches one and only row in data view
        Private Function CheckKey(ByVal keys As IDictionary) As Boolean
            ' An empty keys dictionary passes as long as a row exists, since the loop below never
            ' runs.
            Dim view As DataRowView = GetRowView()
            If view Is Nothing Then
                Return False
            End If

            For Each key As String In keys.Keys
                If Not State.DataView.Table.Columns.Contains(key) Then
                    Diag.Dbg("no such field {0} in table {1}", key, [TableName])
                    Return False
                End If

                ' Boxed Equals also compares types, so an Integer 5 key against a Long 5 column
                ' value counts as a mismatch and the update is rejected.
                If Not keys(key).Equals(view(key)) Then
                    Diag.Dbg("field {0}.{1} = <{2}> instead of <{3}>", _
                        [TableName], key, view(key), keys(key))
                    Return False
                End If
            Next key

            Return True
        End Function

        ''' <summary>
        ''' These capability flags are False, matching AddNew, CancelNew and ExecuteDelete below,
        ''' which all throw NotSupportedException.
        ''' </summary>
        Public Overrides ReadOnly Property CanInsert() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanDelete() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property CanPage() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The sort, start and max arguments are ignored because there is at most one row;
        ''' approxRecords is left unassigned.
        ''' </summary>
        Public Overrides Function ExecuteSelect(ByVal sortExpression As String, ByVal startRecord As Integer, _
                ByVal maxRecords As Integer, ByRef approxRecords As Integer) As System.Collections.IEnumerable
            Diag.Trace()
            Dim row As DataRowView = Me.GetRowView()
            If row Is Nothing Then
                ' An empty array rather than Nothing, so consumers that enumerate the result
                ' simply see no rows.
                Return New DataRowView() {}
            End If

            Return New DataRowView() {row}
        End Function

        Public Overrides Function AddNew(ByVal values As IDictionary) As Object
            Diag.Trace()
            Throw New NotSupportedException( _
                "ExecuteInsert is not supported for single row mode")
        End Function

        Public Overrides Sub CancelNew()
            Diag.Trace()
            Throw New NotSupportedException( _
                "CancelNew is not supported for single row mode")
        End Sub

        Public Overrides Function ExecuteDelete(ByVal keys As IDictionary) As Integer
            Diag.Trace()
            Throw New NotSupportedException( _
                "ExecuteInsert is not supported for single row mode")
        End Function

        ''' <summary>
        ''' Conversion is tried with the current culture first; the invariant culture is tried only
        ''' if that throws. If both fail, the result is DBNull.Value, unless throwOnError is set, in
        ''' which case the invariant attempt's exception propagates.
        ''' </summary>
        Private Shared Function ChangeType(ByVal value As Object, ByVal targetType As Type, _
                Optional ByVal throwOnError As Boolean = False) As Object
            If value Is Nothing Then
                Return Nothing
            End If

            Try
                Return Convert.ChangeType(value, targetType)
            Catch
                Try
                    Return Convert.ChangeType(value, targetType, _
                        System.Globalization.CultureInfo.InvariantCulture)
                Catch
                    Diag.Dbg("cannot convert {0} to {1}", value, targetType)
                    If throwOnError Then
                        Throw
                    End If
                    Return DBNull.Value
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Nothing equals only Nothing; otherwise the left operand's Equals decides, so DBNull
        ''' compared with a real value is False.
        ''' </summary>
        Private Shared Function AreEqual(ByVal a As Object, ByVal b As Object) As Boolean
            If a Is Nothing Then
                Return b Is Nothing
            End If

            If b Is Nothing Then
                Return False
            End If

            Return a.Equals(b)
        End Function

        ' Make sure that values can be converted to the right data types
        ' and generate concise error message if they aren't.
        ' To be called prior to attempting to set values on underlying view.
        Private Sub VerifyValues(ByVal values As IDictionary)
            Diag.Trace()

            Dim table As DataTable = Me.State.BusinessObject.DataSet.Tables(Me.TableName)

            ' Collect the offending columns
            Dim offenders As New List(Of DataColumn)()

            For Each name As String In values.Keys
                Dim col As DataColumn = table.Columns(name)

                Dim value As Object = values(name)

                ' Nothing and empty strings skip the check here. In ExecuteUpdate, Nothing becomes
                ' DBNull, while an empty string that cannot convert to the column type falls back
                ' to DBNull through ChangeType.
                If value Is Nothing OrElse ((TypeOf value Is String) AndAlso (CStr(value) = String.Empty)) Then
                    ' null values are always OK.
                    ' DBMethods.AdaptSqlValue() will try to convert them to the best possible value.
                    Continue For
                End If

                Try
                    ' throwOnError is True so a failed conversion reaches the Catch; the converted
                    ' value is discarded, because only convertibility matters here.
                    ChangeType(value, col.DataType, True)
                Catch
                    Diag.Dbg("field {0}: unable to convert {1} to {2}", _
                        name, values(name), col.DataType)
                    offenders.Add(col)
                End Try
            Next name

            ' We have one or more values that cannot be converted to
            ' the underlying column type. Throw ValidationException
            ' listing these offnding columns.
            If offenders.Count > 0 Then
                Diag.Dbg("generating ValidationException")
                ' One exception carries every offending column, so all bad fields are reported at
                ' once rather than stopping at the first.
                Throw New EnterpriseCommon.Validation.ValidationException( _
                    "Unable to parse column value", _
                    EnterpriseCommon.Validation.ProblemType.[CType], _
                    TableName, offenders.ToArray())
            End If

        End Sub

        Public Overrides Function ExecuteUpdate(ByVal keys As IDictionary, ByVal values As IDictionary) As Integer
            Diag.Trace()

            ' A key mismatch returns 0 rows affected and leaves the row untouched.
            If Not Me.CheckKey(keys) Then
                Return 0
            End If

            Dim view As DataRowView = GetRowView()
            ' Values are verified before any assignment, so a bad value throws before any column
            ' has been changed.
            VerifyValues(values)

            For Each name As String In values.Keys
                ' Read-only columns are skipped silently instead of raising a DataTable exception.
                If Not view.DataView.Table.Columns(name).ReadOnly Then
                    If values(name) Is Nothing Then
                        Diag.Dbg("setting {0} = DBNull.Value", name)
                        If Not IsDBNull(view(name)) Then
                            view(name) = DBNull.Value
                        End If

                    Else
                        Diag.Dbg("setting {0} = '{1}'", name, values(name))
                        Try
                            Dim newValue As Object = ChangeType(values(name), _
                                view.DataView.Table.Columns(name).DataType)
                            ' Only changed values are written, because assigning even an identical
                            ' value marks an unchanged DataRow as modified.
                            If Not AreEqual(newValue, view(name)) Then
                                view(name) = newValue
                            End If
                        Catch
                            ' Any exception from conversion or assignment falls back to clearing
                            ' the column to DBNull.
                            If Not IsDBNull(view(name)) Then
                                view(name) = DBNull.Value
                            End If
                        End Try
                    End If
                End If
            Next name


            ' Reports 1 whenever the key matched, even if every value was unchanged or skipped.
            Return 1
        End Function

        Protected Function IsPrimaryKeyField(ByVal fieldName As String) As Boolean
            Dim table As DataTable = Me.State.BusinessObject.DataSet.Tables(Me.TableName)
            Dim col As DataColumn = table.Columns(fieldName)

            ' A field name not found in the table gives a Nothing column, which IndexOf does not
            ' find, so the result is False.
            Return Array.IndexOf(table.PrimaryKey, col) >= 0
        End Function
    End Class
End Namespace
