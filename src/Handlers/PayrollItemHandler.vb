' Fills a payroll detail row from the payroll items master when its PayrollItemID is set. Handle
' finds the master row with that ID within the session filters and copies its description, limits,
' amounts, employer share, GL accounts, Frm941 and W2Box columns into the row. A null or empty ID,
' or no matching master row, leaves the row unchanged. All copies happen inside one
' BeginEdit/EndEdit pair.
Option Strict On

Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Core

Namespace Handlers

<Core.FieldHandlerAttribute("PayrollItem")>
Public Class PayrollItemHandler
    Inherits Core.FieldHandler

    Public Overrides ReadOnly Property FieldNames() As String()
        Get
            ' Only PayrollItemID is listed, so the columns Handle writes are not among this
            ' handler's own fields.
            Return New String() {"PayrollItemID"}
        End Get
    End Property

    Public Overrides Sub Handle(ByVal row As DataRow, ByVal oldValue As Object)
        Dim view As DataView
        Dim elems() As DataRow
        Dim criteria As FilterSet

        If Not IsDBNull(row("PayrollItemID")) Then
            ' An empty-string ID is skipped just like DBNull; the ToLower call does not change
            ' this test.
            If row("PayrollItemID").ToString.ToLower <> "" Then
                ' Lookup the payroll item here

                view = BusinessObject.GetDataView(row, "PayrollItemsMaster")
                ' Adding to the Clone result rather than to SessionFilters keeps the PayrollItemID
                ' criterion local to this lookup.
                criteria = BusinessObject.DataPump.SessionFilters.Clone
                criteria.Add("PayrollItemID", row("PayrollItemID"))

                ' Select runs on the view's underlying table, so rows are matched by the SQL
                ' filter text alone, not by any row filter the view carries.
                elems = view.Table.Select(criteria.ToSqlFilter)
                If elems Is Nothing OrElse elems.Length = 0 Then Return
                ' The ID is treated as a primary key; if more than one row matches anyway, the
                ' first one is copied.
                Diag.Assert(elems.Length = 1, "too many rows selected using primary key criteria")
                ' Edit mode holds the many assignments as one pending change until EndEdit.
                row.BeginEdit()
                row("PayrollItemDescription") = elems(0)("PayrollItemDescription")
                row("Basis") = elems(0)("Basis")
                row("PayrollItemTypeID") = elems(0)("PayrollItemTypeID")
                row("YTDMaximum") = elems(0)("YTDMaximum")
                row("Minimum") = elems(0)("Minimum")
                row("WageHigh") = elems(0)("WageHigh")
                row("WageLow") = elems(0)("WageLow")
                row("ItemAmount") = elems(0)("ItemAmount")
                row("ItemPercent") = elems(0)("ItemPercent")
                row("PercentAmount") = elems(0)("PercentAmount")
                row("TotalAmount") = elems(0)("TotalAmount")
                row("ApplyItem") = elems(0)("ApplyItem")
                ' The master GL columns are renamed here: GLAccount, GLAccount2 and GLAccount3
                ' fill the employee credit, employer debit and employer credit accounts, in that
                ' order.
                row("GLEmployeeCreditAccount") = elems(0)("GLAccount")
                row("GLEmployerDebitAccount") = elems(0)("GLAccount2")
                row("GLEmployerCreditAccount") = elems(0)("GLAccount3")
                row("Employer") = elems(0)("Employer")
                row("EmployerItemAmount") = elems(0)("EmployerItemAmount")
                row("EmployerItemPercent") = elems(0)("EmployerItemPercent")
                row("EmployerPercentAmount") = elems(0)("EmployerPercentAmount")
                row("EmployerTotalAmount") = elems(0)("EmployerTotalAmount")
                row("DefaultItem") = elems(0)("DefaultItem")
                row("Frm941Line2") = elems(0)("Frm941Line2")
                row("Frm941Line3") = elems(0)("Frm941Line3")
                row("Frm941Line4") = elems(0)("Frm941Line4")
                row("Frm941Line6a") = elems(0)("Frm941Line6a")
                row("Frm941Line6b") = elems(0)("Frm941Line6b")
                row("Frm941Line7") = elems(0)("Frm941Line7")
                row("Frm941Line9") = elems(0)("Frm941Line9")
                row("Frm941Line12") = elems(0)("Frm941Line12")
                row("W2Box1") = elems(0)("W2Box1")
                row("W2Box2") = elems(0)("W2Box2")
                row("W2Box3") = elems(0)("W2Box3")
                row("W2Box4") = elems(0)("W2Box4")
                row("W2Box5") = elems(0)("W2Box5")
                row("W2Box6") = elems(0)("W2Box6")
                row("W2Box7") = elems(0)("W2Box7")
                row("W2Box8") = elems(0)("W2Box8")
                row("W2Box9") = elems(0)("W2Box9")
                row("W2Box10") = elems(0)("W2Box10")
                row("W2Box11") = elems(0)("W2Box11")
                row("W2Box12") = elems(0)("W2Box12")
                row("W2Box13") = elems(0)("W2Box13")
                row("W2Box13b") = elems(0)("W2Box13b")
                row("W2Box14") = elems(0)("W2Box14")
                row("W2Box15") = elems(0)("W2Box15")
                row("W2Box17") = elems(0)("W2Box17")
                row("W2Box18") = elems(0)("W2Box18")
                row("W2Box20") = elems(0)("W2Box20")
                row("W2Box21") = elems(0)("W2Box21")
                row.EndEdit()
            End If
        End If
    End Sub
End Class

End Namespace
