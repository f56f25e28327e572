' Tests of the finance, payroll, tax, company and general plug-ins on the server stand-in, through the
' program's own joins: edit states (EditFacade), views (ViewFacade) and DB.GetBusinessObject.
Imports EnterpriseClient.Core
Imports EnterpriseClient.Edit
Imports EnterpriseClient.Views
Imports EnterpriseCommon.Core

<TestFixture>
Public Class FinanceTests
    Inherits ServerFixture

    ''' <summary>
    ''' Adds a line to a detail table of an open edit state through a view on that table. The values
    ''' alternate column name and value, and the new row's view is returned so the test can read
    ''' what was computed for it.
    ''' </summary>
    Private Shared Function AddLine(ByVal state As IDataEditState, ByVal table As String, ByVal ParamArray values() As Object) As DataRowView
        Return CType(ViewFacade.CreateView(state, table).AddNew(Pairs(values)), DataRowView)
    End Function

    ''' <summary>
    ''' Returns the first row whose column equals the value by Object.Equals, or Nothing. Boxed
    ''' values compare by type as well, so the value must have the column's own type, such as a
    ''' String for a text key.
    ''' </summary>
    Private Shared Function Row(ByVal table As DataTable, ByVal column As String, ByVal value As Object) As DataRow
        For Each r As DataRow In table.Rows
            If Object.Equals(r(column), value) Then Return r
        Next
        Return Nothing
    End Function

    <Test>
    Public Sub BankReconciliationIsPreparedAndPosted()
        Dim rec As IDataEditState = OpenRecord("BankReconciliation", "BankReconciliation", RecordKey("BankID", "CHECKING"))
        Dim ds As DataSet = rec.BusinessObject.DataSet
        ' Prepare: 5000 reconciled; deposits of 2000 and checks of 875 open; nothing cleared yet.
        Assert.AreEqual({5000D, 2000D, 875D, 6125D, 5000D}, Values(ds.Tables(0).Rows(0), "StartingBalance", "PeriodCredit", "PeriodDebit", "AdjBookBalance", "BankBalance"))
        ' Clearing one deposit and two checks splits the period: 1200 of the 2000 in deposits is
        ' cleared, leaving 800 open. Of the 875 in checks, 750 is cleared and 125 stays open. The
        ' bank balance becomes 5000 + 1200 - 750 = 5450.
        Row(ds.Tables("BankReconciliationDetailCredits"), "CreditNumber", "DEP-1001")("BankRecCleared") = True
        Row(ds.Tables("BankReconciliationDetailDebits"), "DebitNumber", "CHK-2001")("BankRecCleared") = True
        Row(ds.Tables("BankReconciliationDetailDebits"), "DebitNumber", "CHK-2002")("BankRecCleared") = True
        rec.PerformAction("RecalcBankReconciliation")
        rec.BusinessObject.Flush()
        Assert.AreEqual({1200D, 800D, 750D, 125D, 5450D}, Values(rec.RowView.Row, "CreditsCleared", "CreditsOS", "DebitsCleared", "DebitsOS", "BankBalance"))
        ' The figures below agree with each other. A 15 charge takes the adjusted book balance
        ' from 6125 to 6110. The bank's 5435 is 5450 less 15. 5435 plus the 800 open deposits,
        ' less the 125 open checks, gives 6110, so nothing is unreconciled.
        rec.RowView("BankRecServiceCharge") = 15D
        rec.RowView("BankRecEndingBalance") = 5435D
        rec.BusinessObject.Flush()
        Assert.AreEqual({6110D, 5435D, 0D}, Values(rec.RowView.Row, "AdjBookBalance", "BankBalance", "Unreconciled"))

        rec.PerformAction("PostBankReconciliation")
        ' The cleared items and the charge are reconciled now; what stays open is the next period's.
        Assert.AreEqual({5435D, 800D, 125D}, Values(ds.Tables(0).Rows(0), "StartingBalance", "PeriodCredit", "PeriodDebit"))
        ' Of the three checks only the one left open remains, and a single Post summary row
        ' records the ending balance, no difference and book balance 6110.
        Assert.AreEqual(1, ds.Tables("BankReconciliationDetailDebits").Rows.Count)
        Dim posted As DataRow() = ds.Tables("BankReconciliationSummary").Select("SummaryType = 'Post'")
        Assert.AreEqual(1, posted.Length)
        Dim summary As DataRow = posted(0)
        Assert.AreEqual({5435D, 0D, 6110D}, Values(summary, "BankRecEndingBalance", "BankRecDifference", "BankRecEndingBookBalance"))
    End Sub

    <Test>
    Public Sub BankReconciliationReloadsForNewDatesAndPrints()
        Dim rec As IDataEditState = OpenRecord("BankReconciliation", "BankReconciliation", RecordKey("BankID", "CHECKING"))
        ' A changed account and end date followed by Save reload the period. The deposits and
        ' checks then read 1200 and 750 instead of the 2000 and 875 the first test starts from.
        rec.RowView("GLBankAccount") = "1010"
        rec.RowView("BankRecEndDate") = #3/15/2024#
        rec.Save()
        rec.BusinessObject.Flush()
        Assert.AreEqual({1200D, 750D}, Values(rec.RowView.Row, "PeriodCredit", "PeriodDebit"))
        Assert.AreEqual(#3/15/2024#, rec.RowView("BankRecEndDate"))

        ' NavigateKey is a list of name=value pairs joined by "&". Its BankRecID pair names the
        ' summary row the print stored.
        Dim print As IAction = rec.PerformAction("PrintBankReconciliation")
        Dim id As String = Nothing
        For Each p As String In print.NavigateKey.Split("&"c)
            ' Substring(10) skips the ten characters of "BankRecID=".
            If p.StartsWith("BankRecID=") Then id = p.Substring(10)
        Next
        ' The lookup tables are reloaded so the summary table holds the row just printed.
        rec.BusinessObject.ReloadLookupTables()
        Dim printed As DataRow = Row(rec.BusinessObject.DataSet.Tables("BankReconciliationSummary"), "BankRecID", id)
        Assert.AreEqual("Print", printed("SummaryType"))
        ' With nothing cleared, the printed outstanding amounts equal the period's 1200 and 750.
        Assert.AreEqual({1200D, 750D}, Values(printed, "BankRecCreditOS", "BankRecDebitOS"))
    End Sub

    ' A new reconciliation: the bank typed first reloads the record, which drops the account's pending change.
    <Test>
    Public Sub NewReconciliationReloadsForItsBank()
        Dim rec As IDataEditState = OpenRecord("BankReconciliation", "BankReconciliation")
        rec.RowView("BankID") = "CHECKING"
        rec.RowView("GLBankAccount") = "1000"
        rec.BusinessObject.Flush()
        ' 2000 and 875 are the open deposits and checks of this bank, as the first test sees them
        ' before clearing, so the new record was filled for the bank typed.
        Assert.AreEqual({2000D, 875D}, Values(rec.BusinessObject.DataSet.Tables(0).Rows(0), "PeriodCredit", "PeriodDebit"))
    End Sub

    <Test>
    Public Sub PaymentIsAppliedAcrossItsLines()
        ' The vendor is set and flushed before any line is added. The lines below then take it as
        ' PayedID, along with expense account 5000, although AddLine never gives either.
        Dim pay As IDataEditState = OpenRecord("Payments", "PaymentsHeader")
        pay.RowView("VendorID") = "STEELCO"
        pay.BusinessObject.Flush()
        AddLine(pay, "PaymentsDetail", "DocumentNumber", "INV-90", "AppliedAmount", 120D)
        AddLine(pay, "PaymentsDetail", "DocumentNumber", "INV-91", "AppliedAmount", 80D)
        pay.Flush()
        ' After lines of 120 and 80, the AppliedAmount column's DefaultValue is expected at 200,
        ' their sum. The stored header's Amount is 200 too.
        Assert.AreEqual(200D, pay.BusinessObject.DataSet.Tables("PaymentsDetail").Columns("AppliedAmount").DefaultValue)
        ' The PaymentID from the edit state's key is read back to load the stored record
        ' separately from the edit state.
        Dim saved As DataSet = LoadRecord("Payments", RecordKey("PaymentID", pay.Key.FilterSet("PaymentID"))).DataSet
        Assert.AreEqual(200D, saved.Tables(0).Rows(0)("Amount"))
        Dim lines As New List(Of String)
        For Each r As DataRow In saved.Tables("PaymentsDetail").Rows
            lines.Add(r("PayedID") & "/" & r("GLExpenseAccount"))
        Next
        Assert.AreEqual({"STEELCO/5000", "STEELCO/5000"}, lines.ToArray())

        ' The server's recalc sums the stored lines of payment 500001 (40 + 60).
        Dim other As IDataEditState = OpenRecord("Payments", "PaymentsHeader", RecordKey("PaymentID", "500001"))
        other.PerformAction("RecalcPayment")
        Assert.AreEqual(100D, other.RowView("Amount"))
    End Sub

    ' SQLite keeps a whole amount as an integer; a sum of a later account must not lose its cents by that.
    <Test>
    Public Sub GLTransactionOutOfBalanceIsRefusedAndBalancedOneIsPosted()
        Dim gl As IDataEditState = OpenRecord("GLTransaction", "LedgerTransactions")
        gl.RowView("GLTransactionDescription") = "March rent"
        ' One debit line of 5160.3 sets the transaction amount to 5160.3. A second line given only
        ' a zero debit is offered 5160.3 as its credit, which balances the entry. Lowering that
        ' credit to 5106.3 unbalances it by 5160.3 - 5106.3 = 54.00.
        AddLine(gl, "LedgerTransactionsDetail", "GLAccountNumber", "6400", "GLDebitAmount", 5160.3D, "GLCreditAmount", 0D)
        gl.BusinessObject.Flush()
        Assert.AreEqual(5160.3D, gl.RowView("GLTransactionAmount"))
        Dim credit As DataRowView = AddLine(gl, "LedgerTransactionsDetail", "GLAccountNumber", "1000", "GLDebitAmount", 0D)
        Assert.AreEqual(5160.3D, credit("GLCreditAmount"))
        credit("GLCreditAmount") = 5106.3D

        Dim result As FilterSet = Nothing
        ' The result FilterSet is filled even though posting throws. It reports a disbalance of 54
        ' and IsValid 0, and the header stays unposted.
        Dim ex As Exception = Assert.Throws(Of StoredProcedureException)(Sub() gl.PerformAction("PostGLTransaction", Nothing, Nothing, result))
        Assert.AreEqual("The transaction is out of balance by 54.00.", ex.Message)
        Assert.AreEqual({54.0, 0.0}, {result("DisbalanceAmount"), result("IsValid")})
        Dim ds As DataSet = gl.BusinessObject.DataSet
        Assert.IsFalse(ds.Tables(0).Rows(0)("GLTransactionPostedYN"))

        ' Putting the credit back to 5160.3 balances the entry, so the post succeeds with IsValid
        ' 1 and the header is flagged posted.
        Row(ds.Tables("LedgerTransactionsDetail"), "GLAccountNumber", "1000")("GLCreditAmount") = 5160.3D
        gl.PerformAction("PostGLTransaction", Nothing, Nothing, result)
        Assert.AreEqual(1, result("IsValid"))
        Assert.IsTrue(ds.Tables(0).Rows(0)("GLTransactionPostedYN"))
        Dim accounts As DataTable = ds.Tables("LedgerChartOfAccounts")
        ' Both balances keep their .3, so no cents are lost along the way.
        Assert.AreEqual({-160.3D, 5160.3D}, {Row(accounts, "GLAccountNumber", "1000")("GLAccountBalance"), Row(accounts, "GLAccountNumber", "6400")("GLAccountBalance")})
    End Sub

    <Test>
    Public Sub PayrollIsComputed()
        Dim emp As IDataEditState = OpenRecord("Payroll", "PayrollEmployeesDetail", RecordKey("EmployeeID", "CLERK"))
        ' The item is added by its ID alone. Its description, percent, accounts and W2 box are
        ' filled from the matching master row.
        AddLine(emp, "PayrollItems", "PayrollItemID", "401K")
        emp.Flush()
        ' The PayrollItem handler copied the master item into the employee's item; GLAccount and GLAccount2 are
        ' the employee's credit and the employer's debit account.
        Dim ds As DataSet = emp.BusinessObject.DataSet
        Dim item As DataRow = Row(ds.Tables("PayrollItems"), "PayrollItemID", "401K")
        Dim master As DataRow = Row(ds.Tables("PayrollItemsMaster"), "PayrollItemID", "401K")
        Assert.AreEqual({master("PayrollItemDescription"), master("ItemPercent"), master("GLAccount"), master("GLAccount2"), master("W2Box12")},
                        {item("PayrollItemDescription"), item("ItemPercent"), item("GLEmployeeCreditAccount"), item("GLEmployerDebitAccount"), item("W2Box12")})

        ' Not saved first (40 h are stored): "SaveEmployeeDetails" stores the hours the payroll is computed from.
        emp.RowView("LastHours") = 45.0
        Dim result As FilterSet = Nothing
        ' The result's regular and overtime hours must add up to the 45 typed. The employee row
        ' then holds 45 as LastHours, and a check row for the employee carries the same NetPay the
        ' result reports.
        emp.PerformAction("CreatePayroll", Nothing, Nothing, result, False)
        Assert.AreEqual(45.0, result("RegularHours") + result("OvertimeHours"))
        Assert.AreEqual(45.0, ds.Tables(0).Rows(0)("LastHours"))
        Assert.AreEqual(CDec(result("NetPay")), Row(ds.Tables("PayrollChecks"), "EmployeeID", "CLERK")("NetPay"))
    End Sub

    <Test>
    Public Sub TaxGroupTotalFollowsItsContent()
        Dim group As IDataEditState = OpenRecord("TaxGroup", "TaxGroups", RecordKey("TaxGroupID", "STATE"))
        ' Adding COUNTY at 0.75 brings the group to 7.0, so its existing content sums to 6.25.
        Dim county As DataRowView = AddLine(group, "TaxGroupContent", "TaxGroupDetailID", "COUNTY")
        group.BusinessObject.Flush()
        Assert.AreEqual({0.75, 7.0}, {county("TotalPercent"), group.RowView("TotalPercent")})
        group.Save()
        ' A content row's key is the group's key plus TaxGroupDetailID. Deleting IL leaves only
        ' COUNTY's 0.75, so IL alone made up the 6.25.
        Dim il As FilterSet = RecordKey("TaxGroupID", "STATE")
        il("TaxGroupDetailID") = "IL"
        ViewFacade.CreateView(group, "TaxGroupContent").ExecuteDelete(il)
        Assert.AreEqual(0.75, group.RowView("TotalPercent"))
        group.Accept()
        ' Accept stores the change, and the reloaded record shows the same total and only COUNTY
        ' as content.
        Dim saved As DataSet = LoadRecord("TaxGroup", RecordKey("TaxGroupID", "STATE")).DataSet
        Assert.AreEqual(0.75, saved.Tables(0).Rows(0)("TotalPercent"))
        Assert.AreEqual({"COUNTY"}, ColumnValues(saved.Tables("TaxGroupContent").Rows, "TaxGroupDetailID"))

        Dim detail As IDataEditState = OpenRecord("TaxGroupDetail", "TaxGroupDetail", RecordKey("TaxGroupDetailID", "COUNTY"))
        ' The content key adds TaxID to the detail's key. Removing that one tax drops COUNTY's
        ' total to 0, so its 0.75 came from it alone.
        Dim sangamon As FilterSet = RecordKey("TaxGroupDetailID", "COUNTY")
        sangamon("TaxID") = "SANGAMON"
        ViewFacade.CreateView(detail, "TaxGroupDetailContent").ExecuteDelete(sangamon)
        Assert.AreEqual(0.0, detail.RowView("TotalPercent"))
        Dim tax As DataRowView = AddLine(detail, "TaxGroupDetailContent", "TaxID", "SPRINGFIELD")
        detail.BusinessObject.Flush()
        Assert.AreEqual({1.25, 1.25}, {tax("TaxPercent"), detail.RowView("TotalPercent")})
        ' Clearing the line's TaxID sets both the line's percent and the detail's total back to 0.
        tax("TaxID") = DBNull.Value
        detail.BusinessObject.Flush()
        Assert.AreEqual({0.0, 0.0}, {tax("TaxPercent"), detail.RowView("TotalPercent")})
    End Sub

    <Test>
    Public Sub MemorizeIsToggledAndStoredThroughSysExec()
        ' One memorized payment exists at the start.
        Assert.AreEqual(1, DB.GetBusinessObject("MemorizedPayments", Nothing, DBTableType.List, DBTableMode.Existing).DataSet.Tables(0).Rows.Count)
        Dim pay As IDataEditState = OpenRecord("Payments", "PaymentsHeader", RecordKey("PaymentID", "500001"))
        ' The first run memorizes payment 500001: the Memorize flag becomes true, the list gains a
        ' row, and the same action object's Title turns to Unmemorize. The second run reverses all
        ' three.
        Dim action As IAction = pay.PerformAction("MemorizeAction")
        Assert.AreEqual("Unmemorize", action.Title)
        Assert.IsTrue(pay.RowView("Memorize"))
        Assert.AreEqual(2, DB.GetBusinessObject("MemorizedPayments", Nothing, DBTableType.List, DBTableMode.Existing).DataSet.Tables(0).Rows.Count)
        pay.PerformAction("MemorizeAction")
        Assert.AreEqual("Memorize", action.Title)
        Assert.AreEqual(1, DB.GetBusinessObject("MemorizedPayments", Nothing, DBTableType.List, DBTableMode.Existing).DataSet.Tables(0).Rows.Count)
    End Sub

    <Test>
    Public Sub NewCustomerGetsTheExtendersDefaults()
        Dim cust As IDataEditState = OpenRecord("Customer", "CustomerInformation")
        ' A new customer starts with currency, terms and tax group filled in. Typing CustomerID
        ' copies it into the financials row.
        Assert.AreEqual({"USD", "NET30", "STATE"}, {cust.RowView("CurrencyID"), cust.RowView("TermsID"), cust.RowView("TaxGroupID")})
        cust.RowView("CustomerID") = "WAYNE"
        cust.RowView("CustomerName") = "Wayne Enterprises"
        Dim financials As DataTable = cust.BusinessObject.DataSet.Tables("CustomerFinancials")
        Assert.AreEqual("WAYNE", financials.Rows(0)("CustomerID"))
        financials.Rows(0)("CreditLimit") = 2500D
        cust.Accept()

        ' The reload shows the terms and credit limit, plus a "Same" ship-to row the test never
        ' added.
        Dim saved As DataSet = LoadRecord("Customer", RecordKey("CustomerID", "WAYNE")).DataSet
        Assert.AreEqual("NET30", saved.Tables(0).Rows(0)("TermsID"))
        Assert.AreEqual(2500D, saved.Tables("CustomerFinancials").Rows(0)("CreditLimit"))
        Assert.AreEqual("Same", saved.Tables("CustomerShipToLocations").Rows(0)("ShipToID"))
    End Sub

    <Test>
    Public Sub CompanyIsCreatedAndDuplicateIsRefused()
        Dim co As IDataEditState = OpenRecord("Company", "Companies", RecordKey("CompanyID", "DEMO"))
        co.RowView("CompanyID") = "NEWCO"
        ' CreateObject makes a company from the typed ID and leaves the open row showing DEMO
        ' again. A repeat with the same ID is refused with a message, and a blank ID is refused as
        ' well.
        co.PerformAction("CreateObject")
        Assert.AreEqual("DEMO", co.RowView("CompanyID"))
        co.RowView("CompanyID") = "NEWCO"
        Dim ex As Exception = Assert.Throws(Of StoredProcedureException)(Sub() co.PerformAction("CreateObject"))
        Assert.AreEqual("The company already exists", ex.Message)
        co.RowView("CompanyID") = " "
        Assert.Throws(Of StoredProcedureException)(Sub() co.PerformAction("CreateObject"))
        ' The creator may log in to the new company.
        Assert.IsTrue(DB.DataAccessor.GetSecurityManager().LogIn("NEWCO", "DEFAULT", "DEFAULT", "ADMIN", "admin", "test", "localhost"))
        LogIn()
    End Sub

    <Test>
    Public Sub PeriodsCloseOneByOneAndSystemMessageIsStamped()
        Dim co As IDataEditState = OpenRecord("Company", "Companies", RecordKey("CompanyID", "DEMO"))
        Dim companies As DataTable = co.BusinessObject.DataSet.Tables(0)
        ' Only the next period to close is editable. Periods 2 and 4 are read-only while 3 is
        ' open. After ClosePeriod, 3 is closed and read-only and 4 becomes editable.
        Assert.AreEqual({True, False, True}, {companies.Columns("Period2Closed").ReadOnly, companies.Columns("Period3Closed").ReadOnly, companies.Columns("Period4Closed").ReadOnly})
        co.PerformAction("ClosePeriod")
        Assert.IsTrue(co.RowView("Period3Closed"))
        Assert.AreEqual({True, False}, {companies.Columns("Period3Closed").ReadOnly, companies.Columns("Period4Closed").ReadOnly})

        ' SystemWideMessage opens over the same Companies row. It arrives stamped with the user
        ' and the current time and no message, and Accept stores the typed message on the company.
        Dim msg As IDataEditState = OpenRecord("SystemWideMessage", "Companies", RecordKey("CompanyID", "DEMO"))
        Assert.AreEqual({"ADMIN", DBNull.Value}, {msg.RowView("SystemMessageBy"), msg.RowView("SystemMessage")})
        Assert.That(msg.RowView("SystemMessageAt"), Iz.EqualTo(DateTime.Now).Within(1).Minutes)
        msg.RowView("SystemMessage") = "Closing at 5 pm"
        msg.Accept()
        Assert.AreEqual("Closing at 5 pm", LoadRecord("Company", RecordKey("CompanyID", "DEMO")).DataSet.Tables(0).Rows(0)("SystemMessage"))
    End Sub

    <Test>
    Public Sub RemainingPlugInsLoadAndRun()
        ' DefaultCurrentDate dates a ledger transaction without a date, leaving it to be saved.
        Dim gl As DataTable = LoadRecord("GLTransaction", RecordKey("GLTransactionNumber", "900002")).DataSet.Tables(0)
        Assert.That(gl.Rows(0)("GLTransactionDate"), Iz.EqualTo(DateTime.Now).Within(1).Minutes)
        ' The date is set when the record loads, so the row stays Modified until a save.
        Assert.AreEqual(DataRowState.Modified, gl.Rows(0).RowState)

        ' A customer without credit figures gets a new row; every customer ships to "Same".
        Dim acme As DataSet = LoadRecord("Customer", RecordKey("CustomerID", "ACME")).DataSet
        ' Without credit figures the customer gets an Added financials row, and the loaded set
        ' still enforces constraints.
        Assert.AreEqual(DataRowState.Added, acme.Tables("CustomerFinancials").Rows(0).RowState)
        Assert.IsTrue(acme.EnforceConstraints)
        Assert.AreEqual({"Same", "DEPOT"}, ColumnValues(acme.Tables("CustomerShipToLocations").Rows, "ShipToID"))

        ' A joint payment's vendor, found in the vendor's own company, gives the defaults of new lines.
        Dim joint As IDataEditState = OpenRecord("JointPayments", "JointPaymentsHeader")
        ' The session's company, division and department go into the header's underscore columns
        ' before the vendor is typed. The new line then gets the vendor and account 5000 although
        ' only an amount is given.
        For Each k As String In {"CompanyID", "DivisionID", "DepartmentID"}
            joint.RowView("_" & k) = SessionData.ActiveInstance.SessionFilters(k)
        Next
        joint.RowView("VendorID") = "PARTSINC"
        joint.BusinessObject.Flush()
        Dim line As DataRowView = AddLine(joint, "JointPaymentsDetail", "AppliedAmount", 10D)
        Assert.AreEqual({"PARTSINC", "5000"}, {line("PayedID"), line("GLExpenseAccount")})

        ' Actions that do nothing on this side: the payment is saved and read back (PrintAction) or left as it is.
        Dim pay As IDataEditState = OpenRecord("Payments", "PaymentsHeader", RecordKey("PaymentID", "500002"))
        ' All three actions must run on payment 500002 without throwing, leaving its Amount at
        ' 250.
        For Each name As String In {"PrintCheck", "EmailRemittance", "Close"}
            pay.PerformAction(name)
        Next
        Assert.AreEqual({250D}, Values(pay.RowView.Row, "Amount"))
    End Sub
End Class
