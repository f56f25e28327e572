Namespace Util
    Public Class XsdType
        ''' <summary>The .NET type of an XSD data type name such as "int" or "xs:dateTime".</summary>
        Public Shared Function XsdDataTypeToType(ByVal name As String) As Type
            ' Trim throws on Nothing. Everything up to the first colon is dropped, so "
            ' xs:dateTime " becomes "dateTime" and maps to Date. Under the default Option Compare
            ' Binary the cases match case-sensitively, so "Int" throws.
            Dim n As String = name.Trim()
            If n.Contains(":") Then n = n.Substring(n.IndexOf(":"c) + 1)
            Select Case n
                Case "string"
                    Return GetType(String)
                Case "int"
                    Return GetType(Integer)
                Case "long"
                    Return GetType(Long)
                Case "short"
                    Return GetType(Short)
                Case "boolean"
                    Return GetType(Boolean)
                ' Both names map to Date, so the result does not tell a date from a dateTime.
                Case "dateTime", "date"
                    Return GetType(Date)
                Case "decimal"
                    Return GetType(Decimal)
                Case "double"
                    Return GetType(Double)
                Case "float"
                    Return GetType(Single)
                ' Names not listed, such as "byte" or "anyURI", also throw; the message shows the
                ' name as it was passed, untrimmed.
                Case Else
                    Throw New ArgumentException("unknown XSD data type: " & name)
            End Select
        End Function
    End Class
End Namespace
