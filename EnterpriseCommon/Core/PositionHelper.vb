Imports System.Globalization

Namespace Core
    ''' <summary>
    ''' Carries the paging windows of a pump's tables to the server and back.
    ''' Wire form: one row {table, StartRecord, MaxRecords, OrderBy, ApproxRecords} per table.
    ''' </summary>
    Public Class PositionHelper
        ''' <summary>The pump's window of every table of the DataSet.</summary>
        Public Shared Function GrabPositionInfos(ByVal pump As IDataPump, ByVal ds As DataSet) As Dictionary(Of String, PositionInfo)
            ' The result uses the default comparer, which is case-sensitive, while DataPumpBase
            ' matches table names ignoring case.
            Dim result As New Dictionary(Of String, PositionInfo)
            For Each t As DataTable In ds.Tables
                ' For a DataPumpBase pump each value is the pump's own object, not a copy, so
                ' later changes to the pump show in the result.
                result(t.TableName) = pump.GetPositionInfo(t.TableName)
            Next
            Return result
        End Function

        Public Shared Function ToJaggedArray(ByVal infos As Dictionary(Of String, PositionInfo)) As String()()
            Dim rows As New List(Of String())
            For Each kv As KeyValuePair(Of String, PositionInfo) In infos
                ' The order of the fields must match the indexes that FromJaggedArray reads: 1 for
                ' StartRecord, 2 for MaxRecords, 3 for OrderBy and 4 for ApproxRecords. Numbers
                ' are written in invariant culture so they parse the same on any locale.
                rows.Add(New String() {kv.Key, _
                    kv.Value.StartRecord.ToString(CultureInfo.InvariantCulture), _
                    kv.Value.MaxRecords.ToString(CultureInfo.InvariantCulture), _
                    kv.Value.OrderBy, _
                    kv.Value.ApproxRecords.ToString(CultureInfo.InvariantCulture)})
            Next
            Return rows.ToArray()
        End Function

        Public Shared Function FromJaggedArray(ByVal rows As String()()) As Dictionary(Of String, PositionInfo)
            Dim result As New Dictionary(Of String, PositionInfo)
            ' A Nothing array gives an empty dictionary, so ApplyPositionInfos then changes
            ' nothing.
            If rows Is Nothing Then Return result
            For Each r As String() In rows
                Dim pi As New PositionInfo
                ' Each row needs at least five entries, and the number fields must be integers. If
                ' not, the indexing or Integer.Parse throws.
                pi.StartRecord = Integer.Parse(r(1), CultureInfo.InvariantCulture)
                pi.MaxRecords = Integer.Parse(r(2), CultureInfo.InvariantCulture)
                pi.OrderBy = r(3)
                pi.ApproxRecords = Integer.Parse(r(4), CultureInfo.InvariantCulture)
                ' If two rows name the same table, the later row wins.
                result(r(0)) = pi
            Next
            Return result
        End Function

        ''' <summary>Writes the given values into the pump's own PositionInfo objects.</summary>
        Public Shared Sub ApplyPositionInfos(ByVal pump As IDataPump, ByVal infos As Dictionary(Of String, PositionInfo))
            For Each kv As KeyValuePair(Of String, PositionInfo) In infos
                ' Values are copied field by field into the pump's existing object, which is
                ' created if missing, rather than replacing it. Any caller already holding that
                ' object sees the new window.
                Dim pi As PositionInfo = pump.GetPositionInfo(kv.Key)
                pi.StartRecord = kv.Value.StartRecord
                pi.MaxRecords = kv.Value.MaxRecords
                pi.OrderBy = kv.Value.OrderBy
                pi.ApproxRecords = kv.Value.ApproxRecords
            Next
        End Sub
    End Class
End Namespace
