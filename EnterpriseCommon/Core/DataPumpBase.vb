Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder

Namespace Core
    ''' <summary>
    ''' What every data pump holds: the three filter sets, the search expression and one
    ''' paging window per table. The moving of data is left to the pump that inherits it.
    ''' </summary>
    Public MustInherit Class DataPumpBase
        Implements IDataPump

        Private m_Positions As New Dictionary(Of String, PositionInfo)(StringComparer.OrdinalIgnoreCase)

        Public Property SessionFilters() As FilterSet Implements IDataPump.SessionFilters
        Public Property FormFilters() As FilterSet Implements IDataPump.FormFilters
        Public Property ExtraFilters() As FilterSet Implements IDataPump.ExtraFilters
        Public Property SearchExpr() As QExpr Implements IDataPump.SearchExpr

        Public MustOverride ReadOnly Property Filters() As FilterInfo() Implements IDataPump.Filters

        ''' <summary>The same object for a table every time, so that a caller can set it before Fill.</summary>
        Public Function GetPositionInfo(ByVal tableName As String) As PositionInfo Implements IDataPump.GetPositionInfo
            Dim pi As PositionInfo = Nothing
            If Not m_Positions.TryGetValue(tableName, pi) Then
                pi = New PositionInfo
                m_Positions(tableName) = pi
            End If
            Return pi
        End Function

        Public MustOverride Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing) Implements IDataPump.Fill
        Public MustOverride Sub PopulateDefaultValues(ByVal dataSet As DataSet) Implements IDataPump.PopulateDefaultValues
        Public MustOverride Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet Implements IDataPump.Update
        Public MustOverride Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = Nothing) As DataSet Implements IDataPump.ExecuteStoredProc
        Public MustOverride Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef output_args As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet Implements IDataPump.ExecuteStoredProcReturningDataSet
    End Class
End Namespace
