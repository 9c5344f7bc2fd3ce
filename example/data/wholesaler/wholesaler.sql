-- Wholesaler invoice files (ImportVALVIDORFile, ImportBelritixWarehouseFile): suppliers, EDI suppliers, tax rates.
-- Partner types (Company.FCPartnerType, after example/data/shop.sql): 1 for valvidor.csv, 2 for nisa.csv,
-- 3 for belritix.csv and for the warehouse file belritix_warehouse.csv, 4 for musgraves.csv, e.g.
--   update Company set FCPartnerType = 3;
-- RCPartnerType: any (not read by these jobs).
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode) values
  (1, 'COCA', 'Coca-Cola Bottlers', 'COCA', 'S001'),
  (1, 'BREAD', 'Pat the Baker', 'BREAD', 'S002'),
  (1, 'NISA', 'Nisa Retail', 'NISA', 'NIS01'),
  (1, 'MUSG', 'Musgrave Wholesale', 'MUSG', 'M100'),
  (1, 'BWH', 'Belritix Warehouse', 'BWH', 'BWH01');
-- One EDI supplier a wholesaler; the Musgraves file has 28 columns (F0..F27).
insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression) values
  (1, 'VALV', 'NAME=valvidor;EXT=csv'),
  (1, 'BELR', 'NAME=belritix;EXT=csv'),
  (1, 'NISA', 'NAME=nisa;EXT=csv'),
  (1, 'MUSG', 'NAME=musgraves;EXT=csv;COL_COUNT=28');
insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName, RCIntegrationCode) values
  (1, 'T0', 0, 'Zero rated', 0),
  (1, 'T5', 5, 'Reduced', 5),
  (1, 'T1', 20, 'Standard', 1);
-- The warehouse supplier of the Belritix warehouse file.
update FCParameter set WarehouseSupplierCode = 'BWH' where CompanyID = 1;
-- NISA: the VME shop of the file's shop code, and a line custom field filled from the file's tax code column (F13).
insert into VMEShop (CompanyID, NISACode, VMEShopCode) values (1, 'N0001', 'VME01');
insert into DTSCustomField (Name, IsLineField) values ('F13', 1);
