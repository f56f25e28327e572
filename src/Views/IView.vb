' Defines what a data view must offer: capability flags, plus select, add, update and delete calls
' that take keys and values as dictionaries.
Namespace Views
    Public Interface IView
        ReadOnly Property CanInsert As Boolean
        ReadOnly Property CanUpdate As Boolean
        ReadOnly Property CanDelete As Boolean
        ReadOnly Property CanPage As Boolean

        Function AddNew(ByVal values As IDictionary) As Object
        Sub CancelNew()
        ''' <summary>
        ''' Because approxRecords is passed ByRef, the method hands a record count back to the
        ''' caller along with the returned rows.
        ''' </summary>
        Function ExecuteSelect(ByVal sortExpression As String, ByVal startRecord As Integer, ByVal maxRecords As Integer, ByRef approxRecords As Integer) As IEnumerable
        Function ExecuteUpdate(ByVal keys As IDictionary, ByVal values As IDictionary) As Integer
        Function ExecuteDelete(ByVal keys As IDictionary) As Integer
        Function ShouldEnableField(ByVal fieldName As String) As Boolean
        Function GetDataColumns() As DataColumn()

        ReadOnly Property Name As String
    End Interface

End Namespace
