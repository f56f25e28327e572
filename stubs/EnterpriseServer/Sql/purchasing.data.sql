-- Stand-in for the product's server database: vendors, stock, purchases, debit memos, work orders, pricing
-- codes and an assembly of company DEMO. A hand cart (CART) is built from one FRAME and four WHEELs.

INSERT INTO [Terms] (CompanyID, DivisionID, DepartmentID, TermsID, TermsDescription, NetDays) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'NET15', 'Net 15 days', 15);
INSERT INTO [VendorInformation] (CompanyID, DivisionID, DepartmentID, VendorID, VendorName, VendorAddress1, VendorCity, VendorState, VendorZip, VendorCountry, TermsID, CurrencyID, DiscountPers, TaxGroupID, WarehouseID, TaxIDNo, ShipMethodID, GLPurchaseAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'STEELCO', 'Steel Company', '40 Forge Road', 'Pittsburgh', 'PA', '15201', 'US', 'NET30', 'USD', 2, 'NONE', 'MAIN', '25-1234567', 'GROUND', '5000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'PARTSINC', 'Parts Inc.', '3 Mill Lane', 'Trenton', 'NJ', '08601', 'US', 'NET15', 'USD', 0, 'NONE', 'EAST', '22-7654321', '2DAY', '5000');

UPDATE [InventoryItems] SET LaborCost = 0.50, OtherCost = 0.20, ItemFamilyID = 'HARDWARE', ItemCategoryID = 'SMALL', ItemPricingCode = 'Wholesale' WHERE ItemID = 'WIDGET';
UPDATE [InventoryItems] SET LaborCost = 2.00, OtherCost = 1.00, ItemFamilyID = 'HARDWARE', ItemCategoryID = 'LARGE' WHERE ItemID = 'GADGET';
INSERT INTO [InventoryItems] (CompanyID, DivisionID, DepartmentID, ItemID, ItemDescription, ItemUOM, ItemWeight, Price, ItemCost, LaborCost, OtherCost, Taxable, ItemFamilyID) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'FRAME', 'Steel frame', 'EA', 6.0, 60.00, 40.00, 6.00, 1.50, 1, 'PARTS'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WHEEL', 'Rubber wheel', 'EA', 0.8, 9.00, 5.00, 0.50, 0.25, 1, 'PARTS'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CART', 'Hand cart', 'EA', 10.0, 120.00, 70.00, 10.00, 2.00, 1, 'HARDWARE');
INSERT INTO [InventoryPricingCode] (CompanyID, DivisionID, DepartmentID, ItemID, ItemPricingCode, SalesPrice) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WIDGET', 'Normal', 12.50),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WIDGET', 'Wholesale', 10.00);

INSERT INTO [InventoryByWarehouse] (CompanyID, DivisionID, DepartmentID, ItemID, WarehouseID, WarehouseBinID, QtyOnHand) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WIDGET', 'EAST', 'B1', 10),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'FRAME', 'MAIN', 'A1', 5),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WHEEL', 'MAIN', 'A1', 12);

INSERT INTO [InventoryAssemblies] (CompanyID, DivisionID, DepartmentID, AssemblyID, ItemID, AssemblyDescription, WarehouseID, WarehouseBinID, QtyRequired) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CART', 'CART', 'Hand cart', 'MAIN', 'A1', 1);
INSERT INTO [InventoryAssembliesDetail] (CompanyID, DivisionID, DepartmentID, AssemblyID, ItemID, NumberOfItemsInAssembly) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CART', 'FRAME', 1),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CART', 'WHEEL', 4);

-- 200001 posted, not received; 200002 posted and received; 200003 not posted.
INSERT INTO [PurchaseHeader] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseDate, PurchaseDueDate, VendorID, EmployeeID, TermsID, ShipMethodID, WarehouseID, ShipToWarehouse, TaxGroupID, CurrencyID, CurrencyExchangeRate, ShippingName, ShippingAddress1, ShippingCity, ShippingState, ShippingZip, SubTotal, DiscountPers, DiscountAmount, TaxableSubTotal, TaxAmount, Freight, Handling, Total, AmountPaid, BalanceDue, TotalWeight, Posted, Received) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', '2024-02-01', '2024-03-02', 'STEELCO', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 0, 'NONE', 'USD', 1.0, 'Steel Company', '40 Forge Road', 'Pittsburgh', 'PA', '15201', 500.00, 2, 10.00, 0, 0, 0, 0, 490.00, 0, 490.00, 76.0, 1, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200002', '2024-02-10', '2024-02-25', 'PARTSINC', 'ADMIN', 'NET15', '2DAY', 'EAST', 0, 'NONE', 'USD', 1.0, 'Parts Inc.', '3 Mill Lane', 'Trenton', 'NJ', '08601', 70.00, 0, 0, 0, 0, 0, 0, 70.00, 70.00, 0, 15.0, 1, 1),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200003', '2024-03-01', '2024-03-31', 'STEELCO', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 0, 'NONE', 'USD', 1.0, 'Steel Company', '40 Forge Road', 'Pittsburgh', 'PA', '15201', 35.00, 2, 0.70, 0, 0, 0, 0, 34.30, 0, 34.30, 7.5, 0, 0);
INSERT INTO [PurchaseDetail] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber, ItemID, WarehouseID, WarehouseBinID, Description, OrderQty, ReceivedQty, ItemUOM, ItemWeight, TotalWeight, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount, GLPurchaseAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', 1, 'FRAME', 'MAIN', 'A1', 'Steel frame', 10, 0, 'EA', 6.0, 60.0, 40.00, 0, 0, 0, 400.00, 0, '5000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', 2, 'WHEEL', 'MAIN', 'A1', 'Rubber wheel', 20, 0, 'EA', 0.8, 16.0, 5.00, 0, 0, 0, 100.00, 0, '5000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200002', 1, 'WIDGET', 'EAST', 'B1', 'Blue widget', 10, 10, 'EA', 1.5, 15.0, 7.00, 0, 0, 0, 70.00, 0, '5000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200003', 1, 'WIDGET', 'MAIN', 'A1', 'Blue widget', 5, 0, 'EA', 1.5, 7.5, 7.00, 0, 0, 0, 35.00, 0, '5000');

-- 400001 not posted; 400002 posted, not received.
INSERT INTO [DebitMemoHeader] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseDate, VendorID, CurrencyID, SubTotal, DiscountPers, DiscountAmount, TaxableSubTotal, TaxAmount, Freight, Handling, Total, AmountPaid, BalanceDue, Posted, Received) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '400001', '2024-03-05', 'STEELCO', 'USD', 80.00, 0, 0, 0, 0, 5.00, 0, 85.00, 0, 85.00, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '400002', '2024-03-09', 'PARTSINC', 'USD', 14.00, 0, 0, 0, 0, 0, 0, 14.00, 0, 14.00, 1, 0);
INSERT INTO [DebitMemoDetail] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '400001', 1, 'FRAME', 'Steel frame, bent', 2, 40.00, 0, 0, 0, 80.00, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '400002', 1, 'WIDGET', 'Blue widget, scratched', 2, 7.00, 0, 0, 0, 14.00, 0);

-- 300001 open, 300002 completed.
INSERT INTO [InventoryWorkOrderHeader] (CompanyID, DivisionID, DepartmentID, WorkOrderNumber, WorkOrderDate, ItemID, WorkOrderQty, WarehouseID, SubTotal, Total, WorkOrderCompleted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '300001', '2024-03-10', 'CART', 2, 'MAIN', 46.00, 46.00, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '300002', '2024-01-20', 'CART', 1, 'MAIN', 47.50, 47.50, 1);
INSERT INTO [InventoryWorkOrderDetail] (CompanyID, DivisionID, DepartmentID, WorkOrderNumber, WorkOrderLineNumber, WorkOrderBOMNumber, WorkOrderBOMDescription, WorkOrderBOMQuantity, WorkOrderBOMUnitCost, WorkOrderBOMUnitLabor, WorkOrderBOMOtherCost, WorkOrderBOMTotalCost) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '300001', 1, 'WHEEL', 'Rubber wheel', 8, 5.00, 0.50, 0.25, 46.00),
    ('DEMO', 'DEFAULT', 'DEFAULT', '300002', 1, 'FRAME', 'Steel frame', 1, 40.00, 6.00, 1.50, 47.50);

INSERT INTO [DocumentNumbers] (CompanyID, DivisionID, DepartmentID, TableName, ColumnName, NextNumber) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'PurchaseHeader', 'PurchaseNumber', 200004),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'DebitMemoHeader', 'PurchaseNumber', 400003),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'InventoryWorkOrderHeader', 'WorkOrderNumber', 300003);
