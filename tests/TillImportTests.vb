Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>Till staging-table imports and VALVIDOR delivery XML files.</summary>
Public Class TillImportTests

    ''' <summary>
    ''' Three suppliers are seeded: SUP1 is domestic at rate 1 and carries a delivery party code,
    ''' EUR1 is foreign at rate 1.2, and WHOLE has an EDI supplier code. The single nominal account
    ''' matches the department '10' and sub-department '01' that the staging helpers put on every
    ''' line, so staged items resolve to it.
    ''' </summary>
    Private Shared Sub AddSuppliers(ByVal db As ShopDatabase)
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORDeliveryPartyCode, ExRate, IsForeing) values (1, 'SUP1', 'Fresh Foods', '5000000000001', 1, 0)")
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, ExRate, IsForeing) values (1, 'EUR1', 'Euro Imports', 1.2, 1)")
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, FCEDISupplierCode, SupplierName) values (1, 'WHOLE', 'VALV', 'Wholesaler')")
        db.Exec("insert into FCNominalAccount (CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, NominalCode) values (1, '10', '01', '', '5000')")
    End Sub

    ''' <summary>A staged delivery (Message 1, Direction 1) and its lines: code|barcode|price|qty|net|discount|tax rate|tax.</summary>
    Private Shared Sub StageOrder(ByVal db As ShopDatabase, ByVal id As Integer, ByVal shop As String, ByVal number As String, ByVal supplier As String, ByVal allowance As Decimal, ByVal ParamArray lines() As String)
        ' The insert is positional, so the argument order must follow the table's column order.
        ' The two 99 values are header totals, and the allowance parameter sits near the end.
        db.Exec("insert into DTSPurchaseOrder values (@p0, @p1, 1, 1, @p2, @p3, '2026-12-01', '2026-12-02', 'DN', 1, 99, 99, @p4, '')", id, shop, number, supplier, allowance)
        For i As Integer = 0 To lines.Length - 1
            ' Each spec must have eight '|' fields or the indexing below fails. An empty field
            ' gives an empty string, which is how a line without a code or barcode is staged.
            Dim f() As String = lines(i).Split("|"c)
            ' The item code doubles as the description. LineNumber is 1-based, and CaseQuantity,
            ' department and RSP are fixed for every line.
            db.Exec("insert into DTSPurchaseOrderLine (PurchaseOrderReturnID, LineNumber, ItemCode, ItemDescription, ItemBarcode, UnitPrice, CaseQuantity, LineQuantity, LineNetValue, LineDiscountValue, TaxRate, LineTaxValue, Department, SubDepartment, ItemRSP) " &
                    "values (@p0, @p1, @p2, @p2, @p3, @p4, 1, @p5, @p6, @p7, @p8, @p9, '10', '01', 1.49)", id, i + 1, f(0), f(1), CDec(f(2)), CDec(f(3)), CDec(f(4)), CDec(f(5)), CDec(f(6)), CDec(f(7)))
        Next
    End Sub

    ''' <summary>A staged purchase invoice (Message 0, Direction 0) with one line.</summary>
    Private Shared Sub StageInvoice(ByVal db As ShopDatabase, ByVal id As Integer, ByVal number As String, ByVal supplier As String, ByVal surcharge As Decimal, ByVal allowance As Decimal, ByVal qty As Decimal, ByVal focHundredths As Integer, ByVal discount As Decimal)
        ' The insert is positional and the parameters are not in header order: @p3 is the
        ' surcharge, @p4 the allowance, @p5 the net (qty at unit price 1) and @p6 the tax (qty x
        ' 0.2, i.e. 20 %).
        db.Exec("insert into DTSInvoiceCredit values (@p0, 'SHOP1', 0, 0, @p1, @p2, '2026-12-05', '2026-12-05', 'DN', 1, @p3, @p5, @p6, @p4, 'S01')", id, number, supplier, surcharge, allowance, qty, qty * 0.2D)
        ' focHundredths is written to LineEditTypeID. A value of 250 means 2.50 of the quantity
        ' are free of charge, as the free-of-charge test traces.
        db.Exec("insert into DTSInvoiceCreditLine (PurchaseInvoiceCreditID, LineNumber, ItemCode, ItemDescription, ItemBarcode, UnitPrice, CaseQuantity, LineQuantity, LineEditTypeID, LineNetValue, LineDiscountValue, TaxRate, LineTaxValue, Department, SubDepartment) " &
                "values (@p0, 1, 'BEANS', 'Baked Beans', '5012345678900', 1, 1, @p1, @p2, @p1, @p3, 20, @p4, '10', '01')", id, qty, focHundredths, discount, qty * 0.2D)
    End Sub

    ''' <summary>
    ''' Values read back from the database are converted so they compare equal to Decimal literals.
    ''' Convert.ToDecimal throws on DBNull, so a null column fails the assert loudly.
    ''' </summary>
    Private Shared Function Dec(ByVal v As Object) As Decimal
        Return Convert.ToDecimal(v)
    End Function

    Private Shared Function LastShown() As String
        ' Import entry points record their final summary message in MyMessageBox.Shown, and this
        ' returns the most recent one. It assumes at least one message was shown.
        Return MyMessageBox.Shown(MyMessageBox.Shown.Count - 1)
    End Function

    <Fact>
    Public Sub ImportPurchaseOrders_WritesThisShopsDeliveryAndDeletesItsStagingRows()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' " PO1 " is padded to check trimming, and SOUP has no barcode. Header totals are
            ' built from the two lines: net 12+18, tax 2.4+3.6, with 0.5 of line discount against
            ' an allowance of 1.
            StageOrder(db, 1, "SHOP1", " PO1 ", "SUP1", 1D, "BEANS|5012345678900|1|12|12|0.5|20|2.4", "SOUP||1.5|12|18|0|20|3.6")
            ' This order belongs to SHOP2. It should be neither imported nor removed from staging
            ' by this shop's run.
            StageOrder(db, 2, "SHOP2", "PO2", "SUP1", 0D, "BEANS|5012345678900|1|5|5|0|20|1")
            Component.ImportPurchaseOrders()

            Assert.Equal("The Deliveries import completed successfully.", LastShown())
            Dim h As DataRow = db.Rows("select * from FCPurchaseOrder").Cast(Of DataRow).Single()
            ' Totals rebuilt from the lines (not the header's 99); discount = allowance - line discounts.
            Assert.Equal("PO1", h("DocumentNumber"))
            ' 12 + 18 = 30.
            Assert.Equal(30D, Dec(h("TotalNetValue")))
            ' 2.4 + 3.6 = 6.
            Assert.Equal(6D, Dec(h("TotalTaxValue")))
            ' Allowance 1 minus line discount 0.5 = 0.5.
            Assert.Equal(0.5D, Dec(h("DocumentDiscount")))
            Assert.Equal(2L, h("OriginalLineCount"))
            ' Joining to FCStockItem2 checks that each saved line points at a stock item created
            ' by the import.
            Dim lines = db.Rows("select l.ItemRSP, s.BarCode, s.FCNominalAccountID from FCPurchaseOrderLine l join FCStockItem2 s on s.FCStockItemID = l.FCStockItemID order by l.LineNumber")
            Assert.Equal(2, lines.Count)
            Assert.Equal(1.49D, Dec(lines(0)("ItemRSP")))
            ' The 13-character staged barcode 5012345678900 is stored as 501234567890, with its
            ' last digit dropped.
            Assert.Equal("501234567890", lines(0)("BarCode"))
            ' SOUP has no barcode, yet it still gets nominal account 1 through its department and
            ' sub-department.
            Assert.Equal(1L, lines(1)("FCNominalAccountID"))
            ' One confirmation row is expected per newly created item: BEANS and SOUP.
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItemConfirmation"))
            ' Only SHOP1's staging header and its lines are deleted, so SHOP2's header and its
            ' single line remain.
            Assert.Equal("SHOP2", db.Scalar("select group_concat(ShopCode) from DTSPurchaseOrder"))
            Assert.Equal(1L, db.Scalar("select count(*) from DTSPurchaseOrderLine"))

            ' A later delivery of the item by its barcode, with a blank (padded) code and description, keeps them.
            StageOrder(db, 3, "SHOP1", "PO3", "SUP1", 0D, "   |5012345678900|1|1|1|0|20|0.2")
            ' PO1 is no longer staged, so this second run only sees PO3 for SHOP1.
            Component.ImportPurchaseOrders()
            Assert.Equal("BEANS|BEANS", db.Scalar("select ItemCode || '|' || ItemDescription from FCStockItem2 where BarCode = '501234567890'"))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseOrders_DuplicatesWarnBadDeliveriesRollBackAndWarningsMerge()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' An existing document PO1 is seeded so that staged "po1 " is detected as a duplicate
            ' after trimming, despite the different case.
            db.Exec("insert into FCPurchaseOrder (CompanyID, FCDocumentTypeID, DocumentNumber) values (1, 1, 'PO1')")
            StageOrder(db, 1, "SHOP1", "po1 ", "SUP1", 0D, "A|1|1|1|1|0|20|0.2")
            ' The unknown supplier NOPE is an error. That delivery is not written and stays
            ' staged.
            StageOrder(db, 2, "SHOP1", "PO2", "NOPE", 0D, "A|1|1|1|1|0|20|0.2")
            ' A line without code or barcode and an allowance below the line discount: one merged warning.
            StageOrder(db, 3, "SHOP1", "PO3", "SUP1", 0D, "||1|1|1|0.3|20|0.2")
            Dim manager As New DTSPOManager()
            ' The manager returns False because one delivery failed, even though the others were
            ' processed.
            Assert.False(manager.TransferInPurchaseOrder())

            ' The duplicate and the failed delivery add no rows. PO3 is imported despite its
            ' warnings.
            Assert.Equal({"PO1", "PO3"}, db.Rows("select DocumentNumber from FCPurchaseOrder order by 1").Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            ' Allowance 0 minus line discount 0.3 would be negative. The document discount is
            ' instead the line discount total, 0.3.
            Assert.Equal(0.3D, Dec(db.Scalar("select DocumentDiscount from FCPurchaseOrder where DocumentNumber = 'PO3'")))
            ' The line without code or barcode gets no stock item, so its FCStockItemID is 0.
            Assert.Equal(0L, db.Scalar("select FCStockItemID from FCPurchaseOrderLine"))
            Assert.Equal("Supplier Code is not found on Connect database!", manager.Errors.Single().Message)
            ' The duplicate's staging rows are removed while the failed PO2 stays staged for a
            ' retry.
            Assert.Equal("PO2", db.Scalar("select group_concat(OrderReturnNumber) from DTSPurchaseOrder"))
            Assert.Equal(2, manager.Warnings.Count)
            Assert.Equal("Delivery has been already imported", manager.Warnings(0).Message)
            ' Warnings for one delivery are joined with CRLF into a single message, one warning
            ' per part.
            Dim merged() As String = manager.Warnings(1).Message.Split({vbCrLf}, StringSplitOptions.None)
            Assert.Equal(2, merged.Length)
            Assert.StartsWith("Line: 1 - Both BarCode and ItemCode are empty", merged(0))
            Assert.StartsWith("Total Allowance value on Delivery Header: [0]", merged(1))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseOrders_HendersonTechMapsTaxCodesAndForeignPricesAreRounded()
        ' The two partner settings passed here switch on foreign-price conversion and the tax-code
        ' mapping that the assertions check.
        Using db As New ShopDatabase(Obtaza.Connect.ACSFranchisePartners.VALVIDOR, Obtaza.Connect.ACSRetailPartners.HendersonTech)
            AddSuppliers(db)
            ' RCIntegrationCode 1 is what maps a staged tax code of 1 to the 20 % rate.
            db.Exec("insert into FCTaxRate (CompanyID, TaxCode, TaxRate, RCIntegrationCode) values (1, 'S', 20, 1)")
            StageOrder(db, 1, "SHOP1", "F1", "EUR1", 0D, "A|1|1.2345|10|12.345|0|20|2.47")
            ' For this partner the tax-rate field holds a tax code. Code 1 maps to 20 %, so tax is
            ' 10 x 20 % = 2 and the staged 9 is not used.
            StageOrder(db, 2, "SHOP1", "H1", "SUP1", 0D, "B|2|1|10|10|0|1|9")
            ' Tax code 5 has no mapping row. The whole delivery is rejected with an error naming
            ' the code as '05'.
            StageOrder(db, 3, "SHOP1", "H5", "SUP1", 0D, "C|3|1|10|10|0|5|9")
            Dim manager As New DTSPOManager()
            Assert.False(manager.TransferInPurchaseOrder())

            ' Foreign: 1.2345 x 1.2 = 1.4814 rounds to 1.48, net 1.48 x 10, no tax.
            Dim f As DataRow = db.Rows("select l.ItemUnitPrice, l.LineNetValue, l.LineTaxValue, h.TotalNetValue from FCPurchaseOrderLine l join FCPurchaseOrder h using (FCPurchaseOrderID) where h.DocumentNumber = 'F1'")(0)
            ' ItemArray follows the select's column order: unit price, line net, line tax, header
            ' net.
            Assert.Equal({1.48D, 14.8D, 0D, 14.8D}, f.ItemArray.Select(AddressOf Dec))
            ' Henderson Tech: code 1 maps to 20 %, tax from the net.
            Dim h As DataRow = db.Rows("select l.TaxRate, l.LineTaxValue from FCPurchaseOrderLine l join FCPurchaseOrder h using (FCPurchaseOrderID) where h.DocumentNumber = 'H1'")(0)
            Assert.Equal({20D, 2D}, h.ItemArray.Select(AddressOf Dec))
            Assert.Equal("Henderson Tech Tax Code 05 is not on RETAIL Mapping Table", manager.Errors.Single().Message)
            ' The rejected delivery leaves no header. Its new item C is not created either, so the
            ' stock-item work is undone with it.
            Assert.Equal(0L, db.Scalar("select count(*) from FCPurchaseOrder where DocumentNumber = 'H5'"))
            Assert.Equal(0L, db.Scalar("select count(*) from FCStockItem2 where ItemCode = 'C'"))
            Assert.Equal("H5", db.Scalar("select group_concat(OrderReturnNumber) from DTSPurchaseOrder"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportPurchaseInvoices_WritesInvoiceAndSkipsWholesalerInvoices()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' " INV1 " is padded to check trimming. Surcharge 0.5 and quantity 20 give a net of 20
            ' and tax of 20 x 0.2 = 4.
            StageInvoice(db, 1, " INV1 ", "SUP1", 0.5D, 0D, 20D, 0, 0D)
            ' WHOLE has an EDI supplier code, and the assertions show its invoice is skipped
            ' rather than imported.
            StageInvoice(db, 2, "W1", "WHOLE", 0D, 0D, 5D, 0, 0D)
            ' This row belongs to another shop and should be left staged.
            db.Exec("insert into DTSInvoiceCredit (ShopCode, Message, Direction, DocumentNumber, SupplierReference) values ('SHOP2', 0, 0, 'X1', 'SUP1')")
            Component.ImportPurchaseInvoices()

            ' The run ends with a warnings summary, not the success message, so some warning is
            ' raised in this run.
            Assert.Equal("The Purchase Invoices import completed with warnings. Please review the messages that follow.", LastShown())
            Dim h As DataRow = db.Rows("select * from FCInvoiceCredit").Cast(Of DataRow).Single()
            Assert.Equal("INV1", h("DocumentNumber"))
            Assert.Equal("S01", h("MELREZAShopCode"))
            Assert.Equal(20D, Dec(h("TotalNetValue")))
            Assert.Equal(4D, Dec(h("TotalTaxValue")))
            Dim l As DataRow = db.Rows("select * from FCInvoiceCreditLine").Cast(Of DataRow).Single()
            ' The line's nominal code comes from the account matched by department '10' and
            ' sub-department '01'.
            Assert.Equal("5000", l("NominalCode"))
            Assert.Equal(20D, Dec(l("LineQuantity")))
            ' A surcharge puts the document on custom analysis.
            Assert.True(CBool(h("UseCustomAnalysis")))
            ' The 0.5 surcharge becomes the adjustment value on the analysis row for nominal 5000.
            Assert.Equal(0.5D, Dec(db.Scalar("select AdjustmentValue from FCInvoiceCreditAnalysis where NominalCode = '5000'")))
            Assert.Equal("501234567890", db.Scalar("select BarCode from FCStockItem2"))
            ' The wholesaler's invoice leaves staging too; the other shop's stays.
            Assert.Equal("X1", db.Scalar("select group_concat(DocumentNumber) from DTSInvoiceCredit"))
        End Using
    End Sub

    <Fact>
    Public Sub PurchaseInvoices_BrasaRiaFreeOfChargeLineAndAllowanceReset()
        Using db As New ShopDatabase(Obtaza.Connect.ACSFranchisePartners.VALVIDOR, Obtaza.Connect.ACSRetailPartners.BrasaRia)
            AddSuppliers(db)
            ' 10 delivered, 2.50 of them free; an allowance (0) below the line discount (1).
            StageInvoice(db, 1, "INV1", "SUP1", 0D, 0D, 10D, 250, 1D)
            Dim manager As New DTSPLInvManager()
            ' A warning alone does not fail the transfer, so the call returns True.
            Assert.True(manager.TransferInInvoiceCredit())

            Dim lines = db.Rows("select LineQuantity, LineDiscountPercent, LineDiscountValue, LineTaxValue from FCInvoiceCreditLine order by FCInvoiceCreditLineID")
            Assert.Equal(2, lines.Count)
            Assert.Equal(7.5D, Dec(lines(0)("LineQuantity")))
            Assert.Equal({2.5D, 100D, 2.5D, 0D}, lines(1).ItemArray.Select(AddressOf Dec))
            Dim h As DataRow = db.Rows("select * from FCInvoiceCredit")(0)
            ' Allowance 0 is below the line discount of 1, so the document discount is set to the
            ' line total, 1.
            Assert.Equal(1D, Dec(h("DocumentDiscount")))
            Assert.Equal(1D, Dec(h("TotalLineDiscountValue")))
            Assert.StartsWith("Total Allowance value on Invoice Header: [0] is less than the total line discount value: [1]", manager.Warnings.Single().Message)
        End Using
    End Sub

    <Fact>
    Public Sub ImportPriceHistoryDetails_WritesHistoryLinksAndAddsStockItems()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' OLD already has the shortened form of BEANS' barcode. The line's 13-character
            ' barcode should match it and rename the item to BEANS.
            db.Exec("insert into FCStockItem2 (CompanyID, ItemCode, FCSupplierCode, BarCode, SourceID) values (1, 'OLD', 'SUP1', '501234567890', 0)")
            db.Exec("insert into DTSPurchasePriceHistory values (1, 'SHOP1', 'SUP1', '2026-12-06 09:30:00', 1, 'Price file')")
            ' JAM has no barcode and department '20'/'02', for which no nominal account exists. It
            ' must be created as a new item.
            db.Exec("insert into DTSPurchasePriceHistoryLine (PurchasePriceHistoryID, SupplierReference, ItemBarcode1, ItemCode, ItemDescription, Department, SubDepartment, ItemCost, ItemPrice, LineNumber, PromoStartDate) " &
                    "values (1, 'SUP1', '5012345678900', 'BEANS', 'Baked Beans', '10', '01', 0.95, 1.49, 1, '2026-12-10'), (1, 'SUP1', '', 'JAM', 'Jam', '20', '02', 1.2, 2.25, 2, null)")
            Component.ImportPriceHistoryDetails()

            Assert.Equal("The Price History Details import completed successfully.", LastShown())
            Assert.Equal("SUP1", db.Scalar("select FCSupplierCode from FCStockItemPriceHistory"))
            Dim lines = db.Rows("select l.ItemPrice, l.PromotionStartDate, s.ItemCode, s.SourceID, s.FCNominalAccountID from FCStockItemPriceHistoryLine l join FCStockItem2 s using (FCStockItemID) order by l.LineNumber")
            Assert.Equal(2, lines.Count)
            ' Found by barcode; takes the line's item code.
            Assert.Equal("BEANS", lines(0)("ItemCode"))
            Assert.Equal(New Date(2026, 12, 10), CDate(lines(0)("PromotionStartDate")))
            Assert.Equal(2.25D, Dec(lines(1)("ItemPrice")))
            Assert.Equal(5L, lines(1)("SourceID"))
            ' AddSuppliers only created an account for department '10', so an account with
            ' department '20' can only have been added by the import.
            Assert.Equal("20", db.Scalar("select IntegrationDepartment from FCNominalAccount where FCNominalAccountID = @p0", lines(1)("FCNominalAccountID")))
            ' Only JAM is new; BEANS reused OLD, so there is a single confirmation.
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItemConfirmation"))
            ' Both staging tables must be empty, so the header and its lines are all deleted after
            ' a clean import.
            Assert.Equal(0L, db.Scalar("select count(*) from DTSPurchasePriceHistory") + db.Scalar("select count(*) from DTSPurchasePriceHistoryLine"))
        End Using
    End Sub

    <Fact>
    Public Sub PriceHistory_FileWithBadLineIsRemovedAndStaysStaged()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' Three files: 'bad' has a line with an unknown supplier, 'good' is valid, and 'blank'
            ' has a line with no item code and no barcodes.
            db.Exec("insert into DTSPurchasePriceHistory values (1, 'SHOP1', 'SUP1', '2026-12-06', 1, 'bad'), (2, 'SHOP1', 'SUP1', '2026-12-07', 1, 'good'), (3, 'SHOP1', 'SUP1', '2026-12-08', 1, 'blank')")
            db.Exec("insert into DTSPurchasePriceHistoryLine (PurchasePriceHistoryID, SupplierReference, ItemCode, LineNumber) values (1, 'SUP1', 'A', 1), (1, 'NOPE', 'B', 2), (2, 'SUP1', 'C', 1), (3, 'SUP1', '', 1)")
            Dim manager As New DTSPriceHistoryManager()
            ' Any rejected file makes the transfer return False.
            Assert.False(manager.TransferInHistory())

            Assert.Equal("good", db.Scalar("select group_concat(FileTypeDescription) from FCStockItemPriceHistory"))
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItemPriceHistoryLine"))
            ' Rejected files stay staged whole, so files 1 and 3 remain while file 2 is gone.
            Assert.Equal("1,3", db.Scalar("select group_concat(PurchasePriceHistoryID) from DTSPurchasePriceHistory"))
            Assert.Equal(2, manager.Errors.Count)
            Assert.Equal("Supplier Code [NOPE] is not found on Connect database!", manager.Errors(0).Message)
            Assert.Contains("All Barcodes and the Item code are blank", manager.Errors(1).Message)
        End Using
    End Sub

    <Fact>
    Public Sub ImportSuppliers_CreatesAndUpdatesThisShopsAccounts()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' The company's EDI supplier code and a matching FCEDISupplier row are set up before
            ' the import runs.
            db.Exec("update Company set EDIBWGSupplierCode = 'VALV'")
            db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode) values (1, 'VALV')")
            ' A session is opened on the database file the test folder holds before suppliers are
            ' imported.
            Component.OpenSession(IO.Path.Combine(db.Folder, "shop.db"))
            ' SHOP1 sends a padded new account DAIRY and an update to the existing SUP1 with a
            ' blank name. SHOP2's account should be ignored.
            db.Exec("insert into DTSTraderAccount (ShopCode, Ledger, AccountReference, VALVIDORAccountNumber, AccountName, AddressLine1, AddressLine2, AddressLine3, AddressLine4, ContactName, TelephoneNo, MailAddress) values " &
                    "('SHOP1', 0, 'DAIRY ', 'V77', 'Dairy Direct', '1 Milk Lane', '', '', '', 'Ann', '0123', 'ann@x.test'), " &
                    "('SHOP1', 0, 'SUP1', 'a#7788', '', '', '', '', '', '', '', ''), ('SHOP2', 0, 'OTHER', '', 'Other', '', '', '', '', '', '', '')")
            Component.ImportSuppliers()

            Assert.Equal("The Suppliers import completed successfully.", LastShown())
            Dim d As DataRow = db.Rows("select * from FCSupplier where FCSupplierCode = 'DAIRY'")(0)
            ' The short name is the first eight characters of "Dairy Direct", and the reference is
            ' trimmed to DAIRY.
            Assert.Equal({"Dairy Direct", "Dairy Di", "V77", "1 Milk Lane", "ann@x.test"}, {d("SupplierName"), d("SupplierShortName"), d("VALVIDORSupplierCode"), d("AddressLine1"), d("ContactEmail")})
            Dim s As DataRow = db.Rows("select * from FCSupplier where FCSupplierCode = 'SUP1'")(0)
            ' A blank name becomes "UNKNOWN" and the account number 'a#7788' is stored as '7788'.
            ' The delivery party code seeded earlier is kept.
            Assert.Equal({"UNKNOWN", "7788", "5000000000001"}, {s("SupplierName"), s("ConsolidatedSupplierCode"), s("VALVIDORDeliveryPartyCode")})
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplier where FCSupplierCode = 'OTHER'"))
            Assert.Equal("OTHER", db.Scalar("select group_concat(AccountReference) from DTSTraderAccount"))
            ' With SHOP1's rows already consumed, a second import has nothing to transfer and
            ' throws.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(New Action(AddressOf Component.ImportSuppliers))
            Assert.Contains("There are no New Suppliers to be transferred!", ex.Message)
        End Using
    End Sub

    Private Shared Function DeliveryXml(ByVal client As String, ByVal number As String, ByVal lineTotal As String) As String()
        Return {"<?xml version=""1.0""?>", "<Invoice><InvoiceHead>",
            "<Supplier><Party>5000000000001</Party></Supplier><InvoiceTo><Party>" & client & "</Party></InvoiceTo>",
            "<InvoiceDate>03/12/2026</InvoiceDate><InvoiceReferences><SuppliersInvoiceNumber>" & number & "</SuppliersInvoiceNumber><ContractOrderReference>ORD7</ContractOrderReference></InvoiceReferences>",
            "<Delivery><PreferredDate>04/12/2026</PreferredDate></Delivery></InvoiceHead>",
            "<InvoiceLine><LineNumber>1</LineNumber><Product><SuppliersProductCode>MILK</SuppliersProductCode><TradedUnitCode>05000000000128</TradedUnitCode><ConsumerUnitCode/><Description>Milk</Description></Product>",
            "<Quantity><Amount>6</Amount></Quantity><Price><Units>1</Units><UnitPrice>1.10</UnitPrice></Price><LineTax><TaxRate>0</TaxRate><TaxValue>0</TaxValue></LineTax><LineTotal>6.60</LineTotal></InvoiceLine>",
            "<InvoiceLine><LineNumber>2</LineNumber><Product><SuppliersProductCode>CRISPS</SuppliersProductCode><TradedUnitCode/><ConsumerUnitCode/><Description>Crisps</Description></Product>",
            "<Quantity><Amount>-2</Amount></Quantity><Price><Units>1</Units><UnitPrice>1.50</UnitPrice></Price><LineTax><TaxRate>20</TaxRate><TaxValue>-0.60</TaxValue></LineTax><LineTotal>-3.00</LineTotal></InvoiceLine>",
            "<AmountDiscount><Amount>0.50</Amount></AmountDiscount>",
            "<InvoiceTotal><NumberOfLines>2</NumberOfLines><LineValueTotal>" & lineTotal & "</LineValueTotal><TaxTotal>-0.60</TaxTotal></InvoiceTotal></Invoice>"}
    End Function

    <Fact>
    Public Sub ImportVALVIDORDeliveryFile_SplitsDeliveryAndReturn()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            ' 'c100alt' is accepted as the client code here, whereas 'C999' is rejected in the
            ' next test.
            Component.ImportVALVIDORDeliveryFile({db.WriteFile("DEL1.xml", DeliveryXml("c100alt", "VD1", "3.60"))})

            Assert.Equal("The VALVIDOR Deliveries import completed successfully.", LastShown())
            ' Ordering by document type puts the delivery (positive line) first and the return
            ' (negative line) second.
            Dim orders = db.Rows("select FCDocumentTypeID, DocumentNumber, FCSupplierCode, TotalNetValue, TotalTaxValue, DocumentDiscount, DocumentDate, SysNotes from FCPurchaseOrder order by FCDocumentTypeID")
            Assert.Equal(2, orders.Count)
            Assert.Equal({"VD1", "SUP1", "DEL1.xml"}, {orders(0)("DocumentNumber"), orders(0)("FCSupplierCode"), orders(1)("SysNotes")})
            Assert.Equal(New Date(2026, 12, 3), CDate(orders(0)("DocumentDate")))
            ' The 0.50 amount discount is stored on the delivery as -0.5.
            Assert.Equal({6.6D, 0D, -0.5D}, {Dec(orders(0)("TotalNetValue")), Dec(orders(0)("TotalTaxValue")), Dec(orders(0)("DocumentDiscount"))})
            Assert.Equal({-3D, -0.6D}, {Dec(orders(1)("TotalNetValue")), Dec(orders(1)("TotalTaxValue"))})
            ' The return line keeps the negative quantity from the file.
            Assert.Equal(-2D, Dec(db.Scalar("select LineQuantity from FCPurchaseOrderLine where ItemCode = 'CRISPS'")))
            ' EAN loses check digit and leading zero; new items are delivery items (8).
            Assert.Equal("500000000012", db.Scalar("select BarCode from FCStockItem2 where SupplierItemCode = 'MILK'"))
            Assert.Equal(8L, db.Scalar("select min(SourceID) from FCStockItem2"))
            ' Each new item's confirmation points at the saved line.
            Assert.Equal(0L, db.Scalar("select count(*) from FCStockItemConfirmation c left join FCPurchaseOrderLine l on l.FCPurchaseOrderLineID = c.FCDocumentLineID where l.FCStockItemID is not c.FCStockItemID"))
            ' This guards against the previous check passing with no confirmations at all.
            Assert.NotEqual(0L, db.Scalar("select count(*) from FCStockItemConfirmation"))
        End Using
    End Sub

    <Fact>
    Public Sub VALVIDORDelivery_RejectsWrongClientSameFileNameAndTotalsMismatch()
        Using db As New ShopDatabase()
            AddSuppliers(db)
            Dim good As String = db.WriteFile("DEL1.xml", DeliveryXml("C100", "VD1", "3.60"))
            ' DEL1 is imported once first so the manager below sees its file name and its invoice
            ' number as already known.
            Component.ImportVALVIDORDeliveryFile({good})
            Dim manager As New VALVIDORDeliveryFileImportManager()
            ' Four files: DEL1 again, a wrong client, a stated total of 4.20 against a calculated
            ' 3.60, and a new file name reusing invoice VD1.
            manager.ImportFiles({good, db.WriteFile("DEL2.xml", DeliveryXml("C999", "VD2", "3.60")),
                                 db.WriteFile("DEL3.xml", DeliveryXml("C100", "VD3", "4.20")), db.WriteFile("DEL4.xml", DeliveryXml("C100", "VD1", "3.60"))})

            ' File-level errors carry the file name as DocumentNumber, while the totals check
            ' carries the invoice number.
            Dim errors = manager.Errors.Select(Function(e) e.DocumentNumber & ": " & e.Message.Trim()).ToArray()
            Assert.Equal(3, errors.Length)
            Assert.Equal("DEL1.xml: A file with the same name was already imported!", errors(0))
            Assert.Equal("DEL2.xml: Client code in file: 'C999' do not match with current company client code: C100!", errors(1))
            Assert.Equal("VD3: Total Net Value mismatch, XML file: 4.20 - Calculated: 3.60", errors(2))
            ' A known invoice number in a new file only warns.
            Assert.Equal("Delivery has been already imported", manager.Warnings.Single().Message)
            ' DEL4 is saved despite its duplicate-invoice warning, so only DEL1 and DEL4 appear.
            Assert.Equal("DEL1.xml,DEL4.xml", db.Scalar("select group_concat(distinct SysNotes) from FCPurchaseOrder"))
            ' Each saved file gives a delivery and a return with one line each: 2 files x 2 lines
            ' = 4.
            Assert.Equal(4L, db.Scalar("select count(*) from FCPurchaseOrderLine"))
        End Using
    End Sub

End Class
