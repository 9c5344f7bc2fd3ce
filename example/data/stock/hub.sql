-- Connections Hub rows (load into hub.db, the file FCParameter.ConnectionsHubDatabaseName names, beside the shop
-- database; the schema is src/HubData/HubSchema.sql). H1's supplier is billed centrally (matched by VALVIDOR code
-- CB900 through its central billing code), H2's by consolidated code CONS1; H3's supplier is unknown and H4 has
-- only an empty barcode.
CREATE TABLE ACSStockItem (ACSStockItemID INTEGER PRIMARY KEY, ItemCode TEXT, ItemDescription TEXT, DepartmentCode TEXT, SupplierCode TEXT);
CREATE TABLE ACSStockItemBarCode (ACSStockItemBarCodeID INTEGER PRIMARY KEY, ACSStockItemID INTEGER, BarCode TEXT, BarCodeTypeID INTEGER);
CREATE TABLE ACSSupplier (SupplierCode TEXT PRIMARY KEY, IsCentralBilling BOOLEAN, CentralBillingCode TEXT);
insert into ACSSupplier values ('HUBCB', 1, 'CB900');
insert into ACSStockItem values (1, 'H1', 'Cola 330ml', '20', 'HUBCB');
insert into ACSStockItem values (2, 'H2', 'Rice 1kg', '10', 'CONS1');
insert into ACSStockItem values (3, 'H3', 'Soap Bar', '30', 'NOSUCH');
insert into ACSStockItem values (4, 'H4', 'Loose Fruit', '10', 'CONS1');
insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (1, '05449000000996', 1);
insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (1, '5449000000439', 2);
insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (2, '5000112637922', 1);
insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (3, '4000000000013', 1);
insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (4, '  ', 1);
