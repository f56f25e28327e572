' Stand-in for the product's DataPumpService web service (proxy: src/WsDataPumpNS/Services.vb). Each call
' makes a server data pump, sets it up from the request and runs the one operation.
Imports System.Globalization
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Util

<WebService(Namespace:=ServerLink.DataNs)>
Public Class DataPumpService
    Inherits WebService

    ''' <summary>
    ''' A server pump with the request's session filters; calls that send none (Update, the stored procedures)
    ''' get those of the login kept in this session.
    ''' </summary>
    Private Shared Function Pump(ByVal objectName As String, ByVal isList As Boolean, ByVal sessionFilters As String()()) As IDataPump
        Dim p As IDataPump = Accessor.GetDataPump(objectName, TableType(isList))
        p.SessionFilters = ToFilterSet(sessionFilters)
        If p.SessionFilters Is Nothing AndAlso SessionData.ActiveInstance.SessionFilters IsNot Nothing Then
            p.SessionFilters = SessionData.ActiveInstance.SessionFilters.Clone()
        End If
        Return p
    End Function

    ''' <summary>The set column defaults as {"Table.Column", invariant value} rows (WsDataPump.ApplyDefaultValues).</summary>
    Private Shared Function Defaults(ByVal ds As DataSet) As String()()
        Dim rows As New List(Of String())
        For Each t As DataTable In ds.Tables
            For Each c As DataColumn In t.Columns
                If Not IsDBNull(c.DefaultValue) Then rows.Add(New String() {t.TableName & "." & c.ColumnName, Convert.ToString(c.DefaultValue, CultureInfo.InvariantCulture)})
            Next
        Next
        Return rows.ToArray()
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetFilters(ByVal objectName As String, ByVal isList As Boolean) As Xml.XmlElement
        Try
            Return SimpleXmlSerializer.Serialize(Of FilterInfo())(Pump(objectName, isList, Nothing).Filters)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    ''' <summary>
    ''' Fills a new empty schema; a single-table or lookup-only fill instead fills the client's copy (deltaDS),
    ''' which holds the root row. Position infos go in and come back; defValues comes back.
    ''' </summary>
    <WebMethod(EnableSession:=True)>
    Public Function GetDataSet(ByVal objectName As String, ByVal isList As Boolean, ByVal sessionFilters As String()(), ByVal formFilters As String()(), ByVal lookupOnly As Boolean, ByVal searchExpr As Xml.XmlElement, ByRef defValues As String()(), ByVal extraFilters As String()(), ByVal tableToFill As String, ByRef positionHeader As String()(), ByVal deltaDS As DataSet) As DataSet
        Try
            Dim p As IDataPump = Pump(objectName, isList, sessionFilters)
            p.FormFilters = ToFilterSet(formFilters)
            p.ExtraFilters = ToFilterSet(extraFilters)
            If searchExpr IsNot Nothing Then p.SearchExpr = SimpleXmlSerializer.Deserialize(Of QExpr)(searchExpr)
            PositionHelper.ApplyPositionInfos(p, PositionHelper.FromJaggedArray(positionHeader))
            Dim ds As DataSet = deltaDS
            If ds Is Nothing Then ds = Accessor.GetSchema(objectName, TableType(isList))
            p.Fill(ds, lookupOnly, tableToFill)
            positionHeader = PositionHelper.ToJaggedArray(PositionHelper.GrabPositionInfos(p, ds))
            defValues = Defaults(ds)
            Return ds
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function GetDefaultValues(ByVal objectName As String, ByVal isList As Boolean, ByVal sessionFilters As String()()) As String()()
        Try
            Dim ds As DataSet = Accessor.GetSchema(objectName, TableType(isList))
            Pump(objectName, isList, sessionFilters).PopulateDefaultValues(ds)
            Return Defaults(ds)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    ''' <summary>Saves the client's changes and returns the saved rows (server values, new keys).</summary>
    <WebMethod(EnableSession:=True)>
    Public Function Update(ByVal objectName As String, ByVal isList As Boolean, ByVal deltaDS As DataSet) As DataSet
        Try
            Return Pump(objectName, isList, Nothing).Update(deltaDS, False)
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function ExecuteStoredProc(ByVal objectName As String, ByVal isList As Boolean, ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As String()(), ByRef outputArgs As String()(), ByVal deltaDS As DataSet, ByVal commandTimeout As Integer) As DataSet
        Try
            Dim output As FilterSet = ToFilterSet(outputArgs)
            Dim result As DataSet = Pump(objectName, isList, Nothing).ExecuteStoredProc(name, messageParamName, messageParamOut, ToFilterSet(args), output, deltaDS, False, commandTimeout)
            If output IsNot Nothing Then outputArgs = output.ToJaggedArray()
            Return result
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function

    <WebMethod(EnableSession:=True)>
    Public Function ExecuteStoredProcReturningDataSet(ByVal objectName As String, ByVal isList As Boolean, ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As String()(), ByRef outputArgs As String()(), ByVal deltaDS As DataSet) As DataSet
        Try
            Dim output As FilterSet = ToFilterSet(outputArgs)
            Dim result As DataSet = Pump(objectName, isList, Nothing).ExecuteStoredProcReturningDataSet(name, messageParamName, messageParamOut, ToFilterSet(args), output, deltaDS, False)
            If output IsNot Nothing Then outputArgs = output.ToJaggedArray()
            Return result
        Catch ex As Exception
            Throw Fault(ex)
        End Try
    End Function
End Class
