-- Stand-in for the product's server database: lookups and seven sales orders of company DEMO.

INSERT INTO [ShipmentMethods] (CompanyID, DivisionID, DepartmentID, ShipMethodID, ShipMethodDescription) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GROUND', 'UPS Ground'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '2DAY', 'FedEx 2Day'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'PICKUP', 'Customer pick-up');
INSERT INTO [CurrencyTypes] (CompanyID, DivisionID, DepartmentID, CurrencyID, CurrencyType, CurrencyExchangeRate) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'USD', 'US Dollar', 1.0),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'EUR', 'Euro', 0.9),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GBP', 'Pound Sterling', 0.8);
INSERT INTO [TaxGroups] (CompanyID, DivisionID, DepartmentID, TaxGroupID, TaxGroupDescription, TotalPercent) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'STATE', 'State sales tax', 6.25),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'NONE', 'Exempt', 0.0);
INSERT INTO [Warehouses] (CompanyID, DivisionID, DepartmentID, WarehouseID, WarehouseName, WarehouseAddress1, WarehouseCity, WarehouseState, WarehouseZip, WarehouseCountry) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'MAIN', 'Main warehouse', '5 Dock Street', 'Springfield', 'IL', '62702', 'US'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'EAST', 'East warehouse', '77 Harbor Way', 'Newark', 'NJ', '07101', 'US');
INSERT INTO [CustomerInformation] (CompanyID, DivisionID, DepartmentID, CustomerID, CustomerName, CustomerAddress1, CustomerCity, CustomerState, CustomerZip, CustomerCountry, CurrencyID, WarehouseID, TaxGroupID, ShipMethodID, TermsID, AllowanceDiscountPerc, CustomerShipToID) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ACME', 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 'USD', 'MAIN', 'STATE', 'GROUND', 'NET30', 0, NULL),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GLOBEX', 'Globex Inc.', '400 Cypress Creek', 'Dallas', 'TX', '75201', 'US', 'USD', 'MAIN', 'STATE', 'GROUND', 'NET30', 0, 'HQ'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'INITECH', 'Initech', '9 Office Park', 'Austin', 'TX', '73301', 'US', 'USD', 'MAIN', 'STATE', 'GROUND', 'NET30', 0, NULL);
INSERT INTO [CustomerShipToLocations] (CompanyID, DivisionID, DepartmentID, CustomerID, ShipToID, ShipToName, ShipToAddress1, ShipToCity, ShipToState, ShipToZip, ShipToCountry) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ACME', 'DEPOT', 'Acme depot', '88 Canyon Drive', 'Tucson', 'AZ', '85701', 'US'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GLOBEX', 'HQ', 'Globex headquarters', '1 Globex Plaza', 'Dallas', 'TX', '75202', 'US');
INSERT INTO [InventoryItems] (CompanyID, DivisionID, DepartmentID, ItemID, ItemDescription, ItemUOM, ItemWeight, Price, ItemCost, Taxable, TaxGroupID, GLItemSalesAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WIDGET', 'Blue widget', 'EA', 1.5, 12.50, 7.00, 1, 'STATE', '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'Gadget, large', 'EA', 4.0, 45.00, 30.00, 1, 'STATE', '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'MANUAL', 'Printed manual', 'EA', 0.5, 8.00, 3.00, 0, NULL, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'SERVICE', 'Installation service', 'HR', 0.0, 60.00, 40.00, 0, NULL, '4000');
INSERT INTO [OrderHeader] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderDate, OrderDueDate, CustomerID, EmployeeID, TermsID, ShipMethodID, WarehouseID, TaxGroupID, CurrencyID, CurrencyExchangeRate, ShippingName, ShippingAddress1, ShippingCity, ShippingState, ShippingZip, ShippingCountry, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Freight, Handling, Total, AmountPaid, BalanceDue, TotalWeight, Posted, Picked, Shipped, Invoiced, Memorize) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '100001', '2024-01-08', '2024-01-08', 'ACME', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 141.00, 0, 0, 125.00, 7.81, 0, 0, 148.81, 148.81, 0.00, 16.0, 1, 1, 1, 1, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100002', '2024-01-15', '2024-01-15', 'GLOBEX', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Globex Inc.', '400 Cypress Creek', 'Dallas', 'TX', '75201', 'US', 135.00, 0, 0, 135.00, 8.44, 0, 0, 143.44, 143.44, 0.00, 12.0, 1, 1, 1, 1, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100003', '2024-02-02', '2024-02-02', 'INITECH', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Initech', '9 Office Park', 'Austin', 'TX', '73301', 'US', 215.00, 0, 0, 95.00, 5.94, 0, 0, 220.94, 0.00, 220.94, 10.0, 0, 0, 0, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100004', '2024-02-20', '2024-02-20', 'ACME', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 300.00, 0, 0, 0.00, 0.00, 0, 0, 300.00, 0.00, 300.00, 0.0, 0, 0, 0, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100005', '2024-03-05', '2024-03-05', 'GLOBEX', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Globex Inc.', '400 Cypress Creek', 'Dallas', 'TX', '75201', 'US', 410.00, 0, 0, 250.00, 15.63, 0, 0, 425.63, 0.00, 425.63, 40.0, 0, 0, 0, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100006', '2024-03-18', '2024-03-18', 'INITECH', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Initech', '9 Office Park', 'Austin', 'TX', '73301', 'US', 90.00, 0, 0, 90.00, 5.63, 0, 0, 95.63, 0.00, 95.63, 8.0, 0, 0, 0, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100007', '2024-04-01', '2024-04-01', 'ACME', 'ADMIN', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 12.50, 0, 0, 12.50, 0.78, 0, 0, 13.28, 0.00, 13.28, 1.5, 0, 0, 0, 0, 0);
UPDATE [OrderHeader] SET OnHold = 1 WHERE CompanyID = 'DEMO' AND OrderNumber = '100006';
INSERT INTO [OrderDetail] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber, ItemID, WarehouseID, Description, OrderQty, ItemUOM, ItemWeight, TotalWeight, ItemUnitPrice, ItemCost, DiscountPerc, Taxable, TaxGroupID, TaxPercent, Total, TaxAmount, GLSalesAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '100001', 1, 'WIDGET', 'MAIN', 'Blue widget', 10, 'EA', 1.5, 15.0, 12.50, 7.00, 0, 1, 'STATE', 6.25, 125.00, 7.81, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100001', 2, 'MANUAL', 'MAIN', 'Printed manual', 2, 'EA', 0.5, 1.0, 8.00, 3.00, 0, 0, NULL, 0, 16.00, 0.00, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100002', 1, 'GADGET', 'MAIN', 'Gadget, large', 3, 'EA', 4.0, 12.0, 45.00, 30.00, 0, 1, 'STATE', 6.25, 135.00, 8.44, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100003', 1, 'WIDGET', 'MAIN', 'Blue widget', 4, 'EA', 1.5, 6.0, 12.50, 7.00, 0, 1, 'STATE', 6.25, 50.00, 3.13, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100003', 2, 'GADGET', 'MAIN', 'Gadget, large', 1, 'EA', 4.0, 4.0, 45.00, 30.00, 0, 1, 'STATE', 6.25, 45.00, 2.81, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100003', 3, 'SERVICE', 'MAIN', 'Installation service', 2, 'HR', 0.0, 0.0, 60.00, 40.00, 0, 0, NULL, 0, 120.00, 0.00, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100004', 1, 'SERVICE', 'MAIN', 'Installation service', 5, 'HR', 0.0, 0.0, 60.00, 40.00, 0, 0, NULL, 0, 300.00, 0.00, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100005', 1, 'WIDGET', 'MAIN', 'Blue widget', 20, 'EA', 1.5, 30.0, 12.50, 7.00, 0, 1, 'STATE', 6.25, 250.00, 15.63, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100005', 2, 'MANUAL', 'MAIN', 'Printed manual', 20, 'EA', 0.5, 10.0, 8.00, 3.00, 0, 0, NULL, 0, 160.00, 0.00, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100006', 1, 'GADGET', 'MAIN', 'Gadget, large', 2, 'EA', 4.0, 8.0, 45.00, 30.00, 0, 1, 'STATE', 6.25, 90.00, 5.63, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '100007', 1, 'WIDGET', 'MAIN', 'Blue widget', 1, 'EA', 1.5, 1.5, 12.50, 7.00, 0, 1, 'STATE', 6.25, 12.50, 0.78, '4000');
INSERT INTO [DocumentNumbers] (CompanyID, DivisionID, DepartmentID, TableName, ColumnName, NextNumber) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'OrderHeader', 'OrderNumber', 100008);
