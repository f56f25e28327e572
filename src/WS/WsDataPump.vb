' Implements DataPumpBase by forwarding each operation to a SOAP data pump service for one object
' name and list flag. Each request first calls WsHelper.InitSession and rethrows a SoapException
' as the exception that ExceptionTransport unwraps. Filters and arguments travel as jagged string
' arrays, and changed rows travel as a delta data set with column defaults stripped. Returned data
' sets are merged into the caller's, and default values come back as "Table.Column" strings that
' ApplyDefaultValues writes onto the columns.
Imports EnterpriseCommon
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports WsDataPumpNS = EnterpriseClient.WsDataPumpNS
Imports System.Web.Services.Protocols

Namespace WS
    Friend Class WsDataPump
        Inherits EnterpriseCommon.Core.DataPumpBase

        ''' <summary>
        ''' The proxy is created and its URL rebased once per pump, while session cookies are
        ''' attached before each call.
        ''' </summary>
        Public Sub New(ByVal accessor As EnterpriseCommon.Core.IDataAccessor, ByVal objectName As String, ByVal isList As Boolean)
            m_Accessor = accessor
            m_ObjectName = objectName
            m_IsList = isList

            m_WS = New WsDataPumpNS.DataPumpService()
            WsHelper.PrepareWebService(m_WS)
        End Sub

        Private m_Accessor As EnterpriseCommon.Core.IDataAccessor

        ''' <summary>
        ''' Sent with every service request, together with m_IsList, to identify the object the
        ''' service works on.
        ''' </summary>
        Private m_ObjectName As String

        Private m_IsList As Boolean

        Private m_WS As WsDataPumpNS.DataPumpService

        Public Overrides ReadOnly Property Filters() As EnterpriseCommon.Meta.FilterInfo()
            Get
                WsHelper.InitSession(m_WS)
                Try
                    ' The service returns filter definitions as XML, and they are deserialized
                    ' again on every read with no caching.
                    Return EnterpriseCommon.Util.SimpleXmlSerializer.Deserialize(Of EnterpriseCommon.Meta.FilterInfo())(m_WS.GetFilters(m_ObjectName, m_IsList))
                Catch ex As SoapException
                    Throw ExceptionTransport.UnwrapException(ex)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' There are three modes. A tableToFill refreshes one table, lookupOnly refreshes the
        ''' lookup tables, and neither reloads the whole data set and accepts it. Both partial modes
        ''' send a copy with only the first root row and keep the local root rows.
        ''' </summary>
        Public Overrides Sub Fill(ByVal dataSet As System.Data.DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing)
            Dim sessionFiltersJagged As String()() = Nothing
            If SessionFilters IsNot Nothing Then
                sessionFiltersJagged = SessionFilters.ToJaggedArray()
            End If
            Dim formFiltersJagged As String()() = Nothing
            If FormFilters IsNot Nothing Then
                formFiltersJagged = FormFilters.ToJaggedArray()
            End If
            Dim extraFiltersJagged As String()() = Nothing
            If ExtraFilters IsNot Nothing Then
                extraFiltersJagged = ExtraFilters.ToJaggedArray()
            End If
            Dim searchExprXml As System.Xml.XmlElement = Nothing
            If SearchExpr IsNot Nothing Then
                searchExprXml = EnterpriseCommon.Util.SimpleXmlSerializer.Serialize(Of EnterpriseCommon.QueryBuilder.QExpr)(SearchExpr)
            End If
            Dim defValues As String()() = Nothing

            WsHelper.InitSession(m_WS)

            If tableToFill IsNot Nothing Then
                Dim t As System.Data.DataTable = dataSet.Tables(tableToFill)

                ' A table carrying the LazyLookup extended property keeps its rows, and the
                ' returned rows are merged over them.
                If t.ExtendedProperties.Item("LazyLookup") Is Nothing Then
                    t.Clear()
                End If
            Else
                If lookupOnly Then
                    ' Only tables flagged as lookups in the object's metadata are emptied, so data
                    ' tables keep their rows and pending edits.
                    ClearLookupTables(dataSet)
                Else
                    dataSet.Clear()
                End If
            End If

            Dim deltaDS As System.Data.DataSet = Nothing
            If tableToFill IsNot Nothing OrElse lookupOnly Then
                deltaDS = dataSet.Copy()
                CopyFirstRootRow(deltaDS, dataSet)
                EliminateDefaultValues(deltaDS)
            End If

            ' Position info is gathered from this pump and the data set before the call and sent
            ' as an argument. After a successful call it is converted back from that argument and
            ' applied to the pump.
            Dim positionHeaderArg As String()() = PositionHelper.ToJaggedArray(PositionHelper.GrabPositionInfos(Me, dataSet))

            Dim ds As System.Data.DataSet
            Try
                ds = m_WS.GetDataSet(m_ObjectName, m_IsList, sessionFiltersJagged, formFiltersJagged, lookupOnly, searchExprXml, defValues, extraFiltersJagged, tableToFill, positionHeaderArg, deltaDS)
                PositionHelper.ApplyPositionInfos(Me, PositionHelper.FromJaggedArray(positionHeaderArg))
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

            ' In partial fills the returned root table is emptied, with constraint checks off so
            ' related rows don't block the clear. The merge then cannot add or replace local root
            ' rows.
            If tableToFill IsNot Nothing OrElse lookupOnly Then
                ds.EnforceConstraints = False
                ds.Tables(0).Clear()
            End If

            dataSet.Merge(ds)

            ApplyDefaultValues(dataSet, defValues)

            ' A single-table or lookup-only fill leaves row states as they are, so pending edits
            ' elsewhere in the data set are still picked up by a later Update.
            If tableToFill Is Nothing AndAlso Not lookupOnly Then
                dataSet.AcceptChanges()
            End If
        End Sub

        Private Sub ClearLookupTables(ByVal dataSet As System.Data.DataSet)
            ' Object metadata, not the data set, decides which tables are lookups, and metadata
            ' tables absent from the data set are skipped.
            Dim OI As EnterpriseCommon.Meta.ObjectInfo = m_Accessor.GetObjectInfo(m_ObjectName)

            For Each TI As EnterpriseCommon.Meta.TableInfo In OI.Tables
                If TI.IsLookup AndAlso dataSet.Tables.Contains(TI.Name) Then
                    dataSet.Tables(TI.Name).Clear()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Fetches defaults under the current session filters and sets them as column DefaultValue,
        ''' so existing rows are not changed.
        ''' </summary>
        Public Overrides Sub PopulateDefaultValues(ByVal dataSet As System.Data.DataSet)
            Dim sessionFiltersJagged As String()() = Nothing
            If SessionFilters IsNot Nothing Then
                sessionFiltersJagged = SessionFilters.ToJaggedArray()
            End If
            Dim defValues As String()()

            WsHelper.InitSession(m_WS)
            Try
                defValues = m_WS.GetDefaultValues(m_ObjectName, m_IsList, sessionFiltersJagged)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

            ApplyDefaultValues(dataSet, defValues)
        End Sub

        ''' <summary>
        ''' Sets DefaultValue to DBNull on every column of every table. It is called on the copies
        ''' sent to the service, so defaults applied locally are not passed along.
        ''' </summary>
        Public Shared Sub EliminateDefaultValues(ByVal dataSet As System.Data.DataSet)
            For Each t As System.Data.DataTable In dataSet.Tables
                For Each c As System.Data.DataColumn In t.Columns
                    c.DefaultValue = System.DBNull.Value
                Next
            Next
        End Sub

        ''' <summary>
        ''' Sends only the changed rows and returns Nothing without calling the service when nothing
        ''' changed. With inPlace False the local data set is untouched and the service's result is
        ''' returned. With inPlace True the result is merged in and Nothing is returned.
        ''' </summary>
        Public Overrides Function Update(ByVal dataSet As System.Data.DataSet, Optional ByVal inPlace As Boolean = True) As System.Data.DataSet
            Dim deltaDS As System.Data.DataSet = dataSet.GetChanges()
            If deltaDS Is Nothing Then
                Return Nothing
            End If
            EliminateDefaultValues(deltaDS)

            WsHelper.InitSession(m_WS)
            Dim result As System.Data.DataSet
            Try
                result = m_WS.Update(m_ObjectName, m_IsList, deltaDS)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try
            If Not inPlace Then
                Return result
            End If

            ' Accepting first stops the sent edits from counting as pending. The returned rows are
            ' then merged over them and accepted as well, leaving no pending changes.
            dataSet.AcceptChanges()
            If result Is Nothing Then
                Return Nothing
            End If
            dataSet.Merge(result)
            dataSet.AcceptChanges()

            Return Nothing
        End Function

        ''' <summary>
        ''' Follows the same send-and-merge pattern as Update for a named stored procedure. dataSet
        ''' may be Nothing, in which case no rows are sent and nothing is merged. The default
        ''' commandTimeout of Nothing is zero.
        ''' </summary>
        Public Overrides Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As EnterpriseCommon.Core.FilterSet, ByRef output_args As EnterpriseCommon.Core.FilterSet, ByVal dataSet As System.Data.DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = Nothing) As System.Data.DataSet
            Dim deltaDS As System.Data.DataSet = Nothing
            If dataSet IsNot Nothing Then
                deltaDS = dataSet.GetChanges()
                If deltaDS IsNot Nothing Then
                    EliminateDefaultValues(deltaDS)
                End If
            End If

            Dim argsJagged As String()() = Nothing
            If args IsNot Nothing Then
                argsJagged = args.ToJaggedArray()
            End If

            Dim outputArgsJagged As String()() = Nothing
            If output_args IsNot Nothing Then
                outputArgsJagged = output_args.ToJaggedArray()
            End If

            WsHelper.InitSession(m_WS)
            Dim result As System.Data.DataSet
            Try
                result = m_WS.ExecuteStoredProc(m_ObjectName, m_IsList, name, messageParamName, messageParamOut, argsJagged, outputArgsJagged, deltaDS, _
                 commandTimeout)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

            ' output_args is rebuilt from outputArgsJagged only when the caller passed one, so a
            ' caller passing Nothing gets Nothing back.
            If output_args IsNot Nothing Then
                output_args = EnterpriseCommon.Core.FilterSet.CreateFromJaggedArray(outputArgsJagged)
            End If
            If Not inPlace Then
                Return result
            End If

            If Not dataSet Is Nothing Then
                dataSet.AcceptChanges()
                If result Is Nothing Then
                    Return Nothing
                End If
                dataSet.Merge(result)
                dataSet.AcceptChanges()
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Sends rows and arguments like ExecuteStoredProc but returns the service's data set as it
        ''' is, without merging it into dataSet or accepting changes.
        ''' </summary>
        Public Overrides Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As EnterpriseCommon.Core.FilterSet, ByRef output_args As EnterpriseCommon.Core.FilterSet, ByVal dataSet As System.Data.DataSet, Optional ByVal inPlace As Boolean = True) As System.Data.DataSet
            Dim deltaDS As System.Data.DataSet = Nothing
            If dataSet IsNot Nothing Then
                deltaDS = dataSet.GetChanges()
                If deltaDS IsNot Nothing Then
                    EliminateDefaultValues(deltaDS)
                End If
            End If

            Dim argsJagged As String()() = Nothing
            If args IsNot Nothing Then
                argsJagged = args.ToJaggedArray()
            End If

            Dim outputArgsJagged As String()() = Nothing
            If output_args IsNot Nothing Then
                outputArgsJagged = output_args.ToJaggedArray()
            End If

            WsHelper.InitSession(m_WS)
            Dim result As System.Data.DataSet
            Try
                result = m_WS.ExecuteStoredProcReturningDataSet(m_ObjectName, m_IsList, name, messageParamName, messageParamOut, argsJagged, outputArgsJagged, deltaDS)
            Catch ex As SoapException
                Throw ExceptionTransport.UnwrapException(ex)
            End Try

            If output_args IsNot Nothing Then
                output_args = EnterpriseCommon.Core.FilterSet.CreateFromJaggedArray(outputArgsJagged)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Replaces root table 0 of the target with one unchanged row, copied by column index from
        ''' the first row of the source root table's DefaultView, so that view's sort and filter
        ''' decide which row counts as first. If the view is empty, the target keeps all its copied
        ''' rows.
        ''' </summary>
        Private Sub CopyFirstRootRow(ByVal targetDS As System.Data.DataSet, ByVal sourceDS As System.Data.DataSet)
            Dim targetTable As System.Data.DataTable = targetDS.Tables(0)
            Dim sourceTable As System.Data.DataTable = sourceDS.Tables(0)
            If sourceTable.DefaultView.Count = 0 Then
                Return
            End If

            ' Constraint checks are off so clearing the root rows doesn't fail on related child
            ' rows in the copy.
            targetDS.EnforceConstraints = False
            targetTable.Clear()
            Dim sourceRV As System.Data.DataRowView = sourceTable.DefaultView(0)
            Dim targetRow As System.Data.DataRow = targetTable.NewRow()
            For i As Integer = 0 To targetTable.Columns.Count - 1
                targetRow(i) = sourceRV(i)
            Next
            targetTable.Rows.Add(targetRow)
            targetTable.AcceptChanges()
        End Sub

        ''' <summary>
        ''' Each entry holds "Table.Column" and an optional default string, and the name is split at
        ''' the first dot, so "Orders.Ship.Via" means column "Ship.Via" of table "Orders". A missing
        ''' or Nothing second element sets DBNull. Otherwise the string is converted to the column
        ''' type with the invariant culture, so "1.5" gives 1.5 in a Decimal column. A name with no
        ''' dot, an unknown table or an unknown column throws.
        ''' </summary>
        Private Shared Sub ApplyDefaultValues(ByVal dataSet As System.Data.DataSet, ByVal defValues As String()())
            For Each defValue As String() In defValues
                Dim arg As String = defValue(0)
                Dim defString As String = Nothing

                If defValue.Length > 1 Then
                    defString = defValue(1)
                End If

                Dim dotPos As Integer = arg.IndexOf(".")
                If dotPos < 0 Then Throw New System.Exception("malformed default value returned by DataPumpService")

                Dim tableName As String = arg.Substring(0, dotPos)
                Dim columnName As String = arg.Substring(dotPos + 1)

                If Not dataSet.Tables.Contains(tableName) Then Throw New System.Exception("no such table: " + tableName)
                Dim table As System.Data.DataTable = dataSet.Tables(tableName)

                If Not table.Columns.Contains(columnName) Then Throw New System.Exception(String.Format("no such column {0} in table {1}", columnName, tableName))
                Dim column As System.Data.DataColumn = table.Columns(columnName)

                If defString Is Nothing Then
                    column.DefaultValue = System.DBNull.Value
                Else
                    column.DefaultValue = System.Convert.ChangeType(defString, column.DataType, System.Globalization.CultureInfo.InvariantCulture)
                End If
            Next
        End Sub
    End Class
End Namespace
