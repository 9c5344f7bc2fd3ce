-- Stand-in shop database: the host's session tables (company, parameter records, VME shops).
CREATE TABLE Company (CompanyID INTEGER PRIMARY KEY, CompanyName TEXT, FCPartnerType INTEGER, RCPartnerType INTEGER, EDIBWGSupplierCode TEXT, IntegratedSupplierSystemName TEXT, IntegratedTillSystemName TEXT);
CREATE TABLE ParamRecord (ParamName TEXT PRIMARY KEY, ParamValue TEXT);
CREATE TABLE VMEShop (CompanyID INTEGER, NISACode TEXT, VMEShopCode TEXT);
