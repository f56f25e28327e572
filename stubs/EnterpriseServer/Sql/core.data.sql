-- Stand-in for the product's server database: one company (division and department DEFAULT), an
-- administrator with every right and a clerk with none on Order.
INSERT INTO [Companies] (CompanyID, DivisionID, DepartmentID, CompanyName, CompanyAddress1, CompanyCity, CompanyState,
    CompanyZip, CompanyCountry, CurrencyID, ChargeHandling, HandlingAsPercent, HandlingRate,
    Period1Closed, Period2Closed, Period3Closed, Period4Closed, Period5Closed, Period6Closed, Period7Closed,
    Period8Closed, Period9Closed, Period10Closed, Period11Closed, Period12Closed, Period13Closed, Period14Closed)
VALUES ('DEMO', 'DEFAULT', 'DEFAULT', 'Demo Trading', '1 Main Street', 'Springfield', 'IL', '62701', 'US', 'USD',
    1, 0, 5.0000, 1, 1, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0);

INSERT INTO [PayrollEmployees] (CompanyID, DivisionID, DepartmentID, EmployeeID, EmployeePassword, EmployeeName) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ADMIN', 'admin', 'Administrator'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CLERK', 'clerk', 'Counter Clerk');

INSERT INTO [AccessPermissions] (CompanyID, DivisionID, DepartmentID, EmployeeID, ObjectName, CanUpdate) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ADMIN', '*', 1),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CLERK', 'Customer', 0);

INSERT INTO [Translation] (LanguageID, ObjectID, TranslatedText) VALUES
    ('EN', 'Order', 'Sales Order'),
    ('EN', 'OrderNumber', 'Order Number'),
    ('EN', 'CustomerID', 'Customer'),
    ('EN', 'RecalcOrder', 'Recalculate');
