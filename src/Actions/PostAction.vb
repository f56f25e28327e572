' Enables and runs a posting step carried out by the inherited stored-procedure call. ShouldEnable
' refuses rows the base class rejects, rows whose string key still holds the placeholder
' "DEFAULT", and rows flagged as posted in the column named by PostedFieldName. Perform saves
' pending edits, runs the inherited call, then refills the business object. Subclasses build on
' both methods.
Imports EnterpriseClient.Core
Imports EnterpriseCommon.Core
Namespace Actions

    <Action("PostAction")> Public Class PostAction
        Inherits StoredProcedureCall

        ''' <summary>
        ''' Defaults to "Posted". When the table has no column of this name, the posted check is
        ''' skipped rather than failing.
        ''' </summary>
        Private m_PostedFieldName As String = "Posted"

        Public Property PostedFieldName() As String
            Get
                Return m_PostedFieldName
            End Get
            Set(ByVal Value As String)
                m_PostedFieldName = Value
            End Set
        End Property

        Public Overrides Function ShouldEnable(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, ByVal row As System.Data.DataRow) As Boolean
            ' Action may not be performed on new records
            If Not (MyBase.ShouldEnable(businessObject, row)) Then
                Return False
            End If

            ' Only string key columns are tested, and only for the exact text "DEFAULT". A key
            ' column OrderNumber = "DEFAULT" disables the action, while a Guid or integer key is
            ' never inspected.
            For Each column As System.Data.DataColumn In row.Table.PrimaryKey
                Select Case column.ColumnName
                    ' Keys set to 'DEFAULT' or to any _XXX column may break stored procedure
                    Case "CompanyID", "DivisionID", "DepartmentID", _
                            "_CompanyID", "_DivisionID", "_DepartmentID"
                        Continue For
                    Case Else
                        If column.DataType Is GetType(String) Then
                            If Not IsDBNull(row(column)) AndAlso row(column).ToString = "DEFAULT" Then
                                Return False
                            End If
                        End If
                End Select
            Next

            If row.Table.Columns.Contains(m_PostedFieldName) Then
                If Not IsDBNull(row(m_PostedFieldName)) AndAlso _
                        Convert.ToBoolean(row(m_PostedFieldName)) Then
                    Return False
                End If
            End If
            Return True
        End Function

        Public Overrides Sub Perform(ByVal businessObject As EnterpriseClient.Core.IBusinessObject, _
                    ByVal row As System.Data.DataRow, _
                    Optional ByVal additionalParams As EnterpriseCommon.Core.FilterSet = Nothing, _
                    Optional ByRef outputParams As EnterpriseCommon.Core.FilterSet = Nothing)

            ' Update runs before the inherited call and Fill after it, so the stored procedure is
            ' invoked only once pending row edits have been written.
            businessObject.Update()
            MyBase.Perform(businessObject, row, additionalParams, outputParams)
            businessObject.Fill(Nothing)
        End Sub

    End Class

End Namespace
