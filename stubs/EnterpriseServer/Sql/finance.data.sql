-- Stand-in for the product's server database: company DEMO's checking account and its open reconciliation,
-- vendor payments, ledger, payroll, tax make-up and a customer's credit figures.

INSERT INTO [BankTransactions] (CompanyID, DivisionID, DepartmentID, BankID, TransactionNumber, TransactionDate, TransactionType, Description, Amount, CurrencyExchangeRate, Reconciled, ReconciledDate) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'OPEN-1', '2024-01-02', 'Credit', 'Opening deposit', 5000.00, 1.0, 1, '2024-01-31'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'DEP-1001', '2024-03-04', 'Credit', 'Deposit Acme', 1200.00, 1.0, 0, NULL),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'DEP-1002', '2024-03-20', 'Credit', 'Deposit Globex', 800.00, 1.0, 0, NULL),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'CHK-2001', '2024-03-06', 'Debit', 'Check 2001 Steel Company', 450.00, 1.0, 0, NULL),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'CHK-2002', '2024-03-12', 'Debit', 'Check 2002 Parts Inc.', 300.00, 1.0, 0, NULL),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', 'CHK-2003', '2024-03-28', 'Debit', 'Check 2003 rent', 125.00, 1.0, 0, NULL);

INSERT INTO [BankReconciliation] (CompanyID, DivisionID, DepartmentID, BankID, GLBankAccount, CurrencyID, CurrencyExchangeRate, BankRecStartDate, BankRecEndDate, BankRecEndingBalance, BankRecIntrest, GLInterestAccount, BankRecServiceCharge, GLServiceChargeAccount, BankRecOtherCharges, GLOtherChargesAccount, BankRecAdjustment, GLAdjustmentAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CHECKING', '1000', 'USD', 1.0, '2024-03-01', '2024-03-31', 0, 0, '4900', 0, '6100', 0, '6190', 0, '6900');

INSERT INTO [PaymentsHeader] (CompanyID, DivisionID, DepartmentID, PaymentID, PaymentDate, VendorID, CheckNumber, CurrencyID, Amount, Posted, Memorize) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', '2024-03-06', 'STEELCO', '2001', 'USD', 0.00, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '500002', '2024-03-12', 'PARTSINC', '2002', 'USD', 250.00, 0, 1);
INSERT INTO [PaymentsDetail] (CompanyID, DivisionID, DepartmentID, PaymentID, PaymentLineNumber, PayedID, DocumentNumber, GLExpenseAccount, AppliedAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', 1, 'STEELCO', 'INV-77', '5000', 40.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', 2, 'STEELCO', 'INV-78', '5000', 60.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '500002', 1, 'PARTSINC', 'INV-12', '5000', 250.00);

INSERT INTO [LedgerChartOfAccounts] (CompanyID, DivisionID, DepartmentID, GLAccountNumber, GLAccountName, GLAccountBalance) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '1000', 'Checking account', 5000.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '2000', 'Accounts payable', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '2100', 'Payroll liabilities', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '3000', 'Owner''s equity', -5000.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '4000', 'Sales', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '4900', 'Interest income', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '5000', 'Purchases', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '6100', 'Bank service charges', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '6190', 'Other bank charges', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '6400', 'Rent', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '6500', 'Wages', 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '6900', 'Reconciliation adjustments', 0);
INSERT INTO [LedgerTransactions] (CompanyID, DivisionID, DepartmentID, GLTransactionNumber, GLTransactionDate, GLTransactionDescription, GLTransactionAmount, GLTransactionPostedYN) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', '2024-01-02', 'Opening balance', 5000.00, 1),
    ('DEMO', 'DEFAULT', 'DEFAULT', '900002', NULL, 'Accrued rent', 1200.00, 0);
INSERT INTO [LedgerTransactionsDetail] (CompanyID, DivisionID, DepartmentID, GLTransactionNumber, GLTransactionLineNumber, GLAccountNumber, GLDebitAmount, GLCreditAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', 1, '1000', 5000.00, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', 2, '3000', 0, 5000.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '900002', 1, '6400', 1200.00, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '900002', 2, '2000', 0, 1200.00);

INSERT INTO [PayrollEmployeesDetail] (CompanyID, DivisionID, DepartmentID, EmployeeID, PayType, PayFrequency, Salary, HourlyRate, CommissionCalc, ComissionPerc, OvertimeRate, LastHours, PayrollDate, StartDate, EndDate) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ADMIN', 'Salary', 'Biweekly', 52000.00, 0, 1, 1.0, 0, 0, '2024-03-15', '2024-03-01', '2024-03-14'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CLERK', 'Hourly', 'Weekly', 0, 18.00, 0, 0, 1.5, 40, '2024-03-08', '2024-03-01', '2024-03-07');
INSERT INTO [PayrollItemsMaster] (CompanyID, DivisionID, DepartmentID, PayrollItemID, PayrollItemDescription, Basis, PayrollItemTypeID, ItemAmount, ItemPercent, ApplyItem, GLAccount, GLAccount2, GLAccount3, Employer, DefaultItem, W2Box1, W2Box12) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'HEALTH', 'Health insurance', 'Flat', 'PreTax', 25.00, 0, 1, '2100', '6500', '2100', 0, 1, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'UNION', 'Union dues', 'Gross', 'Deduction', 0, 1.0, 1, '2100', NULL, NULL, 0, 0, 1, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '401K', 'Retirement plan', 'Gross', 'PreTax', 0, 5.0, 1, '2100', '6500', '2100', 0, 0, 0, 1),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'BONUS', 'Bonus', 'Flat', 'Addition', 100.00, 0, 1, '6500', NULL, NULL, 0, 0, 1, 0);
INSERT INTO [PayrollItems] (CompanyID, DivisionID, DepartmentID, EmployeeID, PayrollItemID, PayrollItemDescription, Basis, PayrollItemTypeID, ItemAmount, ItemPercent, ApplyItem, GLEmployeeCreditAccount, GLEmployerDebitAccount, GLEmployerCreditAccount, Employer, DefaultItem, W2Box1, W2Box12) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CLERK', 'HEALTH', 'Health insurance', 'Flat', 'PreTax', 25.00, 0, 1, '2100', '6500', '2100', 0, 1, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CLERK', 'UNION', 'Union dues', 'Gross', 'Deduction', 0, 1.0, 1, '2100', NULL, NULL, 0, 0, 1, 0);

INSERT INTO [Taxes] (CompanyID, DivisionID, DepartmentID, TaxID, TaxDescription, TaxPercent) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ILSTATE', 'Illinois state tax', 5.0),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'SPRINGFIELD', 'Springfield city tax', 1.25),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'SANGAMON', 'Sangamon county tax', 0.75);
INSERT INTO [TaxGroupDetail] (CompanyID, DivisionID, DepartmentID, TaxGroupDetailID, TaxGroupDetailDescription, TotalPercent) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'IL', 'Illinois and Springfield', 6.25),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'COUNTY', 'Sangamon county', 0.75);
INSERT INTO [TaxGroupDetailContent] (CompanyID, DivisionID, DepartmentID, TaxGroupDetailID, TaxID, TaxPercent) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'IL', 'ILSTATE', 5.0),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'IL', 'SPRINGFIELD', 1.25),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'COUNTY', 'SANGAMON', 0.75);
INSERT INTO [TaxGroupContent] (CompanyID, DivisionID, DepartmentID, TaxGroupID, TaxGroupDetailID, TotalPercent) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'STATE', 'IL', 6.25);

INSERT INTO [CustomerFinancials] (CompanyID, DivisionID, DepartmentID, CustomerID, CreditLimit, AvailableCredit) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GLOBEX', 5000.00, 4856.56);

INSERT INTO [DocumentNumbers] (CompanyID, DivisionID, DepartmentID, TableName, ColumnName, NextNumber) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'PaymentsHeader', 'PaymentID', 500003),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'JointPaymentsHeader', 'JointPaymentID', 700001),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'LedgerTransactions', 'GLTransactionNumber', 900003);
