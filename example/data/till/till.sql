-- Till staging rows for shop SHOP1 (deliveries, purchase invoices, price history, supplier accounts)
-- and the suppliers/tax rates they refer to. Needs: any FCPartnerType (1 VALVIDOR is fine);
-- RCPartnerType 1 (MELREZA, the plain branch) for the runs below; 7 HendersonTech maps the
-- lines' TaxRate through FCTaxRate.RCIntegrationCode, 6 CodMind keeps unrounded foreign prices.
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORSupplierCode, VALVIDORDeliveryPartyCode, ExRate, IsForeing) values (1, 'SUP1', 'Fresh Foods Ltd', 'V100', '5000000000001', 1, 0);
insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, ExRate, IsForeing) values (1, 'EUR1', 'Euro Imports', 1.2, 1);
insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName, RCIntegrationCode) values (1, 'S', 20, 'Standard', 1);
insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName, RCIntegrationCode) values (1, 'Z', 0, 'Zero', 2);
insert into FCNominalAccount (CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, NominalCode, NominalDescription) values (1, '10', '01', '', '5000', 'Grocery');
-- A delivery (order) of two lines from SUP1, and one for another shop that must stay.
insert into DTSPurchaseOrder values (1, 'SHOP1', 1, 1, 'PO1001 ', 'SUP1', '2026-12-01', '2026-12-02', 'DN55', 1, 30.00, 6.00, 1.00, '');
insert into DTSPurchaseOrderLine values (1, 1, 1, 'BEANS', 'Baked Beans 400g', '5012345678900', 1.00, 12, 12, 12.00, 0.50, 20, 2.40, '10', '01', 1.49);
insert into DTSPurchaseOrderLine values (2, 1, 2, 'SOUP', 'Tomato Soup', '', 1.50, 12, 12, 18.00, 0.00, 20, 3.60, '10', '01', 1.99);
insert into DTSPurchaseOrder values (2, 'SHOP2', 1, 1, 'PO2001', 'SUP1', '2026-12-01', '2026-12-02', 'DN56', 1, 5.00, 1.00, 0, '');
insert into DTSPurchaseOrderLine values (3, 2, 1, 'BEANS', 'Baked Beans 400g', '5012345678900', 1.00, 5, 5, 5.00, 0, 20, 1.00, '10', '01', 1.49);
-- A purchase invoice (Message 0, Direction 0 = SHOP) from SUP1 with one line, and one from a
-- wholesaler (a supplier with an EDI code), which is skipped with a warning.
insert into FCSupplier (CompanyID, FCSupplierCode, FCEDISupplierCode, SupplierName, ExRate, IsForeing) values (1, 'WHOLE', 'VALV', 'Wholesaler', 1, 0);
insert into DTSInvoiceCredit values (1, 'SHOP1', 0, 0, 'INV900', 'SUP1', '2026-12-05', '2026-12-05', 'DN90', 1, 0, 20.00, 4.00, 0, 'S01');
insert into DTSInvoiceCreditLine values (1, 1, 1, 'BEANS', 'Baked Beans 400g', '5012345678900', 1.00, 20, 20, 0, 20.00, 0, 20, 4.00, '10', '01');
insert into DTSInvoiceCredit values (2, 'SHOP1', 0, 0, 'W100', 'WHOLE', '2026-12-05', '2026-12-05', '', 1, 0, 10.00, 2.00, 0, '');
insert into DTSInvoiceCreditLine values (2, 2, 1, 'X', 'Wholesale item', '', 1.00, 10, 10, 0, 10.00, 0, 20, 2.00, '10', '01');
-- A price-history file from SUP1 with two lines (one for a known barcode, one new item).
insert into DTSPurchasePriceHistory values (1, 'SHOP1', 'SUP1', '2026-12-06 09:30:00', 1, 'Price file');
insert into DTSPurchasePriceHistoryLine values (1, 1, 'SUP1', '5012345678900', '', '', 'BEANS', 'Baked Beans 400g', '10', '01', 1, 'Price change', '', 0.95, 1.49, '400g', 0, 1, 12, 0, '2026-12-10', '2026-12-24');
insert into DTSPurchasePriceHistoryLine values (2, 1, 'SUP1', '', '', '', 'JAM', 'Strawberry Jam', '10', '02', 1, 'New item', '', 1.20, 2.25, '340g', 0, 2, 6, 0, null, null);
-- Supplier accounts (Ledger 0 = Creditors): one new, one updating SUP1, one with a consolidated code.
insert into DTSTraderAccount values (1, 'SHOP1', 0, 'DAIRY', '', 'Dairy Direct', '1 Milk Lane', 'Town', '', '', 'Ann Cow', '0123', 'ann@dairy.test');
insert into DTSTraderAccount values (2, 'SHOP1', 0, 'SUP1', 'A#7788', 'Fresh Foods Limited', '2 High St', '', '', '', '', '', '');
insert into DTSTraderAccount values (3, 'SHOP2', 0, 'OTHER', '', 'Other Shop Supplier', '', '', '', '', '', '', '');
