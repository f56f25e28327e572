-- Stand-in for the product's server database: the sales documents other than orders (invoices, quotes,
-- contracts, service orders and invoices, credit memos, returns to vendors and their invoices, RMAs), payment
-- terms, stock by warehouse and bin, and serial numbers. Totals use the column names of
-- EnterpriseCLR.Core.RecalcHelper; line quantities are OrderQty in every detail table.
-- Document numbers: orders, quotes, contracts, service orders and returns use OrderNumber/OrderDate,
-- invoices, service invoices, credit memos and return invoices InvoiceNumber/InvoiceDate, RMAs (purchase-shaped,
-- CustomerFieldHandler writes PurchaseDate) PurchaseNumber/PurchaseDate.

CREATE TABLE [Terms] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    TermsID VARCHAR(36) NOT NULL, TermsDescription VARCHAR(50), NetDays INT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, TermsID));

-- Quantity on hand of an item in a warehouse bin ('' when the warehouse has no bins).
CREATE TABLE [InventoryByWarehouse] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ItemID VARCHAR(36) NOT NULL, WarehouseID VARCHAR(36) NOT NULL, WarehouseBinID VARCHAR(36) NOT NULL DEFAULT '',
    QtyOnHand FLOAT NOT NULL DEFAULT 0,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ItemID, WarehouseID, WarehouseBinID));

-- The serial numbers in stock; an item with rows here is serialized.
CREATE TABLE [InventorySerialNumbers] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ItemID VARCHAR(36) NOT NULL, SerialNumber VARCHAR(50) NOT NULL, WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ItemID, SerialNumber));

-- Customer documents that CustomerFieldHandler fills: invoices, contracts, RMAs.
CREATE TABLE [InvoiceHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceDate DATETIME, InvoiceDueDate DATETIME,
    CustomerID VARCHAR(50), EmployeeID VARCHAR(36), TermsID VARCHAR(36), ShipToID VARCHAR(36), ShipForID VARCHAR(36),
    ShipMethodID VARCHAR(36), WarehouseID VARCHAR(36), TaxExemptID VARCHAR(36), TaxGroupID VARCHAR(36),
    CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    ShippingName VARCHAR(50), ShippingAddress1 VARCHAR(50), ShippingAddress2 VARCHAR(50), ShippingAddress3 VARCHAR(50),
    ShippingCity VARCHAR(50), ShippingState VARCHAR(50), ShippingZip VARCHAR(10), ShippingCountry VARCHAR(50),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Freight DECIMAL(19,4), Handling DECIMAL(19,4), Total DECIMAL(19,4),
    AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), TotalWeight FLOAT, Posted BOOLEAN, Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber));

CREATE TABLE [InvoiceDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceLineNumber INT NOT NULL,
    ItemID VARCHAR(36), WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), SerialNumber VARCHAR(50),
    Description VARCHAR(80), OrderQty FLOAT, ItemUOM VARCHAR(15), ItemWeight FLOAT, TotalWeight FLOAT,
    ItemUnitPrice DECIMAL(19,4), ItemCost DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN,
    TaxGroupID VARCHAR(36), TaxPercent FLOAT, Total DECIMAL(19,4), TaxAmount DECIMAL(19,4), GLSalesAccount VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber));

CREATE TABLE [ContractsHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderDate DATETIME, OrderDueDate DATETIME,
    CustomerID VARCHAR(50), EmployeeID VARCHAR(36), TermsID VARCHAR(36), ShipToID VARCHAR(36),
    ShipMethodID VARCHAR(36), WarehouseID VARCHAR(36), TaxGroupID VARCHAR(36), CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    ShippingName VARCHAR(50), ShippingAddress1 VARCHAR(50), ShippingAddress2 VARCHAR(50), ShippingAddress3 VARCHAR(50),
    ShippingCity VARCHAR(50), ShippingState VARCHAR(50), ShippingZip VARCHAR(10), ShippingCountry VARCHAR(50),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), Posted BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber));

CREATE TABLE [ContractsDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderLineNumber INT NOT NULL,
    ItemID VARCHAR(36), WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), SerialNumber VARCHAR(50),
    Description VARCHAR(80), OrderQty FLOAT, ItemUOM VARCHAR(15), ItemWeight FLOAT,
    ItemUnitPrice DECIMAL(19,4), ItemCost DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN,
    TaxGroupID VARCHAR(36), TaxPercent FLOAT, Total DECIMAL(19,4), TaxAmount DECIMAL(19,4), GLSalesAccount VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber));

-- Received: the returned goods are in stock (RMAReceiving_Post); ReceivedQty per line.
CREATE TABLE [RMAHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseDate DATETIME, PurchaseDueDate DATETIME,
    CustomerID VARCHAR(50), TermsID VARCHAR(36), ShipMethodID VARCHAR(36), WarehouseID VARCHAR(36), TaxGroupID VARCHAR(36),
    CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    ShippingName VARCHAR(50), ShippingAddress1 VARCHAR(50), ShippingAddress2 VARCHAR(50), ShippingAddress3 VARCHAR(50),
    ShippingCity VARCHAR(50), ShippingState VARCHAR(50), ShippingZip VARCHAR(10), ShippingCountry VARCHAR(50),
    SubTotal DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4), TaxAmount DECIMAL(19,4), Total DECIMAL(19,4),
    Posted BOOLEAN, Received BOOLEAN, ReceivedDate DATETIME,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber));

CREATE TABLE [RMADetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseLineNumber INT NOT NULL,
    ItemID VARCHAR(36), WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ReceivedQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber));

-- Documents recalculated and posted only: quotes, service orders and invoices, credit memos (to customers),
-- returns and return invoices (to vendors).
CREATE TABLE [QuoteHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderDate DATETIME, CustomerID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), Posted BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber));

CREATE TABLE [QuoteDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber));

CREATE TABLE [ServiceOrderHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderDate DATETIME, CustomerID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), Posted BOOLEAN, Picked BOOLEAN, Shipped BOOLEAN, Invoiced BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber));

CREATE TABLE [ServiceOrderDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber));

CREATE TABLE [ServiceInvoiceHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceDate DATETIME, CustomerID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), AllowanceDiscountPerc FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), Posted BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber));

CREATE TABLE [ServiceInvoiceDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber));

CREATE TABLE [CreditMemoHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceDate DATETIME, CustomerID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4), TaxAmount DECIMAL(19,4), Total DECIMAL(19,4),
    AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), Posted BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber));

CREATE TABLE [CreditMemoDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber));

CREATE TABLE [ReturnHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderDate DATETIME, OrderDueDate DATETIME, VendorID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), DiscountPers FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), Posted BOOLEAN, Picked BOOLEAN, Shipped BOOLEAN, Invoiced BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber));

CREATE TABLE [ReturnDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    OrderNumber VARCHAR(36) NOT NULL, OrderLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber));

CREATE TABLE [ReturnInvoiceHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceDate DATETIME, InvoiceDueDate DATETIME, VendorID VARCHAR(50),
    ShipToWarehouse BOOLEAN, CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), DiscountPers FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Total DECIMAL(19,4), AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), Posted BOOLEAN,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber));

CREATE TABLE [ReturnInvoiceDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    InvoiceNumber VARCHAR(36) NOT NULL, InvoiceLineNumber INT NOT NULL, ItemID VARCHAR(36), Description VARCHAR(80),
    OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxPercent FLOAT,
    Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber));
