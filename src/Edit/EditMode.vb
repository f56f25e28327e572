Namespace Edit
    ''' <summary>
    ''' Plain is value 0, so unset EditMode fields read as Plain.
    ''' </summary>
    Public Enum EditMode
        Plain
        ExternalLookup
        ExternalChild
    End Enum
End Namespace
