-- EDI invoice files: Celtrino UBL XML, EDIFACT and Melrirel fixed-width files (area "edi").
-- Partner types (example/data/shop.sql): any FCPartnerType works for Celtrino/EDIFACT/Melrirel (the EDI
-- supplier's FORMAT picks the manager); FCPartnerType 1 (VALVIDOR = Valreno) or 2 moves an imported
-- Celtrino/EDIFACT file to the archive. RCPartnerType must not be 8/9 (TheWorks) unless VMEShop rows map
-- the Celtrino delivery party; the shop's ClientAccountNo C100 is the Celtrino delivery party and the
-- Melrirel client code.
-- Run from a copy of this folder: the imports move the files they imported into ./archive.
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode)
values (1, 'CELT', 'Celtrino Foods Ltd', 'Celtrino', '5012345678903'),
       (1, 'EDIF', 'Dairy Direct EDI', 'DairyDir', ''),
       (1, 'MELR', 'Melrirel Cash and Carry', 'Melrirel', 'MEL01');
-- FileCheckExpression: see stubs/PersistentObjects/Suppliers.vb (EDISupplier). GetEDISupplierFromFile tries
-- them in this order and the Celtrino check loads the file as XML (any other file throws there), so the
-- Celtrino supplier comes last.
insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression)
values (1, 'EDIF', 'FORMAT=EDIFACT;ID=5000000000001'),
       (1, 'MELR', 'NAME=rlinh;EXT=txt'),
       (1, 'CELT', 'FORMAT=CELTRINO;ID=5012345678903');
insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName, RCIntegrationCode)
values (1, 'T1', 20, 'Standard', 1), (1, 'T0', 0, 'Zero', 0);
-- EDIFACT delivery party (NAD+DP) to shop code.
insert into ParamRecord (ParamName, ParamValue) values ('EDIFACT_SHOP_MAP', '5000000000123=SHOP1');
