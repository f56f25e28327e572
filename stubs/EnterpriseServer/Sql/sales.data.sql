-- Stand-in for the product's server database: terms, stock, serial numbers and the sales documents of company
-- DEMO. Every document <n>0001 is unposted with the lines WIDGET 4 x 12.50 taxable at 6.25 % (50.00 + 3.13 tax)
-- and MANUAL 2 x 8.00 untaxed (16.00): SubTotal 66.00, TaxAmount 3.13, Total 69.13.

INSERT INTO [Terms] (CompanyID, DivisionID, DepartmentID, TermsID, TermsDescription, NetDays) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'NET30', 'Net 30 days', 30),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'COD', 'Cash on delivery', 0);
INSERT INTO [InventoryByWarehouse] (CompanyID, DivisionID, DepartmentID, ItemID, WarehouseID, WarehouseBinID, QtyOnHand) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'WIDGET', 'MAIN', 'A1', 100),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'MANUAL', 'MAIN', 'A1', 50),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'MAIN', 'A2', 20),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'EAST', 'B1', 5);
INSERT INTO [InventorySerialNumbers] (CompanyID, DivisionID, DepartmentID, ItemID, SerialNumber, WarehouseID, WarehouseBinID) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'G-1001', 'MAIN', 'A2'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'G-1002', 'MAIN', 'A2'),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'GADGET', 'G-2001', 'EAST', 'B1');

INSERT INTO [InvoiceHeader] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceDate, InvoiceDueDate, CustomerID, EmployeeID, TermsID, ShipToID, ShipMethodID, WarehouseID, TaxGroupID, CurrencyID, CurrencyExchangeRate, ShippingName, ShippingAddress1, ShippingCity, ShippingState, ShippingZip, ShippingCountry, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Freight, Handling, Total, AmountPaid, BalanceDue, TotalWeight, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', '2024-05-02', '2024-06-01', 'ACME', 'ADMIN', 'NET30', 'Same', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 66.00, 0, 0, 50.00, 3.13, 0, 0, 69.13, 0, 69.13, 7.0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200002', '2024-05-09', '2024-06-08', 'GLOBEX', 'ADMIN', 'NET30', 'Same', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Globex Inc.', '400 Cypress Creek', 'Dallas', 'TX', '75201', 'US', 45.00, 0, 0, 45.00, 2.81, 0, 0, 47.81, 47.81, 0, 4.0, 1);
INSERT INTO [InvoiceDetail] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber, ItemID, WarehouseID, WarehouseBinID, Description, OrderQty, ItemUOM, ItemWeight, TotalWeight, ItemUnitPrice, ItemCost, DiscountPerc, Taxable, TaxGroupID, TaxPercent, Total, TaxAmount, GLSalesAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', 1, 'WIDGET', 'MAIN', 'A1', 'Blue widget', 4, 'EA', 1.5, 6.0, 12.50, 7.00, 0, 1, 'STATE', 6.25, 50.00, 3.13, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200001', 2, 'MANUAL', 'MAIN', 'A1', 'Printed manual', 2, 'EA', 0.5, 1.0, 8.00, 3.00, 0, 0, NULL, 0, 16.00, 0, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '200002', 1, 'GADGET', 'MAIN', 'A2', 'Gadget, large', 1, 'EA', 4.0, 4.0, 45.00, 30.00, 0, 1, 'STATE', 6.25, 45.00, 2.81, '4000');

INSERT INTO [ContractsHeader] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderDate, OrderDueDate, CustomerID, EmployeeID, TermsID, ShipToID, ShipMethodID, WarehouseID, TaxGroupID, CurrencyID, CurrencyExchangeRate, ShippingName, ShippingAddress1, ShippingCity, ShippingState, ShippingZip, ShippingCountry, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Total, AmountPaid, BalanceDue, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '300001', '2024-05-03', '2024-06-02', 'ACME', 'ADMIN', 'NET30', 'Same', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 66.00, 0, 0, 50.00, 3.13, 69.13, 0, 69.13, 0);
INSERT INTO [ContractsDetail] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber, ItemID, WarehouseID, WarehouseBinID, Description, OrderQty, ItemUOM, ItemWeight, ItemUnitPrice, ItemCost, DiscountPerc, Taxable, TaxGroupID, TaxPercent, Total, TaxAmount, GLSalesAccount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '300001', 1, 'WIDGET', 'MAIN', 'A1', 'Blue widget', 4, 'EA', 1.5, 12.50, 7.00, 0, 1, 'STATE', 6.25, 50.00, 3.13, '4000'),
    ('DEMO', 'DEFAULT', 'DEFAULT', '300001', 2, 'MANUAL', 'MAIN', 'A1', 'Printed manual', 2, 'EA', 0.5, 8.00, 3.00, 0, 0, NULL, 0, 16.00, 0, '4000');

-- RMA 400002 is authorized (posted) and waits for 2 GADGET returned into MAIN, bin A2.
INSERT INTO [RMAHeader] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseDate, PurchaseDueDate, CustomerID, TermsID, ShipMethodID, WarehouseID, TaxGroupID, CurrencyID, CurrencyExchangeRate, ShippingName, ShippingAddress1, ShippingCity, ShippingState, ShippingZip, ShippingCountry, SubTotal, TaxableSubTotal, TaxAmount, Total, Posted, Received) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '400001', '2024-05-06', '2024-06-05', 'ACME', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Acme Corporation', '12 Rocket Road', 'Phoenix', 'AZ', '85001', 'US', 66.00, 50.00, 3.13, 69.13, 0, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '400002', '2024-05-07', '2024-06-06', 'GLOBEX', 'NET30', 'GROUND', 'MAIN', 'STATE', 'USD', 1.0, 'Globex Inc.', '400 Cypress Creek', 'Dallas', 'TX', '75201', 'US', 90.00, 90.00, 5.63, 95.63, 1, 0);
INSERT INTO [RMADetail] (CompanyID, DivisionID, DepartmentID, PurchaseNumber, PurchaseLineNumber, ItemID, WarehouseID, WarehouseBinID, Description, OrderQty, ReceivedQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '400001', 1, 'WIDGET', 'MAIN', 'A1', 'Blue widget', 4, 0, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '400001', 2, 'MANUAL', 'MAIN', 'A1', 'Printed manual', 2, 0, 8.00, 0, 0, 0, 16.00, 0),
    ('DEMO', 'DEFAULT', 'DEFAULT', '400002', 1, 'GADGET', 'MAIN', 'A2', 'Gadget, large', 2, 0, 45.00, 0, 1, 6.25, 90.00, 5.63);

INSERT INTO [QuoteHeader] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderDate, CustomerID, CurrencyID, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Total, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', '2024-05-10', 'INITECH', 'USD', 66.00, 0, 0, 50.00, 3.13, 69.13, 0);
INSERT INTO [ServiceOrderHeader] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderDate, CustomerID, CurrencyID, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Total, Posted, Picked, Shipped, Invoiced) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '600001', '2024-05-13', 'INITECH', 'USD', 66.00, 0, 0, 50.00, 3.13, 69.13, 0, 0, 0, 0);
INSERT INTO [ServiceInvoiceHeader] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceDate, CustomerID, CurrencyID, SubTotal, AllowanceDiscountPerc, DiscountAmount, TaxableSubTotal, TaxAmount, Total, AmountPaid, BalanceDue, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '700001', '2024-05-14', 'INITECH', 'USD', 66.00, 0, 0, 50.00, 3.13, 69.13, 0, 69.13, 0);
INSERT INTO [CreditMemoHeader] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceDate, CustomerID, CurrencyID, SubTotal, TaxableSubTotal, TaxAmount, Total, AmountPaid, BalanceDue, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '800001', '2024-05-15', 'GLOBEX', 'USD', 66.00, 50.00, 3.13, 69.13, 0, 69.13, 0);
INSERT INTO [ReturnHeader] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderDate, OrderDueDate, VendorID, CurrencyID, SubTotal, DiscountPers, DiscountAmount, TaxableSubTotal, TaxAmount, Total, Posted, Picked, Shipped, Invoiced) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', '2024-05-16', '2024-06-15', 'SUPPLY', 'USD', 66.00, 0, 0, 50.00, 3.13, 69.13, 0, 0, 0, 0);
INSERT INTO [ReturnInvoiceHeader] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceDate, InvoiceDueDate, VendorID, ShipToWarehouse, CurrencyID, SubTotal, DiscountPers, DiscountAmount, TaxableSubTotal, TaxAmount, Total, AmountPaid, BalanceDue, Posted) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '950001', '2024-05-17', '2024-06-16', 'SUPPLY', 0, 'USD', 66.00, 0, 0, 50.00, 3.13, 69.13, 0, 69.13, 0);
INSERT INTO [QuoteDetail] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '500001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);
INSERT INTO [ServiceOrderDetail] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '600001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '600001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);
INSERT INTO [ServiceInvoiceDetail] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '700001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '700001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);
INSERT INTO [CreditMemoDetail] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '800001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '800001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);
INSERT INTO [ReturnDetail] (CompanyID, DivisionID, DepartmentID, OrderNumber, OrderLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '900001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);
INSERT INTO [ReturnInvoiceDetail] (CompanyID, DivisionID, DepartmentID, InvoiceNumber, InvoiceLineNumber, ItemID, Description, OrderQty, ItemUnitPrice, DiscountPerc, Taxable, TaxPercent, Total, TaxAmount) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', '950001', 1, 'WIDGET', 'Blue widget', 4, 12.50, 0, 1, 6.25, 50.00, 3.13),
    ('DEMO', 'DEFAULT', 'DEFAULT', '950001', 2, 'MANUAL', 'Printed manual', 2, 8.00, 0, 0, 0, 16.00, 0);

INSERT INTO [DocumentNumbers] (CompanyID, DivisionID, DepartmentID, TableName, ColumnName, NextNumber) VALUES
    ('DEMO', 'DEFAULT', 'DEFAULT', 'InvoiceHeader', 'InvoiceNumber', 200003),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ContractsHeader', 'OrderNumber', 300002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'RMAHeader', 'PurchaseNumber', 400003),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'QuoteHeader', 'OrderNumber', 500002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ServiceOrderHeader', 'OrderNumber', 600002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ServiceInvoiceHeader', 'InvoiceNumber', 700002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'CreditMemoHeader', 'InvoiceNumber', 800002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ReturnHeader', 'OrderNumber', 900002),
    ('DEMO', 'DEFAULT', 'DEFAULT', 'ReturnInvoiceHeader', 'InvoiceNumber', 950002);
