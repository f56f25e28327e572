-- Stand-in for the product's server database: sales orders and their lookups. Column names of the
-- totals are the ones EnterpriseCLR.Core.RecalcHelper reads and writes.

CREATE TABLE [ShipmentMethods] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ShipMethodID VARCHAR(36) NOT NULL, ShipMethodDescription VARCHAR(80),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ShipMethodID));

CREATE TABLE [CurrencyTypes] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    CurrencyID VARCHAR(3) NOT NULL, CurrencyType VARCHAR(50), CurrencyExchangeRate FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, CurrencyID));

CREATE TABLE [TaxGroups] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TaxGroupID VARCHAR(36) NOT NULL, TaxGroupDescription VARCHAR(50), TotalPercent FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TaxGroupID));

CREATE TABLE [Warehouses] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    WarehouseID VARCHAR(36) NOT NULL, WarehouseName VARCHAR(50), WarehouseAddress1 VARCHAR(50),
    WarehouseAddress2 VARCHAR(50), WarehouseAddress3 VARCHAR(50), WarehouseCity VARCHAR(50),
    WarehouseState VARCHAR(50), WarehouseZip VARCHAR(10), WarehouseCountry VARCHAR(50),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, WarehouseID));

CREATE TABLE [CustomerInformation] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    CustomerID VARCHAR(50) NOT NULL, CustomerName VARCHAR(50), CustomerAddress1 VARCHAR(50),
    CustomerAddress2 VARCHAR(50), CustomerAddress3 VARCHAR(50), CustomerCity VARCHAR(50),
    CustomerState VARCHAR(50), CustomerZip VARCHAR(10), CustomerCountry VARCHAR(50),
    CurrencyID VARCHAR(3), WarehouseID VARCHAR(36), TaxGroupID VARCHAR(36), ShipMethodID VARCHAR(36),
    TermsID VARCHAR(36), EmployeeID VARCHAR(36), TaxIDNo VARCHAR(36), AllowanceDiscountPerc FLOAT,
    CustomerShipToID VARCHAR(36), CustomerShipForID VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, CustomerID));

CREATE TABLE [CustomerShipToLocations] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    CustomerID VARCHAR(50) NOT NULL, ShipToID VARCHAR(36) NOT NULL, ShipToName VARCHAR(50),
    ShipToAddress1 VARCHAR(50), ShipToAddress2 VARCHAR(50), ShipToAddress3 VARCHAR(50), ShipToCity VARCHAR(50),
    ShipToState VARCHAR(50), ShipToZip VARCHAR(10), ShipToCountry VARCHAR(50),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, CustomerID, ShipToID));

CREATE TABLE [InventoryItems] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ItemID VARCHAR(36) NOT NULL, ItemDescription VARCHAR(80), ItemUOM VARCHAR(15), ItemWeight FLOAT,
    Price DECIMAL(19,4), ItemCost DECIMAL(19,4), Taxable BOOLEAN, TaxGroupID VARCHAR(36),
    GLItemSalesAccount VARCHAR(36),
    OtherCost DECIMAL(19,4), LaborCost DECIMAL(19,4), ItemFamilyID VARCHAR(36), ItemCategoryID VARCHAR(36),
    ItemPricingCode VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ItemID));

CREATE TABLE [OrderHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderDate DATETIME, OrderDueDate DATETIME, OrderShipDate DATETIME,
    CustomerID VARCHAR(50), EmployeeID VARCHAR(36), TermsID VARCHAR(36), ShipToID VARCHAR(36), ShipForID VARCHAR(36),
    ShipMethodID VARCHAR(36), WarehouseID VARCHAR(36), TaxExemptID VARCHAR(36), TaxGroupID VARCHAR(36),
    CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    ShippingName VARCHAR(50), ShippingAddress1 VARCHAR(50), ShippingAddress2 VARCHAR(50), ShippingAddress3 VARCHAR(50),
    ShippingCity VARCHAR(50), ShippingState VARCHAR(50), ShippingZip VARCHAR(10), ShippingCountry VARCHAR(50),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Freight DECIMAL(19,4), Handling DECIMAL(19,4), Total DECIMAL(19,4),
    AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), TotalWeight FLOAT,
    Posted BOOLEAN, Picked BOOLEAN, Shipped BOOLEAN, Invoiced BOOLEAN, Memorize BOOLEAN, OnHold BOOLEAN DEFAULT 0,
    LockedBy VARCHAR(36), Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber));

CREATE TABLE [OrderDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderLineNumber INT NOT NULL,
    ItemID VARCHAR(36), WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), SerialNumber VARCHAR(50),
    Description VARCHAR(80), OrderQty FLOAT, ItemUOM VARCHAR(15), ItemWeight FLOAT, TotalWeight FLOAT,
    ItemUnitPrice DECIMAL(19,4), ItemCost DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN,
    TaxGroupID VARCHAR(36), TaxPercent FLOAT, Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    GLSalesAccount VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber));
