Namespace Core
    ''' <summary>
    ''' The paging window of one table. -1 means the pump has not been told a window.
    ''' </summary>
    <Serializable()> _
    Public Class PositionInfo
        Public Property StartRecord As Integer = -1
        Public Property MaxRecords As Integer = -1
        Public Property OrderBy As String
        ''' <summary>The number of records the whole list holds, as far as the server knows.</summary>
        Public Property ApproxRecords As Integer = -1
    End Class
End Namespace
