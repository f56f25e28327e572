-- Stand-in for the product's server database: banking and bank reconciliation, vendor payments, the general
-- ledger, payroll, the make-up of tax groups, and customers' financial figures. Companies, TaxGroups,
-- CustomerInformation and VendorInformation are in core/order/purchasing.schema.sql.

-- The bank's items. TransactionType 'Credit' adds to the balance (a deposit), 'Debit' takes from it (a check);
-- Reconciled items are the ones a posted reconciliation has matched with a statement.
CREATE TABLE [BankTransactions] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    BankID VARCHAR(36) NOT NULL, TransactionNumber VARCHAR(36) NOT NULL, TransactionDate DATETIME,
    TransactionType VARCHAR(10), Description VARCHAR(80), Amount DECIMAL(19,4), CurrencyExchangeRate FLOAT,
    Reconciled BOOLEAN, ReconciledDate DATETIME,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, BankID, TransactionNumber));

-- One open reconciliation per bank. The balance columns from StartingBalance on are computed by the client
-- from BankReconciliation_Prepare's figures.
CREATE TABLE [BankReconciliation] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    BankID VARCHAR(36) NOT NULL, GLBankAccount VARCHAR(36), CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    BankRecStartDate DATETIME, BankRecEndDate DATETIME, BankRecEndingBalance DECIMAL(19,4),
    BankRecIntrest DECIMAL(19,4), GLInterestAccount VARCHAR(36), BankRecServiceCharge DECIMAL(19,4),
    GLServiceChargeAccount VARCHAR(36), BankRecOtherCharges DECIMAL(19,4), GLOtherChargesAccount VARCHAR(36),
    BankRecAdjustment DECIMAL(19,4), GLAdjustmentAccount VARCHAR(36), BankRecNotes VARCHAR(250),
    StartingBalance DECIMAL(19,4), StartingBookBalance DECIMAL(19,4), StartingBankBalance DECIMAL(19,4),
    BookBalance DECIMAL(19,4), AdjBookBalance DECIMAL(19,4), PeriodBalance DECIMAL(19,4), PeriodCredit DECIMAL(19,4),
    PeriodDebit DECIMAL(19,4), TotalCredits DECIMAL(19,4), TotalDebits DECIMAL(19,4), CreditsCleared DECIMAL(19,4),
    CreditsOS DECIMAL(19,4), DebitsCleared DECIMAL(19,4), DebitsOS DECIMAL(19,4), BankBalance DECIMAL(19,4),
    StatementBalance DECIMAL(19,4), Unreconciled DECIMAL(19,4), EndBookBalance DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, BankID));

-- The bank's unreconciled items up to the end date, which BankReconciliation_Prepare copies here. (Their number
-- columns differ, so that neither table is taken for the other's header.)
CREATE TABLE [BankReconciliationDetailDebits] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    BankID VARCHAR(36) NOT NULL, DebitNumber VARCHAR(36) NOT NULL, BankRecDate DATETIME, Description VARCHAR(80),
    BankRecAmount DECIMAL(19,4), CurrencyExchangeRate FLOAT, BankRecCleared BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, BankID, DebitNumber));

CREATE TABLE [BankReconciliationDetailCredits] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    BankID VARCHAR(36) NOT NULL, CreditNumber VARCHAR(36) NOT NULL, BankRecDate DATETIME, Description VARCHAR(80),
    BankRecAmount DECIMAL(19,4), CurrencyExchangeRate FLOAT, BankRecCleared BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, BankID, CreditNumber));

-- The figures of each posted (SummaryType 'Post') or printed ('Print') reconciliation.
CREATE TABLE [BankReconciliationSummary] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    BankRecID VARCHAR(36) NOT NULL, SummaryType VARCHAR(10), GLBankAccount VARCHAR(36), CurrencyID VARCHAR(3),
    CurrencyExchangeRate FLOAT, BankRecCutoffDate DATETIME, BankRecEndingBalance DECIMAL(19,4),
    BankRecServiceCharge DECIMAL(19,4), GLServiceChargeAccount VARCHAR(36), BankRecIntrest DECIMAL(19,4),
    GLInterestAccount VARCHAR(36), BankRecAdjustment DECIMAL(19,4), GLAdjustmentAccount VARCHAR(36),
    BankRecOtherCharges DECIMAL(19,4), GLOtherChargesAccount VARCHAR(36), BankRecCreditTotal DECIMAL(19,4),
    BankRecDebitTotal DECIMAL(19,4), BankRecCreditOS DECIMAL(19,4), BankRecDebitOS DECIMAL(19,4),
    BankRecStartingBalance DECIMAL(19,4), BankRecBookBalance DECIMAL(19,4), BankRecDifference DECIMAL(19,4),
    BankRecEndingBookBalance DECIMAL(19,4), BankRecStartingBookBalance DECIMAL(19,4), Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, BankRecID));

CREATE TABLE [PaymentsHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PaymentID VARCHAR(36) NOT NULL, PaymentDate DATETIME, VendorID VARCHAR(50), CheckNumber VARCHAR(20),
    CurrencyID VARCHAR(3), Amount DECIMAL(19,4), Posted BOOLEAN, Memorize BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PaymentID));

CREATE TABLE [PaymentsDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PaymentID VARCHAR(36) NOT NULL, PaymentLineNumber INT NOT NULL, PayedID VARCHAR(50), DocumentNumber VARCHAR(36),
    GLExpenseAccount VARCHAR(36), AppliedAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PaymentID, PaymentLineNumber));

-- A payment of one company's vendor (_CompanyID, _DivisionID, _DepartmentID) made by another.
CREATE TABLE [JointPaymentsHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    JointPaymentID VARCHAR(36) NOT NULL, _CompanyID VARCHAR(36), _DivisionID VARCHAR(36), _DepartmentID VARCHAR(36),
    VendorID VARCHAR(50), PaymentDate DATETIME, Amount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, JointPaymentID));

CREATE TABLE [JointPaymentsDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    JointPaymentID VARCHAR(36) NOT NULL, JointPaymentLineNumber INT NOT NULL, PayedID VARCHAR(50),
    GLExpenseAccount VARCHAR(36), AppliedAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, JointPaymentID, JointPaymentLineNumber));

-- The ledger's accounts; GLAccountBalance is debits minus credits of the posted transactions.
CREATE TABLE [LedgerChartOfAccounts] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    GLAccountNumber VARCHAR(36) NOT NULL, GLAccountName VARCHAR(50), GLAccountBalance DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, GLAccountNumber));

CREATE TABLE [LedgerTransactions] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    GLTransactionNumber VARCHAR(36) NOT NULL, GLTransactionDate DATETIME, GLTransactionDescription VARCHAR(80),
    GLTransactionAmount DECIMAL(19,4), GLTransactionPostedYN BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, GLTransactionNumber));

CREATE TABLE [LedgerTransactionsDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    GLTransactionNumber VARCHAR(36) NOT NULL, GLTransactionLineNumber INT NOT NULL, GLAccountNumber VARCHAR(36),
    GLDebitAmount DECIMAL(19,4), GLCreditAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, GLTransactionNumber, GLTransactionLineNumber));

-- An employee's pay (PayType 'Salary': yearly Salary; 'Hourly': HourlyRate for LastHours, overtime beyond 40
-- hours at OvertimeRate times the rate) and the period of the next payroll.
CREATE TABLE [PayrollEmployeesDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    EmployeeID VARCHAR(36) NOT NULL, PayType VARCHAR(10), PayFrequency VARCHAR(12), Salary DECIMAL(19,4),
    HourlyRate DECIMAL(19,4), CommissionCalc BOOLEAN, ComissionPerc FLOAT, OvertimeRate FLOAT, LastHours FLOAT,
    PayrollDate DATETIME, StartDate DATETIME, EndDate DATETIME,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, EmployeeID));

-- Payroll items: PayrollItemTypeID 'Addition', 'Deduction' or 'PreTax' (a deduction before income tax); the
-- employee pays ItemAmount plus ItemPercent of the gross pay, Employer items are paid by the company.
CREATE TABLE [PayrollItemsMaster] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PayrollItemID VARCHAR(36) NOT NULL, PayrollItemDescription VARCHAR(50), Basis VARCHAR(20), PayrollItemTypeID VARCHAR(20),
    YTDMaximum DECIMAL(19,4), Minimum DECIMAL(19,4), WageHigh DECIMAL(19,4), WageLow DECIMAL(19,4), ItemAmount DECIMAL(19,4),
    ItemPercent FLOAT, PercentAmount DECIMAL(19,4), TotalAmount DECIMAL(19,4), ApplyItem BOOLEAN,
    GLAccount VARCHAR(36), GLAccount2 VARCHAR(36), GLAccount3 VARCHAR(36), Employer BOOLEAN, EmployerItemAmount DECIMAL(19,4),
    EmployerItemPercent FLOAT, EmployerPercentAmount DECIMAL(19,4), EmployerTotalAmount DECIMAL(19,4), DefaultItem BOOLEAN,
    Frm941Line2 BOOLEAN, Frm941Line3 BOOLEAN, Frm941Line4 BOOLEAN, Frm941Line6a BOOLEAN, Frm941Line6b BOOLEAN,
    Frm941Line7 BOOLEAN, Frm941Line9 BOOLEAN, Frm941Line12 BOOLEAN, W2Box1 BOOLEAN, W2Box2 BOOLEAN, W2Box3 BOOLEAN,
    W2Box4 BOOLEAN, W2Box5 BOOLEAN, W2Box6 BOOLEAN, W2Box7 BOOLEAN, W2Box8 BOOLEAN, W2Box9 BOOLEAN, W2Box10 BOOLEAN,
    W2Box11 BOOLEAN, W2Box12 BOOLEAN, W2Box13 BOOLEAN, W2Box13b BOOLEAN, W2Box14 BOOLEAN, W2Box15 BOOLEAN,
    W2Box17 BOOLEAN, W2Box18 BOOLEAN, W2Box20 BOOLEAN, W2Box21 BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PayrollItemID));

-- An employee's payroll items, copied from PayrollItemsMaster (GLAccount, GLAccount2, GLAccount3 become the
-- three GL...Account columns).
CREATE TABLE [PayrollItems] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    EmployeeID VARCHAR(36) NOT NULL, PayrollItemID VARCHAR(36) NOT NULL, PayrollItemDescription VARCHAR(50), Basis VARCHAR(20),
    PayrollItemTypeID VARCHAR(20), YTDMaximum DECIMAL(19,4), Minimum DECIMAL(19,4), WageHigh DECIMAL(19,4), WageLow DECIMAL(19,4),
    ItemAmount DECIMAL(19,4), ItemPercent FLOAT, PercentAmount DECIMAL(19,4), TotalAmount DECIMAL(19,4), ApplyItem BOOLEAN,
    GLEmployeeCreditAccount VARCHAR(36), GLEmployerDebitAccount VARCHAR(36), GLEmployerCreditAccount VARCHAR(36),
    Employer BOOLEAN, EmployerItemAmount DECIMAL(19,4), EmployerItemPercent FLOAT, EmployerPercentAmount DECIMAL(19,4),
    EmployerTotalAmount DECIMAL(19,4), DefaultItem BOOLEAN,
    Frm941Line2 BOOLEAN, Frm941Line3 BOOLEAN, Frm941Line4 BOOLEAN, Frm941Line6a BOOLEAN, Frm941Line6b BOOLEAN,
    Frm941Line7 BOOLEAN, Frm941Line9 BOOLEAN, Frm941Line12 BOOLEAN, W2Box1 BOOLEAN, W2Box2 BOOLEAN, W2Box3 BOOLEAN,
    W2Box4 BOOLEAN, W2Box5 BOOLEAN, W2Box6 BOOLEAN, W2Box7 BOOLEAN, W2Box8 BOOLEAN, W2Box9 BOOLEAN, W2Box10 BOOLEAN,
    W2Box11 BOOLEAN, W2Box12 BOOLEAN, W2Box13 BOOLEAN, W2Box13b BOOLEAN, W2Box14 BOOLEAN, W2Box15 BOOLEAN,
    W2Box17 BOOLEAN, W2Box18 BOOLEAN, W2Box20 BOOLEAN, W2Box21 BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, EmployeeID, PayrollItemID));

-- The pay of each payroll run.
CREATE TABLE [PayrollChecks] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    EmployeeID VARCHAR(36) NOT NULL, PayrollDate DATETIME NOT NULL, StartDate DATETIME, EndDate DATETIME,
    RegularHours FLOAT, OvertimeHours FLOAT, Gross DECIMAL(19,4), Commission DECIMAL(19,4), Additions DECIMAL(19,4),
    PreTax DECIMAL(19,4), Deductions DECIMAL(19,4), FIT DECIMAL(19,4), FICA DECIMAL(19,4), FICAMed DECIMAL(19,4),
    NetPay DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, EmployeeID, PayrollDate));

-- Taxes make tax group details, tax group details make tax groups; each total is the sum of its parts.
CREATE TABLE [Taxes] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TaxID VARCHAR(36) NOT NULL, TaxDescription VARCHAR(50), TaxPercent FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TaxID));

CREATE TABLE [TaxGroupDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TaxGroupDetailID VARCHAR(36) NOT NULL, TaxGroupDetailDescription VARCHAR(50), TotalPercent FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TaxGroupDetailID));

CREATE TABLE [TaxGroupDetailContent] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TaxGroupDetailID VARCHAR(36) NOT NULL, TaxID VARCHAR(36) NOT NULL, TaxPercent FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TaxGroupDetailID, TaxID));

CREATE TABLE [TaxGroupContent] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TaxGroupID VARCHAR(36) NOT NULL, TaxGroupDetailID VARCHAR(36) NOT NULL, TotalPercent FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TaxGroupID, TaxGroupDetailID));

CREATE TABLE [CustomerFinancials] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    CustomerID VARCHAR(50) NOT NULL, CreditLimit DECIMAL(19,4), AvailableCredit DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, CustomerID));
