Imports System.Data
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta

Namespace Handlers

    <Core.FieldHandler("Memorize")>
    Public Class MemorizeHandler

        Inherits Core.FieldHandler

        Public Overrides ReadOnly Property FieldNames() As String()

            Get

                Return New String() {"Memorize"}

            End Get

        End Property

        Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)

            ' Toggles the flag. DBNull counts as unset and becomes True; otherwise True becomes
            ' False and False becomes True.
            If (IsDBNull(row("Memorize"))) Then
                row("Memorize") = True
            Else
                row("Memorize") = Not CBool(row("Memorize"))
            End If

            ' The new flag becomes 1 or 0 for the SQL text.
            Dim intVal As Integer = IIf(CBool(row("Memorize")), 1, 0)
            Dim strFilters As String = Nothing
            Dim filters As FilterSet = FilterSet.CreateFromPrimaryKey(row)

            For Each o As Object In filters.Values

                ' If any primary key value is Nothing or DBNull, the method returns after the
                ' in-memory toggle and sends no update to the database.
                If (o Is Nothing OrElse o Is DBNull.Value) Then

                    Return

                End If

            Next

            Dim table As String = row.Table.TableName

            ' Maps the DataTable name to its SQL name from the business object's metadata. If no
            ' TableInfo matches, or GetSqlName returns Nothing, the DataTable name is used as is.
            For Each ti As TableInfo In Me.BusinessObject.ObjectInfo.Tables

                If (ti.Name = table) Then

                    If (Not ti.GetSqlName() Is Nothing) Then

                        table = ti.GetSqlName()

                    End If

                    Exit For

                End If

            Next

            strFilters = filters.ToSqlFilter()

            ' For example, table Orders with flag 1 gives UPDATE [Orders] SET Memorize=1 WHERE
            ' followed by the key filter from ToSqlFilter.
            Dim cmd As String = String.Format("UPDATE [{0}] SET Memorize={1} WHERE {2}", table, intVal, strFilters)
            Dim p As FilterSet = New FilterSet()

            ' The command is sent with the active session's company, division, department,
            ' employee ID and password, plus RegisterCode UpdateMemorize.
            p.Add("CompanyID", EnterpriseCommon.Core.SessionData.ActiveInstance.SessionFilters("CompanyID"))
            p.Add("DivisionID", EnterpriseCommon.Core.SessionData.ActiveInstance.SessionFilters("DivisionID"))
            p.Add("DepartmentID", EnterpriseCommon.Core.SessionData.ActiveInstance.SessionFilters("DepartmentID"))
            p.Add("EmployeeID", EnterpriseCommon.Core.SessionData.ActiveInstance.EmployeeID)
            p.Add("EmployeePassword", EnterpriseCommon.Core.SessionData.ActiveInstance.EmployeePassword)
            p.Add("RegisterCode", "UpdateMemorize")
            p.Add("CommandText", cmd)

            Me.BusinessObject.DataPump.ExecuteStoredProc("enterprise.SysExec", Nothing, Nothing, p, Nothing, Nothing, True, 0)

        End Sub

    End Class

End Namespace
