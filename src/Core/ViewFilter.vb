Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder


Namespace Core


    ''' <summary>
    ''' Describes the filters performed to two-part detail record from the master record
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class ViewFilter
        Public Sub New(ByVal info As ViewFilterInfo)
            m_Info = info
        End Sub

        ''' <summary>
        ''' Gets the filter on the underlying table built from the master row
        ''' </summary>
        ''' <param name="row">Master row</param>
        ''' <returns>Filter expression as text, or Nothing if no filter fields are defined</returns>
        ''' <remarks></remarks>
        Public Function GetFilterString(ByVal row As DataRow) As String
            ' With no filter fields the result is Nothing, not an empty expression, so callers
            ' must check for it.
            If m_Info.Fields Is Nothing OrElse m_Info.Fields.Length = 0 Then
                Return Nothing
            End If
            Dim filters As New List(Of QExpr)
            For Each field As ViewFilterFieldInfo In m_Info.Fields
                Dim fieldValue As Object
                ' Each field must be a column of the master row, or the lookup throws.
                fieldValue = row.Item(field.Field)
                ' A null master value becomes an IS NULL test, because an equality against null
                ' would match nothing.
                If IsDBNull(fieldValue) Then
                    filters.Add(New QIsNull(field.TargetField))
                Else
                    filters.Add(New QEquals(field.TargetField, QExpr.WrapValue(fieldValue)))
                End If
            Next
            ' All conditions are combined with AND. For master values A = 5 and B = null, the
            ' filter requires the first target field to equal 5 and the second to be null.
            Dim filter As New QAnd(filters)
            Return filter.ToString
        End Function

        Private m_Info As ViewFilterInfo
    End Class
End Namespace
