-- The shop's company and its franchise parameters. Change FCPartnerType (1 VALVIDOR, 2 NISA,
-- 3 Belritix Warehouse, 4 Musgraves) and RCPartnerType (1 MELREZA ... 9 TheWorksEssentials) to the
-- partners of the job you run; the data files of each area say which they need.
insert into Company values (1, 'Demo Shop', 1, 1, '', 'Wholesaler', 'Till');
insert into FCParameter (CompanyID, RetailShopCode, ClientAccountNo, AlternativeClientAccountNo, AllowStockItemFromSupplier, ArchivePath, ConnectionsHubDatabaseName, ExportPath)
values (1, 'SHOP1', 'C100', 'C100ALT', 1, 'archive', 'hub.db', '.');
