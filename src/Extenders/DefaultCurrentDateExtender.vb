' After a fill, writes the current date and time into the listed DateTime columns of TargetTable,
' in every row where the value is DBNull or not later than the fixed cutoff in the code. Fields
' holds the column names separated by semicolons, and both properties must be set before Filled
' runs.
Imports EnterpriseCommon
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core

Namespace Extenders
    <ObjectExtender("DefaultCurrentDate")> _
    Public Class DefaultCurrentDateExtender
        Inherits DefaultObjectExtender

        Private m_TargetTable As String = Nothing
        Private m_Fields As String
        Private m_Entries As Dictionary(Of String, String)

        Public Property TargetTable() As String
            Get
                Return Me.m_TargetTable
            End Get
            Set(ByVal value As String)
                Me.m_TargetTable = value
            End Set
        End Property

        Public Property Fields() As String
            Get
                Return Me.m_Fields
            End Get
            Set(ByVal value As String)
                If (value = Me.m_Fields) Then
                    Return
                End If

                Me.m_Fields = value
            End Set
        End Property

        Public Overrides Sub Filled(ByVal businessObject As IBusinessObject)
            Diag.Trace(businessObject)
            Diag.Dbg("target table: {0}", Me.m_TargetTable)

            Diag.Assert(Not StringHelper.Nihil(Me.m_TargetTable, False), "TargetTable not specified for DefaultsExtender")
            Diag.Assert(Not StringHelper.Nihil(Me.m_Fields, False), "SetValues not specified for DefaultsExtender")

            MyBase.Filled(businessObject)

            ' A missing target table is skipped without an error.
            If Not businessObject.DataSet.Tables.Contains(Me.m_TargetTable) Then
                Return
            End If

            Dim table As DataTable = businessObject.DataSet.Tables(Me.m_TargetTable)
            ' Names are split on ";" but not trimmed, so "A; B" looks for a column named " B".
            Dim fieldArray() As String = (Me.m_Fields.Split(";"c))

            For Each row As DataRow In table.Rows
                For Each field As String In fieldArray
                    ' Each listed column must exist and be DateTime, checked on every row.
                    Diag.Assert(table.Columns.Contains(field), "unknown column {0} in table {1}", field, Me.m_TargetTable)
                    Diag.Assert(table.Columns(field).DataType Is GetType(DateTime), "invalid column type for DefaultCurrentDateExtender: column {0} in table {1} must have DateTime type", field, Me.m_TargetTable)

                    ' The DBNull test comes first so that Convert.ToDateTime sees only real
                    ' values; later dates are left unchanged.
                    If (row.Item(field) Is System.DBNull.Value) OrElse Convert.ToDateTime(row.Item(field)) <= New DateTime(1980, 1, 1) Then
                        row.Item(field) = DateTime.Now
                    End If

                Next
            Next
        End Sub

    End Class

End Namespace
