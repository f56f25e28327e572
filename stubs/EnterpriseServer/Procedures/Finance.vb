' Stand-in for the product's server: the stored procedures of bank reconciliation, vendor payments, the
' general ledger, payroll and companies (see StoredProcedures.vb for how procedures are found).
Imports EnterpriseCommon.Util
Imports EnterpriseServer.Core

Namespace Procedures
    Public Class FinanceProcedures
#Region "Bank reconciliation"

        ''' <summary>
        ''' With RefreshData 1, copies the bank's unreconciled items dated up to BankRecEndDate into the detail
        ''' tables (cleared marks of items already there are kept, items no longer open are dropped). Returns
        ''' StartingBalance (the reconciled items), PeriodCredit/PeriodDebit (the open items), PeriodBalance and
        ''' BookBalance, amounts in the bank's currency times each item's rate.
        ''' </summary>
        <StoredProcedure("enterprise.BankReconciliation_Prepare")>
        Public Shared Sub PrepareReconciliation(ByVal ctx As ProcedureContext)
            Dim where As String = KeyWhere & " AND BankID = @p3"
            Dim bank As Object() = Key(ctx, ctx.Input("BankID"))
            If IsTrue(ctx.Input("RefreshData")) Then
                For Each side As String In {"Credit", "Debit"}
                    Dim work As String = "[BankReconciliationDetail" & side & "s]"
                    Dim open As String = " FROM BankTransactions" & where & " AND TransactionType = @p4 AND COALESCE(Reconciled, 0) = 0 AND TransactionDate <= @p5"
                    Dim args As Object() = Key(ctx, ctx.Input("BankID"), side, CDate(ctx.Input("BankRecEndDate")).Date.AddDays(1).AddSeconds(-1))
                    ctx.Execute("DELETE FROM " & work & where & " AND " & side & "Number NOT IN (SELECT TransactionNumber" & open & ")", args)
                    ctx.Execute("INSERT INTO " & work & " (CompanyID, DivisionID, DepartmentID, BankID, " & side & "Number, BankRecDate, Description, BankRecAmount, CurrencyExchangeRate, BankRecCleared)" &
                                " SELECT CompanyID, DivisionID, DepartmentID, BankID, TransactionNumber, TransactionDate, Description, Amount, CurrencyExchangeRate, 0" & open &
                                " AND TransactionNumber NOT IN (SELECT " & side & "Number FROM " & work & where & ")", args)
                Next
            End If
            Dim starting As Decimal = Total(ctx, "SELECT SUM(CASE TransactionType WHEN 'Credit' THEN 1 ELSE -1 END * Amount * CurrencyExchangeRate) FROM BankTransactions" & where & " AND Reconciled = 1", bank)
            Dim credit As Decimal = Total(ctx, "SELECT SUM(BankRecAmount * CurrencyExchangeRate) FROM BankReconciliationDetailCredits" & where, bank)
            Dim debit As Decimal = Total(ctx, "SELECT SUM(BankRecAmount * CurrencyExchangeRate) FROM BankReconciliationDetailDebits" & where, bank)
            ctx.Output("StartingBalance") = CDbl(starting)
            ctx.Output("PeriodCredit") = CDbl(credit)
            ctx.Output("PeriodDebit") = CDbl(debit)
            ctx.Output("PeriodBalance") = CDbl(credit - debit)
            ctx.Output("BookBalance") = CDbl(starting + credit - debit)
            ctx.Output("Result") = 1
        End Sub

        ''' <summary>Records the figures of a reconciliation about to be posted.</summary>
        <StoredProcedure("enterprise.Bank_CreateReconciliationSummary")>
        Public Shared Sub CreateReconciliationSummary(ByVal ctx As ProcedureContext)
            InsertSummary(ctx, Guid.NewGuid().ToString(), "Post")
        End Sub

        ''' <summary>Records the figures of a printed reconciliation under the client's BankRecID.</summary>
        <StoredProcedure("enterprise.BankReconciliation_Print")>
        Public Shared Sub PrintReconciliation(ByVal ctx As ProcedureContext)
            InsertSummary(ctx, CStr(ctx.Input("BankRecID")), "Print")
        End Sub

        ''' <summary>
        ''' Marks the cleared items reconciled (dated the reconciliation's end date) and drops them from the
        ''' detail tables; interest, charges and adjustment become reconciled items of the bank and are reset.
        ''' </summary>
        <StoredProcedure("enterprise.BankReconciliation_Post")>
        Public Shared Sub PostReconciliation(ByVal ctx As ProcedureContext)
            Dim where As String = KeyWhere & " AND BankID = @p3"
            Dim bank As Object() = Key(ctx, ctx.Input("BankID"))
            Dim found As DataTable = ctx.Query("SELECT * FROM BankReconciliation" & where, bank)
            If found.Rows.Count = 0 Then
                ctx.Message = "The bank reconciliation does not exist."
                Return
            End If
            Dim head As DataRow = found.Rows(0)
            Dim cutoff As Object = head("BankRecEndDate")
            For Each side As String In {"Credit", "Debit"}
                Dim work As String = "[BankReconciliationDetail" & side & "s]"
                ctx.Execute("UPDATE BankTransactions SET Reconciled = 1, ReconciledDate = @p4" & where &
                            " AND TransactionNumber IN (SELECT " & side & "Number FROM " & work & where & " AND BankRecCleared = 1)", Key(ctx, ctx.Input("BankID"), cutoff))
                ctx.Execute("DELETE FROM " & work & where & " AND BankRecCleared = 1", bank)
            Next
            For Each item As String() In {({"BankRecIntrest", "Credit", "Interest"}), ({"BankRecServiceCharge", "Debit", "Service charge"}),
                                          ({"BankRecOtherCharges", "Debit", "Other charges"}), ({"BankRecAdjustment", "Debit", "Adjustment"})}
                Dim amount As Decimal = Dec(head(item(0)))
                If amount = 0 Then Continue For
                ctx.Execute("INSERT INTO BankTransactions (CompanyID, DivisionID, DepartmentID, BankID, TransactionNumber, TransactionDate, TransactionType, Description, Amount, CurrencyExchangeRate, Reconciled, ReconciledDate)" &
                            " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, 1.0, 1, @p5)",
                            Key(ctx, ctx.Input("BankID"), "REC-" & Guid.NewGuid().ToString("N").Substring(0, 8), cutoff, item(1), item(2), amount))
            Next
            ctx.Execute("UPDATE BankReconciliation SET BankRecIntrest = 0, BankRecServiceCharge = 0, BankRecOtherCharges = 0, BankRecAdjustment = 0" & where, bank)
        End Sub

        ''' <summary>A BankReconciliationSummary row from the inputs that name its columns.</summary>
        Private Shared Sub InsertSummary(ByVal ctx As ProcedureContext, ByVal id As String, ByVal type As String)
            Dim values As New Dictionary(Of String, Object) From {{"BankRecID", id}, {"SummaryType", type}}
            For Each column As String In Database.Columns(ctx.Connection, "BankReconciliationSummary")
                If ctx.Input.ContainsKey(column) AndAlso Not values.ContainsKey(column) Then values(column) = ctx.Input(column)
            Next
            Dim names As New List(Of String)
            Dim params As New List(Of String)
            For Each c As String In values.Keys
                names.Add("[" & c & "]")
                params.Add("@p" & params.Count)
            Next
            ctx.Execute("INSERT INTO BankReconciliationSummary (" & String.Join(", ", names) & ") VALUES (" &
                        String.Join(", ", params) & ")", New List(Of Object)(values.Values).ToArray())
        End Sub

#End Region

#Region "Payments and ledger"

        ''' <summary>Sets an unposted payment's Amount to the sum of its lines' AppliedAmount.</summary>
        <StoredProcedure("enterprise.Payment_Recalc")>
        Public Shared Sub RecalcPayment(ByVal ctx As ProcedureContext)
            ctx.Execute("UPDATE PaymentsHeader SET Amount = (SELECT COALESCE(SUM(AppliedAmount), 0) FROM PaymentsDetail" & KeyWhere & " AND PaymentID = @p3)" &
                        KeyWhere & " AND PaymentID = @p3 AND COALESCE(Posted, 0) = 0", Key(ctx, ctx.Input("PaymentID")))
        End Sub

        ''' <summary>
        ''' Posts a transaction whose lines' debits equal their credits into the accounts' balances. Refuses one
        ''' that is posted, has no lines, names an unknown account or is out of balance (DisbalanceAmount =
        ''' debits - credits); IsValid tells whether it was posted.
        ''' </summary>
        <StoredProcedure("enterprise.LedgerTransaction_Post")>
        Public Shared Sub PostLedgerTransaction(ByVal ctx As ProcedureContext)
            Dim where As String = KeyWhere & " AND GLTransactionNumber = @p3"
            Dim number As Object() = Key(ctx, ctx.Input("GLTransactionNumber"))
            ctx.Output("IsValid") = 0
            Dim head As DataTable = ctx.Query("SELECT GLTransactionPostedYN FROM LedgerTransactions" & where, number)
            Dim lines As DataTable = ctx.Query("SELECT d.GLAccountNumber, SUM(COALESCE(d.GLDebitAmount, 0)) AS Debit, SUM(COALESCE(d.GLCreditAmount, 0)) AS Credit, COUNT(a.GLAccountNumber) AS Known" &
                " FROM LedgerTransactionsDetail d LEFT JOIN LedgerChartOfAccounts a ON a.CompanyID = d.CompanyID AND a.DivisionID = d.DivisionID" &
                " AND a.DepartmentID = d.DepartmentID AND a.GLAccountNumber = d.GLAccountNumber" &
                " WHERE d.CompanyID = @p0 AND d.DivisionID = @p1 AND d.DepartmentID = @p2 AND d.GLTransactionNumber = @p3 GROUP BY d.GLAccountNumber", number)
            Dim disbalance As Decimal = 0
            Dim unknown As DataRow = Nothing
            For Each r As DataRow In lines.Rows
                disbalance += Math.Round(Dec(r("Debit")) - Dec(r("Credit")), 2)
                If unknown Is Nothing AndAlso CLng(r("Known")) = 0 Then unknown = r
            Next
            ctx.Output("DisbalanceAmount") = CDbl(disbalance)
            If head.Rows.Count = 0 Then
                ctx.Message = "The transaction does not exist."
            ElseIf IsTrue(head.Rows(0)(0)) Then
                ctx.Message = "The transaction is already posted."
            ElseIf lines.Rows.Count = 0 Then
                ctx.Message = "The transaction has no lines."
            ElseIf unknown IsNot Nothing Then
                ctx.Message = "Unknown account: " & Convert.ToString(unknown("GLAccountNumber"))
            ElseIf disbalance <> 0 Then
                ctx.Message = String.Format(CultureInfo.InvariantCulture, "The transaction is out of balance by {0:0.00}.", disbalance)
            Else
                For Each r As DataRow In lines.Rows
                    ctx.Execute("UPDATE LedgerChartOfAccounts SET GLAccountBalance = COALESCE(GLAccountBalance, 0) + @p4" & KeyWhere & " AND GLAccountNumber = @p3",
                                Key(ctx, r("GLAccountNumber"), Dec(r("Debit")) - Dec(r("Credit"))))
                Next
                ctx.Execute("UPDATE LedgerTransactions SET GLTransactionPostedYN = 1" & where, number)
                ctx.Output("IsValid") = 1
            End If
        End Sub

#End Region

#Region "Payroll"

        Private Shared ReadOnly s_PayFields As String() = {"PayType", "PayFrequency", "Salary", "HourlyRate", "CommissionCalc", "ComissionPerc", "OvertimeRate", "LastHours"}

        ''' <summary>Stores the employee's pay details (PayType ... LastHours).</summary>
        <StoredProcedure("enterprise.Payroll_SaveEmployeeDetails")>
        Public Shared Sub SaveEmployeeDetails(ByVal ctx As ProcedureContext)
            Dim employee As Object() = Key(ctx, ctx.Input("EmployeeID"))
            ctx.Execute("INSERT OR IGNORE INTO PayrollEmployeesDetail (CompanyID, DivisionID, DepartmentID, EmployeeID) VALUES (@p0, @p1, @p2, @p3)", employee)
            Dim sets As New List(Of String)
            Dim args As New List(Of Object)(employee)
            For Each f As String In s_PayFields
                sets.Add("[" & f & "] = @p" & args.Count)
                args.Add(ctx.Input(f))
            Next
            ctx.Execute("UPDATE PayrollEmployeesDetail SET " & String.Join(", ", sets) & KeyWhere & " AND EmployeeID = @p3", args.ToArray())
        End Sub

        ''' <summary>
        ''' One pay period of an employee. Gross: a salary divided by the pay periods of a year, or hours at the
        ''' rate (beyond 40 hours at OvertimeRate times the rate), plus a commission of ComissionPerc of the
        ''' employee's orders in the period. Applied employee items add (Addition) or deduct (Deduction, PreTax)
        ''' ItemAmount + ItemPercent of the gross. Income tax 10% of the wages less PreTax items, FICA 6.2% and
        ''' Medicare 1.45% of the wages (the employer matches FICA). IsCreate also records the PayrollChecks row.
        ''' </summary>
        <StoredProcedure("enterprise.Payroll_Create")>
        Public Shared Sub CreatePayroll(ByVal ctx As ProcedureContext)
            Dim where As String = KeyWhere & " AND EmployeeID = @p3"
            Dim found As DataTable = ctx.Query("SELECT * FROM PayrollEmployeesDetail" & where, Key(ctx, ctx.Input("EmployeeID")))
            If found.Rows.Count = 0 Then
                ctx.Message = "The employee has no pay details."
                Return
            End If
            Dim e As DataRow = found.Rows(0)
            Dim regular, overtime As Double
            Dim gross, commission, additions, deductions, preTax As Decimal
            If Convert.ToString(e("PayType")) = "Hourly" Then
                Dim hours As Double = DataHelper.ToDouble(e("LastHours"))
                regular = Math.Min(hours, 40)
                overtime = Math.Max(hours - 40, 0)
                gross = Money(Dec(e("HourlyRate")) * CDec(regular + overtime * DataHelper.ToDouble(e("OvertimeRate"))))
            Else
                Dim periods As Integer = 12
                Select Case Convert.ToString(e("PayFrequency"))
                    Case "Weekly"
                        periods = 52
                    Case "Biweekly"
                        periods = 26
                    Case "Semimonthly"
                        periods = 24
                End Select
                gross = Money(Dec(e("Salary")) / periods)
            End If
            If IsTrue(e("CommissionCalc")) Then
                Dim sales As Decimal = Total(ctx, "SELECT SUM(SubTotal) FROM OrderHeader" & where & " AND OrderDate >= @p4 AND OrderDate <= @p5",
                                            Key(ctx, ctx.Input("EmployeeID"), ctx.Input("StartDate"), ctx.Input("EndDate")))
                commission = Money(sales * Dec(e("ComissionPerc")) / 100)
                gross += commission
            End If
            For Each item As DataRow In ctx.Query("SELECT PayrollItemTypeID, ItemAmount, ItemPercent FROM PayrollItems" & where & " AND ApplyItem = 1 AND COALESCE(Employer, 0) = 0", Key(ctx, ctx.Input("EmployeeID"))).Rows
                Dim amount As Decimal = Money(Dec(item("ItemAmount")) + gross * Dec(item("ItemPercent")) / 100)
                Select Case Convert.ToString(item("PayrollItemTypeID"))
                    Case "Addition"
                        additions += amount
                    Case "PreTax"
                        preTax += amount
                        deductions += amount
                    Case Else
                        deductions += amount
                End Select
            Next
            Dim wages As Decimal = gross + additions
            Dim fit As Decimal = Money((wages - preTax) * 0.1D)
            Dim fica As Decimal = Money(wages * 0.062D)
            Dim medicare As Decimal = Money(wages * 0.0145D)
            Dim earlier As Decimal = Total(ctx, "SELECT SUM(Gross) FROM PayrollChecks" & where & " AND PayrollDate >= @p4 AND PayrollDate < @p5",
                                           Key(ctx, ctx.Input("EmployeeID"), New DateTime(CDate(ctx.Input("PayrollDate")).Year, 1, 1), ctx.Input("PayrollDate")))
            Dim net As Decimal = wages - deductions - fit - fica - medicare
            Dim results As New Dictionary(Of String, Object) From {
                {"RegularHours", regular}, {"OvertimeHours", overtime}, {"Gross", gross}, {"Commission", commission}, {"Additions", additions},
                {"PreTax", preTax}, {"Deductions", deductions}, {"FIT", fit}, {"FICA", fica}, {"FICAMed", medicare}, {"NetPay", net}}
            For Each kv As KeyValuePair(Of String, Object) In results
                ctx.Output(kv.Key) = Convert.ToDouble(kv.Value)
            Next
            ctx.Output("AGI") = CDbl(wages - preTax)
            ctx.Output("FICAER") = CDbl(fica)
            ctx.Output("YTDGross") = CDbl(earlier + gross)
            ctx.Output("HourlyRate") = DataHelper.ToDouble(e("HourlyRate"))
            ctx.Output("OvertimeRate") = DataHelper.ToDouble(e("OvertimeRate"))
            If IsTrue(ctx.Input("IsCreate")) Then
                Dim columns As New List(Of String)
                Dim params As New List(Of String)
                Dim values As New List(Of Object)
                For Each c As String In {"CompanyID", "DivisionID", "DepartmentID", "EmployeeID", "PayrollDate", "StartDate", "EndDate"}
                    columns.Add(c)
                    params.Add("@p" & values.Count)
                    values.Add(ctx.Input(c))
                Next
                For Each kv As KeyValuePair(Of String, Object) In results
                    columns.Add(kv.Key)
                    params.Add("@p" & values.Count)
                    values.Add(kv.Value)
                Next
                ctx.Execute("INSERT OR REPLACE INTO PayrollChecks (" & String.Join(", ", columns) & ") VALUES (" & String.Join(", ", params) & ")", values.ToArray())
            End If
        End Sub

#End Region

#Region "Companies"

        ''' <summary>
        ''' Creates company NewCompanyID/NewDivisionID/NewDepartmentID as a copy of the caller's (periods open, no
        ''' message), and gives employee EmployeeID the same log-in and rights there. Ret 0: created; 1: the
        ''' company exists; 2: an ID is missing.
        ''' </summary>
        <StoredProcedure("enterprise.Company_Create")>
        Public Shared Sub CreateCompany(ByVal ctx As ProcedureContext)
            Dim newKey As Object() = {ctx.Input("NewCompanyID"), ctx.Input("NewDivisionID"), ctx.Input("NewDepartmentID")}
            For Each v As Object In newKey
                If String.IsNullOrWhiteSpace(Convert.ToString(v)) Then
                    ctx.Output("Ret") = 2
                    Return
                End If
            Next
            If ctx.Query("SELECT 1 FROM Companies" & KeyWhere, newKey).Rows.Count > 0 Then
                ctx.Output("Ret") = 1
                Return
            End If
            Dim args As Object() = Key(ctx, newKey(0), newKey(1), newKey(2), ctx.Input("EmployeeID"))
            Dim columns As New List(Of String)
            Dim copied As New List(Of String)
            For Each c As String In Database.Columns(ctx.Connection, "Companies")
                columns.Add("[" & c & "]")
                copied.Add(IIf(c.StartsWith("Period"), "0", IIf(c.StartsWith("SystemMessage"), "NULL", "[" & c & "]")))
            Next
            columns.RemoveRange(0, 3)
            copied.RemoveRange(0, 3)
            ctx.Execute("INSERT INTO Companies (CompanyID, DivisionID, DepartmentID, " & String.Join(", ", columns) & ")" &
                        " SELECT @p3, @p4, @p5, " & String.Join(", ", copied) & " FROM Companies" & KeyWhere, args)
            ctx.Execute("INSERT INTO PayrollEmployees (CompanyID, DivisionID, DepartmentID, EmployeeID, EmployeePassword, EmployeeName)" &
                        " SELECT @p3, @p4, @p5, EmployeeID, EmployeePassword, EmployeeName FROM PayrollEmployees" & KeyWhere & " AND EmployeeID = @p6", args)
            ctx.Execute("INSERT INTO AccessPermissions (CompanyID, DivisionID, DepartmentID, EmployeeID, ObjectName, CanUpdate)" &
                        " SELECT @p3, @p4, @p5, EmployeeID, ObjectName, CanUpdate FROM AccessPermissions" & KeyWhere & " AND EmployeeID = @p6", args)
            ctx.Output("Ret") = 0
        End Sub

        ''' <summary>Closes the first open period (Period1Closed ... Period14Closed) of every Companies row the given keys match.</summary>
        <StoredProcedure("enterprise.Company_ClosePeriod")>
        Public Shared Sub ClosePeriod(ByVal ctx As ProcedureContext)
            Dim args As New List(Of Object)
            Dim where As String = Database.Where({"CompanyID", "DivisionID", "DepartmentID"}, args, ctx.Input)
            For Each r As DataRow In ctx.Query("SELECT * FROM Companies" & where, args.ToArray()).Rows
                Dim period As Integer = 0
                For p As Integer = 1 To 14
                    If Not IsTrue(r("Period" & p & "Closed")) Then
                        period = p
                        Exit For
                    End If
                Next
                If period > 0 Then ctx.Execute("UPDATE Companies SET Period" & period & "Closed = 1" & KeyWhere, r("CompanyID"), r("DivisionID"), r("DepartmentID"))
            Next
        End Sub

#End Region

        Private Shared Function Dec(ByVal value As Object) As Decimal
            If value Is Nothing OrElse IsDBNull(value) Then Return 0
            Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Money(ByVal value As Decimal) As Decimal
            Return Math.Round(value, 2, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>The first column of the query's first row as a rounded amount; NULL gives 0.</summary>
        Private Shared Function Total(ByVal ctx As ProcedureContext, ByVal sql As String, ByVal ParamArray args() As Object) As Decimal
            Return Money(Dec(ctx.Query(sql, args).Rows(0)(0)))
        End Function
    End Class
End Namespace
