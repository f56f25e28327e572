Namespace Core
    ''' <summary>
    ''' Which view of a business object is meant. The names are aliases of two values:
    ''' the list of records, and the edit view of one record.
    ''' </summary>
    Public Enum DBTableType
        List = 0
        Itself = 0
        Table = 0
        MasterTable = 0
        Master = 0
        EditView = 1
        Detail = 1
        Extension = 1
        DetailTable = 1
    End Enum
End Namespace
