Imports System.IO
Imports Partner = Obtaza.Connect.ACSFranchisePartners
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>Wholesaler invoice files (VALVIDOR, Belritix, NISA, Musgraves) and Belritix warehouse invoices.</summary>
Public Class WholesalerImportTests

    ''' <summary>
    ''' The exact text LastShown must return after a clean import; the VALVIDOR import instead ends
    ''' with a message mentioning warnings.
    ''' </summary>
    Private Const Imported As String = "The file was imported successfully."
    ''' <summary>
    ''' Passed as the file date to every import call.
    ''' </summary>
    Private Shared ReadOnly FileDate As New Date(2025, 3, 5)
    ''' <summary>
    ''' The columns that identify a saved document; Table(db, Docs) gives one
    ''' "number|type|supplier|delivery|net|tax" row per FCInvoiceCredit row.
    ''' </summary>
    Private Const Docs As String = "select DocumentNumber, FCDocumentTypeID, FCSupplierCode, DeliveryDocumentNumber, TotalNetValue, TotalTaxValue from FCInvoiceCredit"

    ''' <summary>
    ''' The first five VALVIDOR fields (client C100, supplier S001, name, week, source EDI) plus a
    ''' trailing comma, so each row appends its fields from Type onward.
    ''' </summary>
    Private Const Coke As String = "C100,S001,Coke,202510,EDI,"
    ''' <summary>
    ''' Thirty-one column names. Some rows in these tests stop after DiscountPercent, leaving out
    ''' the department and category fields, and the credit test appends a 32nd column.
    ''' </summary>
    Private Const VHeader As String = "ClientCode,SupplierCode,SupplierName,WeekNumber,Source,Type,TransactionNumber,TransactionDate,DocketNumber,DocketDate,TotalGoods,TotalTax,TotalAllowance,TotalDRS," &
        "LineNumber,Barcode,ProductCode,UnitCode,Description,Quantity,CaseQuantity,UnitPrice,NetPrice,VATRate,VATAmount,DiscountAmount,DiscountPercent,DeptCode,DeptDesc,Catcode,CatDesc"

    ''' <summary>
    ''' Must run before any import. It maps VALVIDOR codes S001, S002, NIS01 and M100 to COCA,
    ''' BREAD, NISA and MUSG, and gives BWH a blank code. MUSG's COL_COUNT=28 matches the 28 fields
    ''' that MRow builds. The 20% rate (T1) and 0% rate (T0) are the codes the tests expect on taxed
    ''' and DRS lines.
    ''' </summary>
    Private Shared Sub Setup(ByVal db As ShopDatabase)
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode) values " &
                "(1, 'COCA', 'Coke', 'COCA', 'S001'), (1, 'BREAD', 'Baker', 'BREAD', 'S002'), (1, 'NISA', 'Nisa', 'NISA', 'NIS01'), (1, 'MUSG', 'Musgrave', 'MUSG', 'M100'), (1, 'BWH', 'Depot', 'BWH', '')")
        db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression) values (1, 'VALV', ''), (1, 'BELR', ''), (1, 'NISA', ''), (1, 'MUSG', 'COL_COUNT=28')")
        db.Exec("insert into FCTaxRate (CompanyID, TaxCode, TaxRate) values (1, 'T0', 0), (1, 'T5', 5), (1, 'T1', 20)")
    End Sub

    ''' <summary>
    ''' Looks up the stored EDI supplier record by its code; Manager builds an import manager from
    ''' that record.
    ''' </summary>
    Private Shared Function Edi(ByVal code As String) As EDISupplier
        Return EDISuppliers.Fetch(code)
    End Function

    Private Shared Function Manager(ByVal code As String) As SupplierInvoiceManagerBase
        Return Component.CreateImportManager(Edi(code))
    End Function

    ''' <summary>
    ''' Reads the newest entry of MyMessageBox.Shown, so at least one message must have been shown
    ''' before it is called.
    ''' </summary>
    Private Shared Function LastShown() As String
        Return MyMessageBox.Shown(MyMessageBox.Shown.Count - 1)
    End Function

    ''' <summary>
    ''' Enumerable.Cast throws if any item of Errors or Warnings is not a DTSException, so each
    ''' entry is expected to be one (or a subclass, such as the warning type read in the Musgraves
    ''' test).
    ''' </summary>
    Private Shared Function Messages(ByVal list As IEnumerable) As String()
        Return list.Cast(Of DTSException)().Select(Function(e) e.Message).ToArray()
    End Function

    ''' <summary>The rows of a query, each as its values joined by "|".</summary>
    Private Shared Function Table(ByVal db As ShopDatabase, ByVal sql As String) As String()
        ' Values come in column order and rows in query order. Callers compare whole arrays, so a
        ' missing, extra or reordered row fails the assertion.
        Return db.Rows(sql).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) CStr(v)))).ToArray()
    End Function

    ''' <summary>
    ''' Checks the count first, then that each expected text is a substring of the error at the same
    ''' position. The expected texts must therefore follow the order in which the manager recorded
    ''' the errors, and a file with one good row lists no text for it.
    ''' </summary>
    Private Shared Sub ExpectErrors(ByVal m As SupplierInvoiceManagerBase, ByVal ParamArray texts() As String)
        Dim errors = Messages(m.Errors)
        Assert.Equal(texts.Length, errors.Length)
        For i As Integer = 0 To texts.Length - 1
            Assert.Contains(texts(i), errors(i))
        Next
    End Sub

    ''' <summary>
    ''' ThrowsAny accepts Exception or any subclass; only the message is returned, for substring
    ''' checks.
    ''' </summary>
    Private Shared Function Fails(ByVal run As Action) As String
        Return Assert.ThrowsAny(Of Exception)(run).Message
    End Function

    ''' <summary>A Musgraves row of 28 fields from "index=value" pairs.</summary>
    Private Shared Function MRow(ByVal ParamArray pairs() As String) As String
        ' Indexes 0 to 27 give the 28 fields. The value is everything after the first "=", and
        ' unset fields become empty, so MRow("0=H", "27=380") yields "H", 26 empty fields and
        ' "380". An index outside 0..27, or one that is not a number, throws.
        Dim f(27) As String
        For Each p As String In pairs
            f(CInt(p.Split("="c)(0))) = p.Substring(p.IndexOf("="c) + 1)
        Next
        Return String.Join(",", f.Select(Function(s) If(s, String.Empty)))
    End Function

    <Fact>
    Public Sub ValvidorFile_ImportsThisShopsEdiDocumentsAndArchivesTheFile()
        ' Each test opens its own ShopDatabase for a partner and disposes it at the end, so no
        ' data carries between tests.
        Using db As New ShopDatabase(Partner.VALVIDOR)
            Setup(db)
            ' Only rows 1–3 should import. Rows 1–2 (shop C100, lowercase inv1001) make INV1001.
            ' Row 3 uses the alternative account c100alt. Row 4 belongs to shop C200, and row 5's
            ' source is Fax.
            Dim file = db.WriteFile("valvidor.csv", VHeader,
                Coke & "Invoice,inv1001,03/03/2025,DK1,,22.30,4.20,1.00,0.30,1,,CC330,5449000000439,Cola,24,24,0.50,12.00,20,2.40,0,0,10,Soft,01,Cola",
                Coke & "Invoice,inv1001,03/03/2025,DK1,,22.30,4.20,1.00,0.30,2,,FA500,,Fanta,12,12,0.75,9.00,20,1.80,0,10,10,Soft,02,Orange",
                "c100alt,S002,Baker,202510,EDI,Credit Note,CRN2001,04/03/2025,DK2,,-6.00,-0.30,0,0,1,,PB800,,Bread,-4,1,1.50,-6.00,5,-0.30,0,0,20,Bakery,01,Bread",
                "C200,S001,Coke,202510,EDI,Invoice,INV9,03/03/2025,DK9,,12,2.4,0,0,1,,CC330,,Cola,24,24,0.5,12,20,2.4,0,0",
                "C100,S002,Baker,202510,Fax,Invoice,INV1003,05/03/2025,DK3,,3,0.15,0,0,1,,PB800,,Bread,2,1,1.5,3,5,0.15,0,0")

            ' A non-null result marks success; the message still carries warnings rather than the
            ' plain Imported text.
            Assert.NotNull(Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("VALV")))

            Assert.Contains("warnings", LastShown())
            ' One batch row whose net is the sum of its documents: INV1001's 22.30 plus CRN2001's
            ' -6.00 gives 16.3.
            Assert.Equal({"VALV|16.3"}, Table(db, "select FCEDISupplierCode, TotalNetValue from FCSupplierInvoice"))
            ' This shop's (main or alternative account) EDI rows only.
            Assert.Equal({"INV1001|1|COCA|1|0", "CRN2001|2|BREAD|0|0"}, Table(db, "select DocumentNumber, FCDocumentTypeID, FCSupplierCode, TotalLineDiscountValue, DocumentDiscount from FCInvoiceCredit"))
            ' The DRS line first; 9.00 net at 10% grosses up to 10.00 with 1.00 discount.
            Assert.Equal({"DRS|0.3|0|0|T0", "CC330|12|0|2.4|T1", "FA500|10|1|1.8|T1"},
                         Table(db, "select ItemCode, LineNetValue, LineDiscountValue, LineTaxValue, TaxCode from FCInvoiceCreditLine where FCInvoiceCreditID = 1 order by FCInvoiceCreditLineID"))
            ' The 13-digit barcode 5449000000439 is stored without its last digit, as
            ' 544900000043.
            Assert.Equal("544900000043", db.Scalar("select BarCode from FCStockItem2 where SupplierItemCode = 'CC330'"))
            ' A successful import moves the file into the archive subfolder and leaves nothing at
            ' the original path.
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "valvidor.csv")))
            Assert.False(IO.File.Exists(file))

            ' A later credit refers to the invoice by its number as the supplier wrote it.
            Dim credit = db.WriteFile("credit.csv", VHeader & ",ReferencedTransactionNumber",
                Coke & "Credit Note,CRN1002,06/03/2025,DK4,,-12,-2.4,0,0,1,,CC330,,Cola,-24,24,0.5,-12,20,-2.4,0,0,10,Soft,01,Cola, inv1001 ")
            ' The ReferencedTransactionNumber " inv1001 " is padded and lowercase, yet it still
            ' links to INV1001, which has ID 1.
            Assert.True(Manager("VALV").ImportFile(credit, "F2", FileDate))
            ' Only CRN1002 gets a reference; the documents from the first file keep 0.
            Assert.Equal({"INV1001|0", "CRN2001|0", "CRN1002|1"}, Table(db, "select DocumentNumber, ReferencedInvoiceCreditID from FCInvoiceCredit"))
        End Using
    End Sub

    <Fact>
    Public Sub ValvidorFile_RowErrorsAreAllReportedAndRollBackTheWholeFile()
        ' Each row after INV1 breaks one rule: an unknown supplier, a barcode in exponent form, a
        ' negative invoice, a positive credit note, and an unknown transaction type.
        Using db As New ShopDatabase(Partner.VALVIDOR)
            Setup(db)
            Dim file = db.WriteFile("bad.csv", VHeader,
                Coke & "Invoice,INV1,03/03/2025,DK1,,12,2.4,0,0,1,,CC330,,Cola,24,24,0.5,12,20,2.4,0,0",
                "C100,S999,Unknown,202510,EDI,Invoice,INV2,03/03/2025,DK2,,1,0,0,0,1,,X1,,Thing,1,1,1,1,0,0,0,0",
                Coke & "Invoice,INV3,03/03/2025,DK3,,5,1,0,0,1,5.449E+12,CC330,,Cola,1,1,5,5,20,1,0,0",
                Coke & "Invoice,INV4,03/03/2025,DK4,,-5,-1,0,0,1,,CC330,,Cola,-1,1,5,-5,20,-1,0,0",
                Coke & "Credit Note,CRN5,03/03/2025,DK5,,5,1,0,0,1,,CC330,,Cola,1,1,5,5,20,1,0,0",
                Coke & "Proforma,INV6,03/03/2025,DK6,,5,1,0,0,1,,CC330,,Cola,1,1,5,5,20,1,0,0")
            Dim m = Manager("VALV")

            ' Row errors make ImportFile return False rather than throw.
            Assert.False(m.ImportFile(file, "F1", FileDate))

            ' Five texts for the five bad rows, in file order; the valid INV1 adds none.
            ExpectErrors(m, "'S999'", "Invalid Barcode: 5.449E+12", "negative for an Invoice", "positive for a Credit note", "Unknown Transaction Type: Proforma")
            ' The sum of four counts is zero: even the valid INV1 and its new stock item are not
            ' kept.
            Assert.Equal(0L, db.Scalar("select (select count(*) from FCSupplierInvoice) + (select count(*) from FCInvoiceCredit) + (select count(*) from FCInvoiceCreditLine) + (select count(*) from FCStockItem2)"))
            ' A failed import leaves the file where it was instead of archiving it.
            Assert.True(IO.File.Exists(file))

            ' A file with nothing for this shop fails as a whole.
            Dim other = db.WriteFile("other.csv", VHeader, "C200,S001,Coke,202510,EDI,Invoice,INV9,03/03/2025,DK9,,12,2.4,0,0,1,,CC330,,Cola,24,24,0.5,12,20,2.4,0,0")
            ' A file with no rows for this shop throws instead of returning False.
            Assert.Contains("does not contain any electronic invoice for the current shop", Fails(Sub() m.ImportFile(other, "F2", FileDate)))
        End Using
    End Sub

    <Fact>
    Public Sub ValvidorFile_FindsItemsByCleanedBarcodeMergesWarningsAndFixesHeaderTotals()
        Using db As New ShopDatabase(Partner.VALVIDOR)
            Setup(db)
            ' Under these settings the test expects items that don't match to stay unlinked and
            ' nominal codes to come from FCWholesalerNominalMap.
            db.Exec("update FCParameter set AllowStockItemFromSupplier = 0, InvoiceImportNominalMapSource = 1")
            ' An existing item under another supplier code, whose barcode 544900000099 is the
            ' cleaned form of both barcodes in the file.
            db.Exec("insert into FCStockItem2 (CompanyID, ItemCode, SupplierItemCode, FCSupplierCode, BarCode) values (1, 'COLA', 'OLD', 'COCA', '544900000099')")
            ' The map key is DeptCode/Catcode, so CC330's line (20, 01) maps to nominal 4000.
            db.Exec("insert into FCWholesalerNominalMap (CompanyID, WholesalerReference, AllowancePc, NominalCode) values (1, '20/01', 0, '4000')")
            ' Another shop's row first, so its warning stands before those merged per document.
            Dim file = db.WriteFile("v.csv", VHeader, "C200,S001,Coke,202510,EDI,Invoice,INV9,03/03/2025,DK9,,12,2.4,0,0,1,,CC330,,Cola,24,24,0.5,12,20,2.4,0,0",
                Coke & "Invoice,INV1,03/03/2025,DK1,,30,2.4,0,0,1,05449000000996,CC330,,Cola,24,24,0.5,12,20,2.4,0,0,20,Drinks,01,Cola",
                Coke & "Invoice,INV1,03/03/2025,DK1,,30,2.4,0,0,2,,X1,,Thing one,1,1,5,5,0,0,0,0,10,Misc,01,Other",
                Coke & "Invoice, INV1 ,03/03/2025,DK1,,30,2.4,0,0,3,,X2,,Thing two,1,1,4,4,0,0,0,0,10,Misc,01,Other",
                Coke & "Invoice,INV2,03/03/2025,DK2,,12.30,2.4,0,,1,,CC330,5449000000996,Cola,24,24,0.5,12,20,2.4,0,0,20,Drinks,01,Cola")
            Dim m = Manager("VALV")

            Assert.True(m.ImportFile(file, "F1", FileDate))

            ' 05449000000996 loses a zero and its check digit: the stored item is found and renamed.
            Assert.Equal({"CC330"}, Table(db, "select SupplierItemCode from FCStockItem2"))
            ' Both CC330 lines link to stored item 1 with nominal 4000; X1 and X2 keep item 0 and
            ' no nominal, because 10/01 has no nominal code.
            Assert.Equal({"1|CC330|4000", "0|X1|", "0|X2|", "1|CC330|4000"}, Table(db, "select FCStockItemID, ItemCode, NominalCode from FCInvoiceCreditLine"))
            Dim warnings As String() = Messages(m.Warnings)
            ' Missing items of one document make one warning.
            Dim missing = warnings.Single(Function(w) w.Contains("could not be found"))
            Assert.Contains("X1 / Thing one", missing)
            Assert.Contains("X2 / Thing two", missing)
            ' Unknown group 10/01 is added unmapped and warned about; 20/01 gives its nominal.
            Assert.Contains(warnings, Function(w) w.Contains("Specification [10/01]"))
            ' The unknown key is inserted with AllowancePc -1, after the existing 20/01 row.
            Assert.Equal({"20/01|0", "10/01|-1"}, Table(db, "select WholesalerReference, AllowancePc from FCWholesalerNominalMap"))
            ' INV1's header (30) is 9 off its lines (21): fixed and warned; INV2's 0.30 is kept.
            Assert.Single(warnings, Function(w) w.Contains("Totals Mismatch"))
            ' INV1's header net is replaced by its line sum of 21, while INV2 keeps 12.3 from its
            ' header.
            Assert.Equal({"21", "12.3"}, Table(db, "select TotalNetValue from FCInvoiceCredit"))
        End Using
    End Sub

    ''' <summary>
    ''' The H record holds client C100, batch BX5001, date 250303 (yymmdd) and type I. Each S record
    ''' opens a document: supplier name, delivery DN7001, invoice BI7001, supplier code S001. D
    ''' fields 10–13 are quantity, price in thousandths, net in pence and rate in hundredths. T
    ''' gives the record count and 2700 pence, which matches 1200 + 900 + 600.
    ''' </summary>
    Private Shared ReadOnly BelritixLines As String() = {
        "H,C100,Shop,,,,BX5001,250303,I",
        "S,Coke,250303,DN7001,250303,BI7001,S001",
        "D,5,CC330,5449000000439,Cola,EA,24,,,,24,500,1200,2000,,,,05449000000996,",
        "D,9,FA500,,Fanta,EA,12,,,,12,750,900,2000,,,,05449000131805,",
        "S,Baker,250304,DN7002,250304,BI7002,S002",
        "D,1,PB800,5391520941014,Bread,EA,1,,,,4,1500,600,500,,,,,",
        "T,3,2700"}

    <Fact>
    Public Sub BelritixFile_ImportsOneDocumentPerSupplierRecord()
        Using db As New ShopDatabase(Partner.BelritixWarehouse)
            Setup(db)
            Dim file = db.WriteFile("belritix.csv", BelritixLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "ignored", FileDate, Edi("BELR")))

            Assert.Equal(Imported, LastShown())
            ' Batch number and date from the H record.
            Assert.Equal({"BX5001|2025-03-03|27"}, Table(db, "select DocumentNumber, date(DocumentDate), TotalNetValue from FCSupplierInvoice"))
            ' COCA's 21 is 12.00 + 9.00 with 20% tax, giving 4.2. BREAD's 6.00 at 5% gives 0.3.
            Assert.Equal({"BI7001|1|COCA|DN7001|21|4.2", "BI7002|1|BREAD|DN7002|6|0.3"}, Table(db, Docs))
            ' Price in thousandths, net in pence, rate in hundredths; lines renumbered 1..n.
            Assert.Equal({"2|0.75|9|20|1.8|T1"}, Table(db, "select LineNumber, ItemUnitPrice, LineNetValue, TaxRate, LineTaxValue, TaxCode from FCInvoiceCreditLine where ItemCode = 'FA500'"))
            ' New items belong to their document's supplier.
            Assert.Equal({"BREAD", "COCA", "COCA"}, Table(db, "select FCSupplierCode from FCStockItem2 order by 1"))
        End Using
    End Sub

    <Fact>
    Public Sub BelritixFile_RejectsUnknownSuppliersWrongSignsAndAMissingHeader()
        Using db As New ShopDatabase(Partner.BelritixWarehouse)
            Setup(db)
            ' The type C header makes every document a credit. The S999 document fails on its
            ' supplier, and the Coke document fails because its net of 500 is positive.
            Dim file = db.WriteFile("credit.csv",
                "H,C100,Shop,,,,BX5002,250303,C",
                "S,Unknown,250303,DN1,250303,BC1,S999",
                "D,1,X1,,Thing,EA,1,,,,-1,500,-500,0,,,,,",
                "S,Coke,250303,DN2,250303,BC2,S001",
                "D,1,CC330,,Cola,EA,24,,,,1,500,500,2000,,,,05449000000996,")
            Dim m = Manager("BELR")

            Assert.False(m.ImportFile(file, "F1", FileDate))

            ExpectErrors(m, "'S999'", "positive for a Credit note")
            ' Both failures roll back the whole file, so no document or batch is saved.
            Assert.Equal(0L, db.Scalar("select (select count(*) from FCInvoiceCredit) + (select count(*) from FCSupplierInvoice)"))

            ' Dropping the first line makes an S record come first, which throws rather than
            ' returning False.
            Dim noHeader = db.WriteFile("noheader.csv", BelritixLines.Skip(1).ToArray())
            Assert.Contains("expected 'H'", Fails(Sub() Manager("BELR").ImportFile(noHeader, "F2", FileDate)))
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

    ''' <summary>
    ''' The fields run: supplier, IN/CR, H/D, shop, document, date, delivery, barcode, code, name,
    ''' quantity, case size, price, tax code, rate, two discounts, net, tax, gross, department and
    ''' subdepartment. The H record's 99.00 totals are not used.
    ''' </summary>
    Private Shared ReadOnly NisaLines As String() = {
        "NIS01,IN,H,N0001,NV3001,03/03/2025,DL3001,,,,0,0,0,,0,0,0,99.00,99.00,0,,",
        "NIS01,IN,D,N0001,NV3001,03/03/2025,DL3001,05449000000996,CC330,Cola,2,24,6.00,S,20,0,0,12.00,2.40,14.40,DRINKS,SOFT",
        "NIS01,IN,D,N0001,NV3001,03/03/2025,DL3001,,NB100,Bread,6,1,1.50,S,20,1.00,1.20,9.00,1.80,10.80,BAKERY,BREAD",
        "NISA,CR,H,N0001,NC3002,04/03/2025,-1,,,,0,0,0,,0,0,0,0,0,0,,",
        "NISA,CR,D,N0001,NC3002,04/03/2025,-1,5449000000996,CC330,Cola,-1,24,3.00,S,20,0,0,-3.00,-0.60,-3.60,DRINKS,SOFT"}

    <Fact>
    Public Sub NisaFile_ImportsItsHeaderAndDetailRecords()
        Using db As New ShopDatabase(Partner.NISA)
            Setup(db)
            ' Maps shop N0001 to VME01, which each document then carries as VMEShopCode.
            db.Exec("insert into VMEShop values (1, 'N0001', 'VME01')")
            ' F13 reads zero-based field 13 of each detail line, the tax code "S", and stores it
            ' once per line.
            db.Exec("insert into DTSCustomField (Name, IsLineField) values ('F13', 1)")
            ' An item with SourceID 11 whose barcode is the cleaned form of both 05449000000996
            ' and 5449000000996.
            db.Exec("insert into FCStockItem2 (CompanyID, SourceID, BarCode, FCNominalAccountID) values (1, 11, '544900000099', 0)")
            Dim file = db.WriteFile("nisa.csv", NisaLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("NISA")))

            Assert.Equal(Imported, LastShown())
            ' No batch row; totals from the lines, not the H record's 99.
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))
            ' NV3001's net is 12.00 + 9.00 and its tax 2.40 + 1.80. The credit's "NISA" supplier
            ' field also resolves to NISA.
            Assert.Equal({"NV3001|1|NISA|VME01|21|4.2|0.2", "NC3002|2|NISA|VME01|-3|-0.6|0"},
                         Table(db, "select DocumentNumber, FCDocumentTypeID, FCSupplierCode, VMEShopCode, TotalNetValue, TotalTaxValue, TotalLineDiscountValue from FCInvoiceCredit"))
            ' Items found by cleaned barcode (the stored one takes its nominal); a nominal per department.
            Assert.Equal({"1|11|1", "2|11|2"}, Table(db, "select FCStockItemID, SourceID, FCNominalAccountID from FCStockItem2"))
            Assert.Equal({"1", "2", "1"}, Table(db, "select FCStockItemID from FCInvoiceCreditLine"))
            Assert.Equal({"DRINKS|SOFT", "BAKERY|BREAD"}, Table(db, "select IntegrationDepartment, IntegrationSubDepartment from FCNominalAccount"))
            Assert.Equal({"S", "S", "S"}, Table(db, "select Value from DTSCustomFieldValue"))
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "nisa.csv")))

            ' A file whose first line names its 20 columns has detail rows only, each repeating its document's header.
            Dim named = db.WriteFile("named.csv", "Supplier,Type,Line,Shop,Number,Date,Delivery,Barcode,Code,Name,Qty,Case,Price,TaxCode,Rate,NetDisc,GrossDisc,Net,Tax,Gross",
                "NIS01,IN,D,N0001,NV3005,05/03/2025,DL5,,NB100,Bread,2,1,1.55,S,20,0,0,3.10,0.62,3.72,BAKERY,BREAD",
                "NIS01,IN,D,N0001,NV3005,05/03/2025,DL5,,NB200,Rolls,1,1,2.00,S,20,0,0,2.00,0.40,2.40,BAKERY,BREAD",
                "NIS01,CR,D,N0001,NC3006,06/03/2025,-1,,NB100,Bread,-1,1,1.50,S,20,0,0,-1.50,-0.30,-1.80,BAKERY,BREAD")
            Assert.True(Manager("NISA").ImportFile(named, "F2", FileDate))
            ' IDs above 2 leave out the two documents from the first file.
            Assert.Equal({"NV3005|NISA|2|5.1", "NC3006|NISA|1|-1.5"},
                         Table(db, "select c.DocumentNumber, c.FCSupplierCode, count(*), sum(l.LineNetValue) from FCInvoiceCredit c join FCInvoiceCreditLine l using (FCInvoiceCreditID) where c.FCInvoiceCreditID > 2 group by c.FCInvoiceCreditID"))
        End Using
    End Sub

    <Fact>
    Public Sub NisaFile_SkipsDuplicatesAndRollsBackOnlyTheFailingDocument()
        Using db As New ShopDatabase(Partner.NISA)
            Setup(db)
            ' A document stored as lowercase nv3001 is enough to skip the file's NV3001.
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'nv3001')")
            ' NV3003 comes from unknown supplier ZZZ, so only that document fails.
            Dim file = db.WriteFile("nisa.csv", NisaLines.Concat({
                "ZZZ,IN,H,N0001,NV3003,05/03/2025,DL3,,,,0,0,0,,0,0,0,0,0,0,,",
                "ZZZ,IN,D,N0001,NV3003,05/03/2025,DL3,,Z1,Thing,1,1,1,S,0,0,0,1,0,1,MISC,MISC"}).ToArray())

            Dim invoice = Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("NISA"))

            ' NISA returns what it saved even though the import failed.
            Assert.Equal("The file import failed. Please review the errors that follow.", LastShown())
            ' The result holds only NC3002, the one document that was saved.
            Assert.Equal({"NC3002"}, invoice.Documents.Select(Function(d) d.DocumentNumber).ToArray())
            Assert.Equal({"nv3001", "NC3002"}, Table(db, "select DocumentNumber from FCInvoiceCredit order by 1 desc"))
            ' Because the import failed, the file is not archived even though NC3002 was saved.
            Assert.True(IO.File.Exists(file))
        End Using
    End Sub

    ''' <summary>
    ''' H fields: 1 document number, 12 client, 19 supplier, 21 date, 25 delivery, 27 document code
    ''' (380 gives type 1, 381 type 2). L fields: 1 barcode, 2 code, 3 name, 5 price, 6 quantity, 8
    ''' tax rate, 10 net, 19 and 20 the DRS factors. MC4002 uses the alternative account C100ALT,
    ''' and MD4003 belongs to shop C200.
    ''' </summary>
    Private Shared ReadOnly MusgravesLines As String() = {
        MRow("0=H", "1=MD4001", "12=C100", "19=M100", "21=03/03/2025", "25=DL4001", "27=380"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola", "5=0.5", "6=24", "8=23", "10=12", "19=0.15", "20=1"),
        MRow("0=L", "1=5391520941014", "2=PB800", "3=Bread", "5=1.5", "6=2", "8=13.5", "10=3.35", "19=0", "20=0"),
        MRow("0=H", "1=MC4002", "12=C100ALT", "19=M100", "21=04/03/2025", "27=381"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola", "5=0.5", "6=-2", "8=23", "10=-1", "19=0.15", "20=1"),
        MRow("0=H", "1=MD4003", "12=C200", "19=M100", "21=03/03/2025", "27=380"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola", "5=0.5", "6=24", "8=23", "10=12", "19=0.15", "20=1")}

    <Fact>
    Public Sub MusgravesFile_ImportsThisShopsHeadersWithTheirLinesAndDeposit()
        Using db As New ShopDatabase(Partner.Musgraves)
            Setup(db)
            Dim file = db.WriteFile("musgraves.csv", MusgravesLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("MUSG")))

            Assert.Equal(Imported, LastShown())
            ' Not C200's MD4003; blank delivery number = document number.
            Assert.Equal({"MD4001|1|MUSG|DL4001|18.95|3.21", "MC4002|2|MUSG|MC4002|-1.3|-0.23"}, Table(db, Docs))
            ' One DRS line of quantity x F19 x F20; tax rounded to pence.
            Assert.Equal({"1|CC330|12|2.76", "2|PB800|3.35|0.45", "3|DRS|3.6|0", "1|CC330|-1|-0.23", "3|DRS|-0.3|0"}, Table(db, "select FCStockItemID, ItemCode, LineNetValue, LineTaxValue from FCInvoiceCreditLine"))
            ' 18.95 - 1.3 gives the batch total 17.65.
            Assert.Equal({"17.65"}, Table(db, "select TotalNetValue from FCSupplierInvoice"))
        End Using
    End Sub

    <Fact>
    Public Sub MusgravesFile_WarnsOnDuplicatesAndRollsBackOnAnyError()
        Using db As New ShopDatabase(Partner.Musgraves)
            Setup(db)
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'MD4001')")
            Dim m = Manager("MUSG")
            ' An existing MD4001 is only a warning, so ImportFile still returns True and the rest
            ' of the file is saved.
            Assert.True(m.ImportFile(db.WriteFile("m1.csv", MusgravesLines), "F1", FileDate))
            Assert.Equal("Document was already imported", Messages(m.Warnings).Single())
            ' The file's first row is line 1.
            Assert.Equal(1, DirectCast(m.Warnings(0), SuppInvoiceMangerWarning).FileLineNumber)
            ' MC4002 is saved exactly once.
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit where DocumentNumber = 'MC4002'"))

            ' MD5001 is valid, but MD5002's supplier M999 is unknown.
            Dim unknown = db.WriteFile("m2.csv", MRow("0=H", "1=MD5001", "12=C100", "19=M100", "21=05/03/2025", "27=380"), MusgravesLines(1),
                                                 MRow("0=H", "1=MD5002", "12=C100", "19=M999", "21=05/03/2025", "27=380"), MusgravesLines(2))
            m = Manager("MUSG")
            Assert.False(m.ImportFile(unknown, "F2", FileDate))
            ExpectErrors(m, "'M999'")
            ' Unlike NISA, one bad document rolls back MD5001 too.
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit where DocumentNumber like 'MD5%'"))
            ' Still only the batch from m1.csv.
            Assert.Equal(1L, db.Scalar("select count(*) from FCSupplierInvoice"))

            ' The first header names the shop the batch is for.
            Dim foreign = db.WriteFile("m3.csv", MusgravesLines.Skip(5).ToArray())
            Assert.Contains("'C200' do not match", Fails(Sub() Manager("MUSG").ImportFile(foreign, "F3", FileDate)))
        End Using
    End Sub

    ''' <summary>
    ''' H fields: client, name, date, delivery WD6001, blank, invoice WI6001, date, I/C. D records
    ''' are laid out as in BelritixLines, and T gives the count and total in pence: 1200 + 600 =
    ''' 1800.
    ''' </summary>
    Private Shared ReadOnly WarehouseLines As String() = {
        "H,C100,Shop,250303,WD6001,,WI6001,250303,I",
        "D,7,CC330,5449000000439,Cola,EA,24,,,,24,500,1200,2000,,,,05449000000996,",
        "D,8,PB800,5391520941014,Bread,EA,1,,,,4,1500,600,500,,,,,",
        "T,2,1800",
        "H,C100,Shop,250304,WD6002,,WC6002,250304,C",
        "D,1,CC330,5449000000439,Cola,EA,24,,,,-12,500,-600,2000,,,,05449000000996,",
        "T,1,-600"}

    <Fact>
    Public Sub BelritixWarehouseFile_ImportsDocumentsForTheWarehouseSupplier()
        Using db As New ShopDatabase(Partner.BelritixWarehouse)
            Setup(db)
            ' The warehouse import files every document under this supplier. BWH is seeded with a
            ' blank VALVIDOR code.
            db.Exec("update FCParameter set WarehouseSupplierCode = 'BWH'")
            Dim file = db.WriteFile("warehouse.csv", WarehouseLines)

            Assert.NotNull(Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV")))

            Assert.Equal(Imported, LastShown())
            ' WI6001: 12 + 6 = 18 net, with tax 2.4 + 0.3 = 2.7. WC6002: -6 net at 20% gives -1.2.
            Assert.Equal({"WI6001|1|BWH|WD6001|18|2.7", "WC6002|2|BWH|WD6002|-6|-1.2"}, Table(db, Docs))
            Assert.Equal({"1|1", "2|2", "1|1"}, Table(db, "select LineNumber, FCStockItemID from FCInvoiceCreditLine"))
            ' 18 - 6 gives the batch total 12.
            Assert.Equal({"12"}, Table(db, "select TotalNetValue from FCSupplierInvoice"))
        End Using
    End Sub

    <Fact>
    Public Sub BelritixWarehouseFile_NeedsItsPartnerAWarehouseSupplierAndAHeaderFirst()
        Using db As New ShopDatabase(Partner.VALVIDOR)
            Setup(db)
            Dim file = db.WriteFile("warehouse.csv", WarehouseLines)
            ' The VALVIDOR partner is refused before the file is read.
            Assert.Contains("Only Belritix Warehouse", Fails(Sub() Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV"))))
        End Using
        Using db As New ShopDatabase(Partner.BelritixWarehouse)
            Setup(db)
            Dim file = db.WriteFile("warehouse.csv", WarehouseLines)
            Dim run = Function(f As String) Fails(Sub() Component.ImportBelritixWarehouseFile(f, "F1", FileDate, Edi("VALV")))
            ' Each failure throws. Supplier checks run in turn: none set, then a code with no
            ' FCSupplier row, then a trailer read before any header.
            Assert.Contains("Warehouse supplier code has not been specified", run(file))
            db.Exec("update FCParameter set WarehouseSupplierCode = 'NOPE'")
            Assert.Contains("is not valid", run(file))
            db.Exec("update FCParameter set WarehouseSupplierCode = 'BWH'")
            Assert.Contains("Trailer line encountered before header line", run(db.WriteFile("trailer.csv", "T,C100", WarehouseLines(1))))
            ' None of the failures saved a batch.
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))
        End Using
    End Sub

End Class
