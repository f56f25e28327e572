Namespace Core
    ''' <summary>
    ''' [New] is bracketed because New is a Visual Basic keyword.
    ''' </summary>
    Public Enum DBTableMode
        [New]
        Existing
    End Enum
End Namespace
