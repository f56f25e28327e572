-- Stand-in for the product's server database: companies, employees, rights, translations, locks and
-- document-number counters. Every business key starts CompanyID, DivisionID, DepartmentID.
-- Declared types as Mono.Data.Sqlite maps them: VARCHAR -> String, INT -> Int32, FLOAT -> Double,
-- DECIMAL -> Decimal, DATETIME -> DateTime, BOOLEAN -> Boolean (REAL would give Single).

CREATE TABLE [Companies] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    CompanyName VARCHAR(50), CompanyAddress1 VARCHAR(50), CompanyCity VARCHAR(50), CompanyState VARCHAR(50),
    CompanyZip VARCHAR(10), CompanyCountry VARCHAR(50), CurrencyID VARCHAR(3),
    ChargeHandling BOOLEAN, HandlingAsPercent BOOLEAN, HandlingRate DECIMAL(19,4),
    Period1Closed BOOLEAN, Period2Closed BOOLEAN, Period3Closed BOOLEAN, Period4Closed BOOLEAN,
    Period5Closed BOOLEAN, Period6Closed BOOLEAN, Period7Closed BOOLEAN, Period8Closed BOOLEAN,
    Period9Closed BOOLEAN, Period10Closed BOOLEAN, Period11Closed BOOLEAN, Period12Closed BOOLEAN,
    Period13Closed BOOLEAN, Period14Closed BOOLEAN,
    SystemMessage VARCHAR(250), SystemMessageAt DATETIME, SystemMessageBy VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID));

CREATE TABLE [PayrollEmployees] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    EmployeeID VARCHAR(36) NOT NULL, EmployeePassword VARCHAR(36), EmployeeName VARCHAR(50),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, EmployeeID));

-- ObjectName "*" gives its right on every business object; CanUpdate 0 reads only.
CREATE TABLE [AccessPermissions] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    EmployeeID VARCHAR(36) NOT NULL, ObjectName VARCHAR(50) NOT NULL, CanUpdate BOOLEAN NOT NULL,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, EmployeeID, ObjectName));

CREATE TABLE [Translation] (
    LanguageID VARCHAR(10) NOT NULL, ObjectID VARCHAR(100) NOT NULL, TranslatedText VARCHAR(250),
    PRIMARY KEY (LanguageID, ObjectID));

-- RecordKey: the locked key as "Column=value;..." in column-name order.
CREATE TABLE [Locks] (
    TableName VARCHAR(50) NOT NULL, RecordKey VARCHAR(250) NOT NULL, LockedBy VARCHAR(36) NOT NULL, LockedAt DATETIME,
    PRIMARY KEY (TableName, RecordKey));

-- The next number of a document table's number column (a key column whose new rows carry "DEFAULT").
-- The schema marks each TableName.ColumnName listed here as a document-number column.
CREATE TABLE [DocumentNumbers] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TableName VARCHAR(50) NOT NULL, ColumnName VARCHAR(50) NOT NULL, NextNumber INT NOT NULL,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TableName, ColumnName));
