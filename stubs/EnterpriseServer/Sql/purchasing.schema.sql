-- Stand-in for the product's server database: vendors, purchases, debit memos, work orders (BOM lines), item
-- pricing codes, assemblies and stock transfers. Column names of the totals are the ones
-- EnterpriseCLR.Core.RecalcHelper reads and writes. Terms and the stock table InventoryByWarehouse (item,
-- warehouse, bin '' when none) are in sales.schema.sql.

CREATE TABLE [VendorInformation] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    VendorID VARCHAR(50) NOT NULL, VendorName VARCHAR(50), VendorAddress1 VARCHAR(50), VendorAddress2 VARCHAR(50),
    VendorAddress3 VARCHAR(50), VendorCity VARCHAR(50), VendorState VARCHAR(50), VendorZip VARCHAR(10),
    VendorCountry VARCHAR(50), TermsID VARCHAR(36), CurrencyID VARCHAR(3), DiscountPers FLOAT,
    TaxGroupID VARCHAR(36), WarehouseID VARCHAR(36), TaxIDNo VARCHAR(36), ShipMethodID VARCHAR(36),
    GLPurchaseAccount VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, VendorID));

CREATE TABLE [PurchaseHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseDate DATETIME, PurchaseDueDate DATETIME, ReceivedDate DATETIME,
    VendorID VARCHAR(50), EmployeeID VARCHAR(36), TermsID VARCHAR(36), ShipMethodID VARCHAR(36),
    WarehouseID VARCHAR(36), ShipToWarehouse BOOLEAN, TaxExemptID VARCHAR(36), TaxGroupID VARCHAR(36),
    CurrencyID VARCHAR(3), CurrencyExchangeRate FLOAT,
    ShippingName VARCHAR(50), ShippingAddress1 VARCHAR(50), ShippingAddress2 VARCHAR(50), ShippingAddress3 VARCHAR(50),
    ShippingCity VARCHAR(50), ShippingState VARCHAR(50), ShippingZip VARCHAR(10), ShippingCountry VARCHAR(50),
    SubTotal DECIMAL(19,4), DiscountPers FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Freight DECIMAL(19,4), Handling DECIMAL(19,4), Total DECIMAL(19,4),
    AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4), TotalWeight FLOAT,
    Posted BOOLEAN, Received BOOLEAN, Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber));

-- ReceivedQty: what the receive step takes in; Receiving_Post puts it into stock.
CREATE TABLE [PurchaseDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseLineNumber INT NOT NULL,
    ItemID VARCHAR(36), WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), SerialNumber VARCHAR(50),
    Description VARCHAR(80), OrderQty FLOAT, ReceivedQty FLOAT, ItemUOM VARCHAR(15), ItemWeight FLOAT,
    TotalWeight FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT, Taxable BOOLEAN, TaxGroupID VARCHAR(36),
    TaxPercent FLOAT, Total DECIMAL(19,4), TaxAmount DECIMAL(19,4), GLPurchaseAccount VARCHAR(36),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber));

CREATE TABLE [DebitMemoHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseDate DATETIME, VendorID VARCHAR(50), CurrencyID VARCHAR(3),
    SubTotal DECIMAL(19,4), DiscountPers FLOAT, DiscountAmount DECIMAL(19,4), TaxableSubTotal DECIMAL(19,4),
    TaxAmount DECIMAL(19,4), Freight DECIMAL(19,4), Handling DECIMAL(19,4), Total DECIMAL(19,4),
    AmountPaid DECIMAL(19,4), BalanceDue DECIMAL(19,4),
    Posted BOOLEAN, Received BOOLEAN, Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber));

CREATE TABLE [DebitMemoDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    PurchaseNumber VARCHAR(36) NOT NULL, PurchaseLineNumber INT NOT NULL,
    ItemID VARCHAR(36), Description VARCHAR(80), OrderQty FLOAT, ItemUnitPrice DECIMAL(19,4), DiscountPerc FLOAT,
    Taxable BOOLEAN, TaxPercent FLOAT, Total DECIMAL(19,4), TaxAmount DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber));

-- A work order builds ItemID; its lines are the bill of materials (WorkOrderBOMNumber is an item).
CREATE TABLE [InventoryWorkOrderHeader] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    WorkOrderNumber VARCHAR(36) NOT NULL, WorkOrderDate DATETIME, ItemID VARCHAR(36), WorkOrderQty FLOAT,
    WarehouseID VARCHAR(36), SubTotal DECIMAL(19,4), Total DECIMAL(19,4), WorkOrderCompleted BOOLEAN,
    Notes VARCHAR(250),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, WorkOrderNumber));

CREATE TABLE [InventoryWorkOrderDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    WorkOrderNumber VARCHAR(36) NOT NULL, WorkOrderLineNumber INT NOT NULL,
    WorkOrderBOMNumber VARCHAR(36), WorkOrderBOMDescription VARCHAR(80), WorkOrderBOMQuantity FLOAT,
    WorkOrderBOMUnitCost DECIMAL(19,4), WorkOrderBOMUnitLabor DECIMAL(19,4), WorkOrderBOMOtherCost DECIMAL(19,4),
    WorkOrderBOMTotalCost DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, WorkOrderNumber, WorkOrderLineNumber));

CREATE TABLE [InventoryPricingCode] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ItemID VARCHAR(36) NOT NULL, ItemPricingCode VARCHAR(36) NOT NULL, SalesPrice DECIMAL(19,4),
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ItemID, ItemPricingCode));

-- An assembly is the item ItemID built from its components; WarehouseID, WarehouseBinID and QtyRequired
-- say where and how many the create-assembly form builds.
CREATE TABLE [InventoryAssemblies] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    AssemblyID VARCHAR(36) NOT NULL, ItemID VARCHAR(36), AssemblyDescription VARCHAR(80),
    WarehouseID VARCHAR(36), WarehouseBinID VARCHAR(36), QtyRequired FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, AssemblyID));

CREATE TABLE [InventoryAssembliesDetail] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    AssemblyID VARCHAR(36) NOT NULL, ItemID VARCHAR(36) NOT NULL, NumberOfItemsInAssembly FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, AssemblyID, ItemID));

-- The transfer form of an item's stock in a bin: TransferQty goes to TransferWarehouseID/TransferWarehouseBinID.
CREATE TABLE [InventoryTransfer] (
    CompanyID VARCHAR(36) NOT NULL, DivisionID VARCHAR(36) NOT NULL, DepartmentID VARCHAR(36) NOT NULL,
    ItemID VARCHAR(36) NOT NULL, WarehouseID VARCHAR(36) NOT NULL, WarehouseBinID VARCHAR(36) NOT NULL,
    ItemDescription VARCHAR(80), TransferWarehouseID VARCHAR(36), TransferWarehouseBinID VARCHAR(36), TransferQty FLOAT,
    PRIMARY KEY (CompanyID, DivisionID, DepartmentID, ItemID, WarehouseID, WarehouseBinID));
