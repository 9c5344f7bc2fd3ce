-- Connections Hub database: the hub's stock items, their barcodes and their suppliers.
CREATE TABLE ACSStockItem (ACSStockItemID INTEGER PRIMARY KEY, ItemCode TEXT, ItemDescription TEXT, DepartmentCode TEXT, SupplierCode TEXT);
CREATE TABLE ACSStockItemBarCode (ACSStockItemBarCodeID INTEGER PRIMARY KEY, ACSStockItemID INTEGER, BarCode TEXT, BarCodeTypeID INTEGER);
CREATE TABLE ACSSupplier (SupplierCode TEXT PRIMARY KEY, IsCentralBilling BOOLEAN, CentralBillingCode TEXT);
