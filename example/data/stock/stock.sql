-- Stock jobs for shop SHOP1: till stock items (DTSStockItem), old stock (FCStockItem/FCStockItemBarcode) for
-- initialisation, invoice lines for the mis-mapping check and the clean-up. Needs: any FCPartnerType and
-- RCPartnerType (1 and 1 are fine). Load after ../shop.sql. For the Connections Hub run set
-- IntegrateWithConnectionsHub = 1 in FCParameter and load hub.sql into hub.db beside the shop database.
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORSupplierCode, ConsolidatedSupplierCode) values (1, 'SUP1', 'Fresh Foods Ltd', 'V100', 'CONS1');
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORSupplierCode, ConsolidatedSupplierCode) values (1, 'SUP2', 'Central Drinks', 'CB900', 'CONS2');
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName) values (1, '', 'Cash and carry (no FC code)');
insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, NominalCode, CostCentre, Department) values (1, 1, '10', '01', '', 'Grocery', '5000', 'CC1', 'GRO');
insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, DateModified) values (3, 1, '30', '05', '', 'Household', 'last Tuesday');
insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, NominalCode, CostCentre, Department) values (2, 1, '20', '', '', 'Drinks', '5100', 'CC1', 'DRK');
-- Stock items already held: 1 is known to the till under another nominal; 2 is unused; 3 is a price-history item;
-- 4 is on an invoice line; 5 is on a delivery line and points at a nominal that is gone; 6 holds a broken nominal
-- id (text in a numeric column) so the till row for its barcode fails.
insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (1, 1, 'A200', 'Baked Beans 400g', 'SUP1', '501234567890', 1, 0, 2);
insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (2, 1, 'Z900', 'Discontinued Crisps', 'SUP1', '590123412345', 1, 0, 1);
insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (3, 1, 'PH1', 'Price list line', 'SUP1', '', 0, 5, 1);
insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (4, 1, 'M10', 'Milk 1L', 'SUP1', '', 0, 1, 1);
insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (5, 1, 'W20', 'Water 2L', 'SUP2', '', 0, 1, 99);
-- The till's new stock items: three for this shop (one new, one known, one whose nominal account holds a
-- broken date, so it fails and stays staged), one for another shop.
insert into DTSStockItem (ShopCode, SupplierCode, ItemCode, ItemDescription, ItemBarCode, DepartmentCode, SubDepartmentCode, BarCodeType) values ('SHOP1', 'SUP1', 'A100', 'Tomato Soup 400g', '5000112637922', '10', '01', 1);
insert into DTSStockItem (ShopCode, SupplierCode, ItemCode, ItemDescription, ItemBarCode, DepartmentCode, SubDepartmentCode, BarCodeType) values ('SHOP1', 'SUP1', 'A200', 'Baked Beans 400g', '5012345678900', '10', '01', 1);
insert into DTSStockItem (ShopCode, SupplierCode, ItemCode, ItemDescription, ItemBarCode, DepartmentCode, SubDepartmentCode, BarCodeType) values ('SHOP1', 'SUP1', 'S30', 'Washing Powder', '', '30', '05', 0);
insert into DTSStockItem (ShopCode, SupplierCode, ItemCode, ItemDescription, ItemBarCode, DepartmentCode, SubDepartmentCode, BarCodeType) values ('SHOP2', 'SUP1', 'B100', 'Other shop item', '5901234123457', '10', '01', 1);
-- Documents: an invoice (pending, not posted) whose line for item 4 carries another nominal than the item's
-- (mis-mapped), and a delivery using item 5. Old item 102 is on the invoice, 103 on a cash-and-carry delivery.
insert into FCInvoiceCredit (FCInvoiceCreditID, CompanyID, FCDocumentTypeID, DocumentNumber, DocumentDate, FCSupplierCode, SageURN) values (1, 1, 1, 'INV100', '2026-11-02', 'SUP1', 0);
insert into FCInvoiceCreditLine (FCInvoiceCreditID, FCStockItemID, LineNumber, ItemCode, ItemDescription, NominalCode, CostCentre, Department) values (1, 4, 1, 'M10', 'Milk 1L', '5100', 'CC1', 'DRK');
insert into FCInvoiceCreditLine (FCInvoiceCreditID, FCStockItemID, LineNumber, ItemCode, ItemDescription, NominalCode, CostCentre, Department) values (1, 102, 2, 'OLD2', 'Old Bread', '5000', 'CC1', 'GRO');
insert into FCPurchaseOrder (FCPurchaseOrderID, CompanyID, FCDocumentTypeID, DocumentNumber, DocumentDate, FCSupplierCode) values (1, 1, 1, 'DEL200', '2026-11-03', 'SUP2');
insert into FCPurchaseOrderLine (FCPurchaseOrderID, FCStockItemID, LineNumber, ItemCode, ItemDescription) values (1, 5, 1, 'W20', 'Water 2L');
insert into FCPurchaseOrder (FCPurchaseOrderID, CompanyID, FCDocumentTypeID, DocumentNumber, DocumentDate, FCSupplierCode) values (2, 1, 1, 'DEL201', '2026-11-04', '');
insert into FCPurchaseOrderLine (FCPurchaseOrderID, FCStockItemID, LineNumber, ItemCode, ItemDescription) values (2, 103, 1, 'OLD3', 'Old Jam');
-- Old stock (phase I): 101 has two barcodes; 102 (supplier file, SourceID 1) has none and is on invoice INV100;
-- 103 has none and only a delivery with no FC supplier code; 104 has none and no document at all.
insert into FCStockItem (FCStockItemID, CompanyID, SourceID, ItemCode, ItemDescription, SupplierItemCode, SupplierItemDescription, FCNominalAccountID) values (101, 1, 0, 'OLD1', 'Old Tea 80s', '', '', 1);
insert into FCStockItemBarcode (FCStockItemID, BarCode, BarCodeTypeID) values (101, '5000112637922', 1);
insert into FCStockItemBarcode (FCStockItemID, BarCode, BarCodeTypeID) values (101, '05012345678900', 2);
insert into FCStockItem (FCStockItemID, CompanyID, SourceID, ItemCode, ItemDescription, SupplierItemCode, SupplierItemDescription, FCNominalAccountID) values (102, 1, 1, 'OLD2', 'Old Bread', 'SB-2', 'Bread White', 1);
insert into FCStockItem (FCStockItemID, CompanyID, SourceID, ItemCode, ItemDescription, SupplierItemCode, SupplierItemDescription, FCNominalAccountID) values (103, 1, 0, 'OLD3', 'Old Jam', '', '', 1);
insert into FCStockItem (FCStockItemID, CompanyID, SourceID, ItemCode, ItemDescription, SupplierItemCode, SupplierItemDescription, FCNominalAccountID) values (104, 1, 0, 'OLD4', 'Old Soap', '', '', 1);
