Imports System.IO
Imports Obtaza.Connect
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>Wholesaler invoice files: VALVIDOR, Belritix, NISA and Musgraves CSV, and Belritix warehouse invoices.</summary>
Public Class WholesalerImportTests

    Private Shared ReadOnly FileDate As New Date(2025, 3, 5)

    Private Const VHeader As String = "ClientCode,SupplierCode,SupplierName,WeekNumber,Source,Type,TransactionNumber,TransactionDate,DocketNumber,DocketDate,TotalGoods,TotalTax,TotalAllowance,TotalDRS," &
        "LineNumber,Barcode,ProductCode,UnitCode,Description,Quantity,CaseQuantity,UnitPrice,NetPrice,VATRate,VATAmount,DiscountAmount,DiscountPercent,DeptCode,DeptDesc,Catcode,CatDesc"

    Private Shared Sub Setup(ByVal db As ShopDatabase)
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode) values " &
                "(1, 'COCA', 'Coca-Cola', 'COCA', 'S001'), (1, 'BREAD', 'Baker', 'BREAD', 'S002'), (1, 'NISA', 'Nisa', 'NISA', 'NIS01'), (1, 'MUSG', 'Musgrave', 'MUSG', 'M100'), (1, 'BWH', 'Warehouse', 'BWH', '')")
        db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression) values (1, 'VALV', ''), (1, 'MUSG', 'COL_COUNT=28')")
        db.Exec("insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName) values (1, 'T0', 0, 'Zero'), (1, 'T5', 5, 'Reduced'), (1, 'T1', 20, 'Standard')")
    End Sub

    Private Shared Function Edi(ByVal code As String) As EDISupplier
        Return EDISuppliers.Fetch(code)
    End Function

    Private Shared Function Manager(ByVal code As String) As SupplierInvoiceManagerBase
        Return Component.CreateImportManager(Edi(code))
    End Function

    Private Shared Function Dec(ByVal v As Object) As Decimal
        Return Convert.ToDecimal(v)
    End Function

    Private Shared Function LastShown() As String
        Return MyMessageBox.Shown(MyMessageBox.Shown.Count - 1)
    End Function

    Private Shared Function Messages(ByVal list As IEnumerable) As String()
        Return list.Cast(Of DTSException)().Select(Function(e) e.Message).ToArray()
    End Function

    ''' <summary>A Musgraves row of 28 fields from "index=value" pairs.</summary>
    Private Shared Function MRow(ByVal ParamArray pairs() As String) As String
        Dim f(27) As String
        For Each p As String In pairs
            f(CInt(p.Split("="c)(0))) = p.Substring(p.IndexOf("="c) + 1)
        Next
        Return String.Join(",", f.Select(Function(s) If(s, String.Empty)))
    End Function

    <Fact>
    Public Sub ValvidorFile_ImportsThisShopsEdiDocumentsAndArchivesTheFile()
        Using db As New ShopDatabase(ACSFranchisePartners.VALVIDOR)
            Setup(db)
            Dim file As String = db.WriteFile("valvidor.csv", VHeader,
                "C100,S001,Coke,202510,EDI,Invoice,inv1001,03/03/2025,DK1,03/03/2025,22.30,4.20,1.00,0.30,1,,CC330,5449000000439,Cola can,24,24,0.50,12.00,20,2.40,0,0,10,Soft,01,Cola",
                "C100,S001,Coke,202510,EDI,Invoice,inv1001,03/03/2025,DK1,03/03/2025,22.30,4.20,1.00,0.30,2,,FA500,,Fanta,12,12,0.75,9.00,20,1.80,0,10,10,Soft,02,Orange",
                "c100alt,S002,Baker,202510,EDI,Credit Note,CRN2001,04/03/2025,DK2,,-6.00,-0.30,0,0,1,,PB800,,Bread,-4,1,1.50,-6.00,5,-0.30,0,0,20,Bakery,01,Bread",
                "C200,S001,Coke,202510,EDI,Invoice,INV9,03/03/2025,DK9,03/03/2025,12,2.40,0,0,1,,CC330,,Cola can,24,24,0.50,12.00,20,2.40,0,0,10,Soft,01,Cola",
                "C100,S002,Baker,202510,Fax,Invoice,INV1003,05/03/2025,DK3,05/03/2025,3,0.15,0,0,1,,PB800,,Bread,2,1,1.50,3.00,5,0.15,0,0,20,Bakery,01,Bread")

            Dim invoice As SupplierInvoice = Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("VALV"))

            Assert.NotNull(invoice)
            Assert.Contains("warnings", LastShown())
            Dim batch As DataRow = db.Rows("select * from FCSupplierInvoice").Cast(Of DataRow).Single()
            Assert.Equal("VALV", batch("FCEDISupplierCode"))
            Assert.Equal(16.3D, Dec(batch("TotalNetValue")))
            ' Only this shop's (main or alternative account) EDI rows: no INV9 (other shop), no INV1003 (fax).
            Dim docs = db.Rows("select DocumentNumber, FCDocumentTypeID, FCSupplierCode, TotalLineDiscountValue, DocumentDiscount from FCInvoiceCredit order by FCInvoiceCreditID")
            Assert.Equal({"INV1001", "CRN2001"}, docs.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal(2L, docs(1)("FCDocumentTypeID"))
            Assert.Equal("BREAD", docs(1)("FCSupplierCode"))
            Assert.Equal(1D, Dec(docs(0)("TotalLineDiscountValue")))
            Assert.Equal(0D, Dec(docs(0)("DocumentDiscount")))
            ' The DRS line first, then the file's lines; 9.00 net at 10% grosses up to 10.00 with 1.00 discount.
            Dim lines = db.Rows("select ItemCode, LineNetValue, LineDiscountValue, LineTaxValue, TaxCode from FCInvoiceCreditLine where FCInvoiceCreditID = 1 order by FCInvoiceCreditLineID")
            Assert.Equal({"DRS", "CC330", "FA500"}, lines.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal(0.3D, Dec(lines(0)("LineNetValue")))
            Assert.Equal("T0", lines(0)("TaxCode"))
            Assert.Equal(10D, Dec(lines(2)("LineNetValue")))
            Assert.Equal(1D, Dec(lines(2)("LineDiscountValue")))
            Assert.Equal("T1", lines(2)("TaxCode"))
            Assert.Equal("544900000043", db.Scalar("select BarCode from FCStockItem2 where SupplierItemCode = 'CC330'"))
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "valvidor.csv")))
            Assert.False(IO.File.Exists(file))
        End Using
    End Sub

    <Fact>
    Public Sub ValvidorFile_RowErrorsAreAllReportedAndRollBackTheWholeFile()
        Using db As New ShopDatabase(ACSFranchisePartners.VALVIDOR)
            Setup(db)
            Dim file As String = db.WriteFile("bad.csv", VHeader,
                "C100,S001,Coke,202510,EDI,Invoice,INV1,03/03/2025,DK1,,12,2.4,0,0,1,,CC330,,Cola can,24,24,0.5,12,20,2.4,0,0,,,,",
                "C100,S999,Unknown Foods,202510,EDI,Invoice,INV2,03/03/2025,DK2,,1,0,0,0,1,,X1,,Thing,1,1,1,1,0,0,0,0,,,,",
                "C100,S001,Coke,202510,EDI,Invoice,INV3,03/03/2025,DK3,,5,1,0,0,1,5.449E+12,CC330,,Cola can,1,1,5,5,20,1,0,0,,,,",
                "C100,S001,Coke,202510,EDI,Invoice,INV4,03/03/2025,DK4,,-5,-1,0,0,1,,CC330,,Cola can,-1,1,5,-5,20,-1,0,0,,,,",
                "C100,S001,Coke,202510,EDI,Credit Note,CRN5,03/03/2025,DK5,,5,1,0,0,1,,CC330,,Cola can,1,1,5,5,20,1,0,0,,,,",
                "C100,S001,Coke,202510,EDI,Proforma,INV6,03/03/2025,DK6,,5,1,0,0,1,,CC330,,Cola can,1,1,5,5,20,1,0,0,,,,")
            Dim m As SupplierInvoiceManagerBase = Manager("VALV")

            Assert.False(m.ImportFile(file, "F1", FileDate))

            Dim errors As String() = Messages(m.Errors)
            Assert.Equal(5, errors.Length)
            Assert.Contains("'S999'", errors(0))
            Assert.Contains("Invalid Barcode: 5.449E+12", errors(1))
            Assert.Contains("negative for an Invoice", errors(2))
            Assert.Contains("positive for a Credit note", errors(3))
            Assert.Contains("Unknown Transaction Type: Proforma", errors(4))
            For Each table As String In {"FCSupplierInvoice", "FCInvoiceCredit", "FCInvoiceCreditLine", "FCStockItem2"}
                Assert.Equal(0L, db.Scalar("select count(*) from " & table))
            Next
            Assert.True(IO.File.Exists(file))

            ' A file with nothing for this shop fails as a whole.
            Dim other As String = db.WriteFile("other.csv", VHeader, "C200,S001,Coke,202510,EDI,Invoice,INV9,03/03/2025,DK9,,12,2.4,0,0,1,,CC330,,Cola can,24,24,0.5,12,20,2.4,0,0,,,,")
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Manager("VALV").ImportFile(other, "F2", FileDate))
            Assert.Contains("does not contain any electronic invoice for the current shop", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub ValvidorFile_FindsItemsByCleanedBarcodeMergesWarningsAndFixesHeaderTotals()
        Using db As New ShopDatabase(ACSFranchisePartners.VALVIDOR)
            Setup(db)
            db.Exec("update FCParameter set AllowStockItemFromSupplier = 0, InvoiceImportNominalMapSource = 1")
            db.Exec("insert into FCStockItem2 (CompanyID, ItemCode, SupplierItemCode, FCSupplierCode, BarCode) values (1, 'COLA', 'OLD', 'COCA', '544900000099')")
            db.Exec("insert into FCWholesalerNominalMap (CompanyID, WholesalerReference, AllowancePc, NominalCode) values (1, '20/01', 0, '4000')")
            Dim file As String = db.WriteFile("v.csv", VHeader,
                "C100,S001,Coke,202510,EDI,Invoice,INV1,03/03/2025,DK1,,30,2.4,0,0,1,05449000000996,CC330,,Cola can,24,24,0.5,12,20,2.4,0,0,20,Drinks,01,Cola",
                "C100,S001,Coke,202510,EDI,Invoice,INV1,03/03/2025,DK1,,30,2.4,0,0,2,,X1,,Thing one,1,1,5,5,0,0,0,0,10,Misc,01,Other",
                "C100,S001,Coke,202510,EDI,Invoice,INV1,03/03/2025,DK1,,30,2.4,0,0,3,,X2,,Thing two,1,1,4,4,0,0,0,0,10,Misc,01,Other",
                "C100,S001,Coke,202510,EDI,Invoice,INV2,03/03/2025,DK2,,12.30,2.4,0,0,1,,CC330,5449000000996,Cola can,24,24,0.5,12,20,2.4,0,0,20,Drinks,01,Cola")
            Dim m As SupplierInvoiceManagerBase = Manager("VALV")

            Assert.True(m.ImportFile(file, "F1", FileDate))

            ' Barcode 05449000000996: one leading zero and the check digit go, so the stored item is found and renamed.
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItem2"))
            Assert.Equal("CC330", db.Scalar("select SupplierItemCode from FCStockItem2"))
            Assert.Equal(2L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID = 1"))
            Assert.Equal(2L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID = 0"))
            Dim warnings As String() = Messages(m.Warnings)
            ' Missing items of one document make one warning.
            Dim missing As String = warnings.Single(Function(w) w.Contains("could not be found"))
            Assert.Contains("X1 / Thing one", missing)
            Assert.Contains("X2 / Thing two", missing)
            ' An unknown wholesaler group is added unmapped and warned about; a mapped one gives its nominal.
            Assert.Contains(warnings, Function(w) w.Contains("Specification [10/01]"))
            Assert.DoesNotContain(warnings, Function(w) w.Contains("[20/01]"))
            Assert.Equal(-1D, Dec(db.Scalar("select AllowancePc from FCWholesalerNominalMap where WholesalerReference = '10/01'")))
            Assert.Equal("4000", db.Scalar("select NominalCode from FCInvoiceCreditLine where ItemCode = 'CC330' limit 1"))
            ' INV1's header (30) is 9 off its lines (21): fixed and warned; INV2's 0.30 is kept.
            Assert.Single(warnings, Function(w) w.Contains("Totals Mismatch"))
            Assert.Equal(21D, Dec(db.Scalar("select TotalNetValue from FCInvoiceCredit where DocumentNumber = 'INV1'")))
            Assert.Equal(12.3D, Dec(db.Scalar("select TotalNetValue from FCInvoiceCredit where DocumentNumber = 'INV2'")))
        End Using
    End Sub

    Private Shared ReadOnly BelritixLines As String() = {
        "H,C100,Demo Shop,,,,BX5001,250303,I",
        "S,Coca-Cola Bottlers,250303,DN7001,250303,BI7001,S001",
        "D,5,CC330,5449000000439,Cola can,EA,24,,,,24,500,1200,2000,,,,05449000000996,",
        "D,9,FA500,,Fanta,EA,12,,,,12,750,900,2000,,,,05449000131805,",
        "S,Pat the Baker,250304,DN7002,250304,BI7002,S002",
        "D,1,PB800,5391520941014,Bread,EA,1,,,,4,1500,600,500,,,,,",
        "T,3,2700"}

    <Fact>
    Public Sub BelritixFile_ImportsOneDocumentPerSupplierRecord()
        Using db As New ShopDatabase(ACSFranchisePartners.BelritixWarehouse)
            Setup(db)
            db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode) values (1, 'BELR')")
            Dim file As String = db.WriteFile("belritix.csv", BelritixLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "ignored", FileDate, Edi("BELR")))

            Assert.Equal("The file was imported successfully.", LastShown())
            ' The batch takes its number and date from the H record.
            Dim batch As DataRow = db.Rows("select * from FCSupplierInvoice").Cast(Of DataRow).Single()
            Assert.Equal("BX5001", batch("DocumentNumber"))
            Assert.Equal(New Date(2025, 3, 3), CDate(batch("DocumentDate")))
            Assert.Equal(27D, Dec(batch("TotalNetValue")))
            Dim docs = db.Rows("select DocumentNumber, FCSupplierCode, DeliveryDocumentNumber, TotalNetValue, TotalTaxValue from FCInvoiceCredit order by FCInvoiceCreditID")
            Assert.Equal("BI7001|COCA|DN7001|21|4.2", String.Join("|", docs(0).ItemArray.Select(Function(v) CStr(v))))
            Assert.Equal("BI7002|BREAD|DN7002|6|0.3", String.Join("|", docs(1).ItemArray.Select(Function(v) CStr(v))))
            ' Price in thousandths, net in pence, rate in hundredths; lines renumbered 1..n.
            Dim line As DataRow = db.Rows("select * from FCInvoiceCreditLine where ItemCode = 'FA500'").Cast(Of DataRow).Single()
            Assert.Equal(0.75D, Dec(line("ItemUnitPrice")))
            Assert.Equal(9D, Dec(line("LineNetValue")))
            Assert.Equal(20D, Dec(line("TaxRate")))
            Assert.Equal(1.8D, Dec(line("LineTaxValue")))
            Assert.Equal("T1", line("TaxCode"))
            Assert.Equal(2L, line("LineNumber"))
            ' New items belong to their document's supplier.
            Assert.Equal({"BREAD", "COCA", "COCA"}, db.Rows("select FCSupplierCode from FCStockItem2 order by 1").Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub BelritixFile_RejectsUnknownSuppliersWrongSignsAndBadRecords()
        Using db As New ShopDatabase(ACSFranchisePartners.BelritixWarehouse)
            Setup(db)
            db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode) values (1, 'BELR')")
            Dim file As String = db.WriteFile("credit.csv",
                "H,C100,Demo Shop,,,,BX5002,250303,C",
                "S,Unknown,250303,DN1,250303,BC1,S999",
                "D,1,X1,,Thing,EA,1,,,,-1,500,-500,0,,,,,",
                "S,Coca-Cola Bottlers,250303,DN2,250303,BC2,S001",
                "D,1,CC330,,Cola can,EA,24,,,,1,500,500,2000,,,,05449000000996,")
            Dim m As SupplierInvoiceManagerBase = Manager("BELR")

            Assert.False(m.ImportFile(file, "F1", FileDate))

            Dim errors As String() = Messages(m.Errors)
            Assert.Equal(2, errors.Length)
            Assert.Contains("'S999'", errors(0))
            Assert.Contains("positive for a Credit note", errors(1))
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit"))
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))

            Dim noHeader As String = db.WriteFile("noheader.csv", BelritixLines.Skip(1).ToArray())
            Assert.Contains("expected 'H'", Assert.ThrowsAny(Of Exception)(Sub() Manager("BELR").ImportFile(noHeader, "F2", FileDate)).Message)
            Dim badRecord As String = db.WriteFile("badrecord.csv", BelritixLines(0), BelritixLines(1), "X,1")
            Assert.Contains("found: X", Assert.ThrowsAny(Of Exception)(Sub() Manager("BELR").ImportFile(badRecord, "F3", FileDate)).Message)
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

    Private Shared ReadOnly NisaLines As String() = {
        "NIS01,IN,H,N0001,NV3001,03/03/2025,DL3001,,,,0,0,0,,0,0,0,99.00,99.00,0,,",
        "NIS01,IN,D,N0001,NV3001,03/03/2025,DL3001,05449000000996,CC330,Cola can,2,24,6.00,S,20,0,0,12.00,2.40,14.40,DRINKS,SOFT",
        "NIS01,IN,D,N0001,NV3001,03/03/2025,DL3001,,NB100,Bread,6,1,1.50,S,20,1.00,1.20,9.00,1.80,10.80,BAKERY,BREAD",
        "NISA,CR,H,N0001,NC3002,04/03/2025,-1,,,,0,0,0,,0,0,0,0,0,0,,",
        "NISA,CR,D,N0001,NC3002,04/03/2025,-1,5449000000996,CC330,Cola can,-1,24,3.00,S,20,0,0,-3.00,-0.60,-3.60,DRINKS,SOFT"}

    <Fact>
    Public Sub NisaFile_ImportsItsHeaderAndDetailRecords()
        Using db As New ShopDatabase(ACSFranchisePartners.NISA)
            Setup(db)
            db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode) values (1, 'NISA')")
            db.Exec("insert into VMEShop values (1, 'N0001', 'VME01')")
            db.Exec("insert into DTSCustomField (Name, IsLineField) values ('F13', 1)")
            Dim file As String = db.WriteFile("nisa.csv", NisaLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("NISA")))

            Assert.Equal("The file was imported successfully.", LastShown())
            ' Documents only (the batch is never saved); totals rebuilt from the lines, not the H record's 99.
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))
            Dim docs = db.Rows("select DocumentNumber, FCDocumentTypeID, FCSupplierCode, VMEShopCode, TotalNetValue, TotalTaxValue, TotalLineDiscountValue, DeliveryDocumentDate from FCInvoiceCredit order by FCInvoiceCreditID")
            Assert.Equal("NV3001|1|NISA|VME01|21|4.2|0.2", String.Join("|", docs(0).ItemArray.Take(7).Select(Function(v) CStr(v))))
            Assert.Equal("NC3002|2|NISA|VME01|-3|-0.6|0", String.Join("|", docs(1).ItemArray.Take(7).Select(Function(v) CStr(v))))
            Assert.Equal(New Date(2025, 3, 4), CDate(docs(1)("DeliveryDocumentDate")))
            ' Items are found by cleaned barcode (the credit reuses the invoice's) and get a nominal per department.
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItem2 where SourceID = 11"))
            Assert.Equal(2L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID = 1"))
            Assert.Equal(2L, db.Scalar("select count(*) from FCNominalAccount"))
            Assert.Equal(3L, db.Scalar("select count(*) from DTSCustomFieldValue where Value = 'S'"))
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "nisa.csv")))
        End Using
    End Sub

    <Fact>
    Public Sub NisaFile_SkipsDuplicatesAndRollsBackOnlyTheFailingDocument()
        Using db As New ShopDatabase(ACSFranchisePartners.NISA)
            Setup(db)
            db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode) values (1, 'NISA')")
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'nv3001')")
            Dim file As String = db.WriteFile("nisa.csv", NisaLines.Concat({
                "ZZZ,IN,H,N0001,NV3003,05/03/2025,DL3,,,,0,0,0,,0,0,0,0,0,0,,",
                "ZZZ,IN,D,N0001,NV3003,05/03/2025,DL3,,Z1,Thing,1,1,1,S,0,0,0,1,0,1,MISC,MISC"}).ToArray())

            Dim invoice As SupplierInvoice = Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("NISA"))

            ' NISA returns what it saved even though the import failed.
            Assert.Equal("The file import failed. Please review the errors that follow.", LastShown())
            Assert.Equal({"NC3002"}, invoice.Documents.Select(Function(d) d.DocumentNumber).ToArray())
            Assert.Equal({"nv3001", "NC3002"}, db.Rows("select DocumentNumber from FCInvoiceCredit order by 1 desc").Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal(0L, db.Scalar("select count(*) from FCStockItem2 where SupplierItemCode = 'Z1'"))
            Assert.True(IO.File.Exists(file))
        End Using
    End Sub

    Private Shared ReadOnly MusgravesLines As String() = {
        MRow("0=H", "1=MD4001", "12=C100", "19=M100", "21=03/03/2025", "25=DL4001", "27=380"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola can", "5=0.50", "6=24", "8=23", "10=12.00", "19=0.15", "20=1"),
        MRow("0=L", "1=5391520941014", "2=PB800", "3=Bread", "5=1.50", "6=2", "8=13.5", "10=3.35", "19=0", "20=0"),
        MRow("0=H", "1=MC4002", "12=C100ALT", "19=M100", "21=04/03/2025", "27=381"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola can", "5=0.50", "6=-2", "8=23", "10=-1.00", "19=0.15", "20=1"),
        MRow("0=H", "1=MD4003", "12=C200", "19=M100", "21=03/03/2025", "27=380"),
        MRow("0=L", "1=5449000000996", "2=CC330", "3=Cola can", "5=0.50", "6=24", "8=23", "10=12.00", "19=0.15", "20=1")}

    <Fact>
    Public Sub MusgravesFile_ImportsThisShopsHeadersWithTheirLinesAndDeposit()
        Using db As New ShopDatabase(ACSFranchisePartners.Musgraves)
            Setup(db)
            Dim file As String = db.WriteFile("musgraves.csv", MusgravesLines)

            Assert.NotNull(Component.ImportVALVIDORFile(file, "F1", FileDate, Edi("MUSG")))

            Assert.Equal("The file was imported successfully.", LastShown())
            Dim docs = db.Rows("select DocumentNumber, FCDocumentTypeID, FCSupplierCode, DeliveryDocumentNumber, TotalNetValue, TotalTaxValue from FCInvoiceCredit order by FCInvoiceCreditID")
            ' MD4003 is another client's; a blank delivery number takes the document number.
            Assert.Equal("MD4001|1|MUSG|DL4001|18.95|3.21", String.Join("|", docs(0).ItemArray.Select(Function(v) CStr(v))))
            Assert.Equal("MC4002|2|MUSG|MC4002|-1.3|-0.23", String.Join("|", docs(1).ItemArray.Select(Function(v) CStr(v))))
            Assert.Equal(2, docs.Count)
            ' Deposit: quantity x F19 x F20 summed into one DRS line; tax rounded to pence (3.35 at 13.5% = 0.45).
            Assert.Equal(3.6D, Dec(db.Scalar("select LineNetValue from FCInvoiceCreditLine where ItemCode = 'DRS' and FCInvoiceCreditID = 1")))
            Assert.Equal(0.45D, Dec(db.Scalar("select LineTaxValue from FCInvoiceCreditLine where ItemCode = 'PB800'")))
            Assert.Equal(2L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID = 1"))
            Assert.Equal(17.65D, Dec(db.Scalar("select TotalNetValue from FCSupplierInvoice")))
        End Using
    End Sub

    <Fact>
    Public Sub MusgravesFile_WarnsOnDuplicatesAndRollsBackOnAnyError()
        Using db As New ShopDatabase(ACSFranchisePartners.Musgraves)
            Setup(db)
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'MD4001')")
            Dim m As SupplierInvoiceManagerBase = Manager("MUSG")
            Assert.True(m.ImportFile(db.WriteFile("m1.csv", MusgravesLines), "F1", FileDate))
            Assert.Equal("Document was already imported", Messages(m.Warnings).Single())
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit where DocumentNumber = 'MC4002'"))

            Dim unknown As String = db.WriteFile("m2.csv", MRow("0=H", "1=MD5001", "12=C100", "19=M100", "21=05/03/2025", "27=380"), MusgravesLines(1),
                                                 MRow("0=H", "1=MD5002", "12=C100", "19=M999", "21=05/03/2025", "27=380"), MusgravesLines(2))
            m = Manager("MUSG")
            Assert.False(m.ImportFile(unknown, "F2", FileDate))
            Assert.Contains("'M999'", Messages(m.Errors).Single())
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit where DocumentNumber like 'MD5%'"))
            Assert.Equal(1L, db.Scalar("select count(*) from FCSupplierInvoice"))

            ' The first header names the shop the batch is for.
            Dim foreign As String = db.WriteFile("m3.csv", MusgravesLines.Skip(5).ToArray())
            Assert.Contains("'C200' do not match", Assert.ThrowsAny(Of Exception)(Sub() Manager("MUSG").ImportFile(foreign, "F3", FileDate)).Message)
        End Using
    End Sub

    Private Shared ReadOnly WarehouseLines As String() = {
        "H,C100,Demo Shop,250303,WD6001,,WI6001,250303,I",
        "D,7,CC330,5449000000439,Cola can,EA,24,,,,24,500,1200,2000,,,,05449000000996,",
        "D,8,PB800,5391520941014,Bread,EA,1,,,,4,1500,600,500,,,,,",
        "T,2,1800",
        "H,C100,Demo Shop,250304,WD6002,,WC6002,250304,C",
        "D,1,CC330,5449000000439,Cola can,EA,24,,,,-12,500,-600,2000,,,,05449000000996,",
        "T,1,-600"}

    <Fact>
    Public Sub BelritixWarehouseFile_ImportsDocumentsForTheWarehouseSupplier()
        Using db As New ShopDatabase(ACSFranchisePartners.BelritixWarehouse)
            Setup(db)
            db.Exec("update FCParameter set WarehouseSupplierCode = 'BWH'")
            Dim file As String = db.WriteFile("warehouse.csv", WarehouseLines)

            Assert.NotNull(Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV")))

            Assert.Equal("The file was imported successfully.", LastShown())
            Dim docs = db.Rows("select DocumentNumber, FCDocumentTypeID, FCSupplierCode, DeliveryDocumentNumber, TotalNetValue, TotalTaxValue from FCInvoiceCredit order by FCInvoiceCreditID")
            Assert.Equal("WI6001|1|BWH|WD6001|18|2.7", String.Join("|", docs(0).ItemArray.Select(Function(v) CStr(v))))
            Assert.Equal("WC6002|2|BWH|WD6002|-6|-1.2", String.Join("|", docs(1).ItemArray.Select(Function(v) CStr(v))))
            Assert.Equal({1L, 2L}, db.Rows("select LineNumber from FCInvoiceCreditLine where FCInvoiceCreditID = 1 order by 1").Cast(Of DataRow).Select(Function(r) CLng(r(0))).ToArray())
            Assert.Equal(2L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID = 1"))
            Assert.Equal(12D, Dec(db.Scalar("select TotalNetValue from FCSupplierInvoice")))
        End Using
    End Sub

    <Fact>
    Public Sub BelritixWarehouseFile_NeedsItsPartnerAWarehouseSupplierAndAHeaderFirst()
        Using db As New ShopDatabase(ACSFranchisePartners.VALVIDOR)
            Setup(db)
            Dim file As String = db.WriteFile("warehouse.csv", WarehouseLines)
            Assert.Contains("Only Belritix Warehouse", Assert.ThrowsAny(Of Exception)(Function() Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV"))).Message)
        End Using
        Using db As New ShopDatabase(ACSFranchisePartners.BelritixWarehouse)
            Setup(db)
            Dim file As String = db.WriteFile("warehouse.csv", WarehouseLines)
            Assert.Contains("Warehouse supplier code has not been specified", Assert.ThrowsAny(Of Exception)(Function() Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV"))).Message)
            db.Exec("update FCParameter set WarehouseSupplierCode = 'NOPE'")
            Assert.Contains("is not valid", Assert.ThrowsAny(Of Exception)(Function() Component.ImportBelritixWarehouseFile(file, "F1", FileDate, Edi("VALV"))).Message)
            db.Exec("update FCParameter set WarehouseSupplierCode = 'BWH'")
            Dim noHeader As String = db.WriteFile("detail.csv", "X,C100", WarehouseLines(1))
            Assert.Contains("found: X", Assert.ThrowsAny(Of Exception)(Function() Component.ImportBelritixWarehouseFile(noHeader, "F2", FileDate, Edi("VALV"))).Message)
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))
        End Using
    End Sub

End Class
