Imports System.IO
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>EDI invoice files: Celtrino UBL XML, EDIFACT, Melrirel fixed-width pairs; a file's EDI supplier; a folder's import list.</summary>
Public Class EDIImportTests

    Private Shared Sub Setup(ByVal db As ShopDatabase)
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode) values " &
                "(1, 'CELT', 'Celtrino', 'Celtrino', '5012345678903'), (1, 'EDIF', 'Dairy', 'Dairy', ''), (1, 'MELR', 'Melrirel', 'Melrirel', 'MEL01')")
        db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression) values (1, 'EDIF', 'FORMAT=EDIFACT;ID=5000000000001'), " &
                "(1, 'INVC', 'NAME=inv_;EXT=csv'), (1, 'MELR', ''), (1, 'CELT', 'FORMAT=CELTRINO;ID=5012345678903')")
        db.Exec("insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName) values (1, 'T1', 20, 'Standard'), (1, 'T0', 0, 'Zero')")
    End Sub

    Private Shared Function Dec(ByVal v As Object) As Decimal
        Return Convert.ToDecimal(v)
    End Function

    Private Shared Function LastShown() As String
        Return MyMessageBox.Shown(MyMessageBox.Shown.Count - 1)
    End Function

    Private Shared Function Messages(ByVal list As IEnumerable) As String
        Return String.Join(" | ", list.Cast(Of Exception)().Select(Function(e) e.Message))
    End Function

    ''' <summary>A Celtrino file; lines are "barcode|buyer code|description|qty|price|net|rate|tax" (381 makes a credit note).</summary>
    Private Shared Function Celtrino(ByVal db As ShopDatabase, ByVal number As String, ByVal typeCode As String, ByVal endpoint As String, ByVal net As String, ByVal tax As String, ByVal ParamArray lines() As String) As String
        Dim kind As String = If(typeCode = "381", "CreditNote", "Invoice")
        Dim x As New Text.StringBuilder
        x.AppendFormat("<{0} xmlns:cac=""urn:cac"" xmlns:cbc=""urn:cbc""><cbc:ID>{1}</cbc:ID><cbc:IssueDate>2024-03-15</cbc:IssueDate><cbc:{0}TypeCode>{2}</cbc:{0}TypeCode>", kind, number, typeCode)
        x.AppendFormat("<cac:OrderReference><cbc:ID>PO77</cbc:ID></cac:OrderReference><cac:AccountingSupplierParty><cac:Party><cbc:EndpointID>{0}</cbc:EndpointID><cac:PartyName><cbc:Name>Celtrino</cbc:Name></cac:PartyName></cac:Party></cac:AccountingSupplierParty>", endpoint)
        x.AppendFormat("<cac:Delivery><cbc:ActualDeliveryDate>2024-03-14</cbc:ActualDeliveryDate><cac:DeliveryParty><cac:PartyIdentification><cbc:ID>C100</cbc:ID></cac:PartyIdentification></cac:DeliveryParty></cac:Delivery><cac:LegalMonetaryTotal><cbc:LineExtensionAmount>{0}</cbc:LineExtensionAmount></cac:LegalMonetaryTotal>", net)
        For i As Integer = 0 To lines.Length - 1
            Dim f() As String = lines(i).Split("|"c)
            x.AppendFormat("<cac:{0}Line><cbc:ID>L{1}</cbc:ID><cbc:{2}Quantity>{3}</cbc:{2}Quantity><cbc:LineExtensionAmount>{4}</cbc:LineExtensionAmount>", kind, i + 1, If(kind = "Invoice", "Invoiced", "Credited"), f(3), f(5))
            x.AppendFormat("<cac:TaxTotal><cbc:TaxAmount><cbc:TaxAmount>{0}</cbc:TaxAmount><cac:TaxSubtotal><cac:TaxCategory><cbc:Percent>{1}</cbc:Percent></cac:TaxCategory></cac:TaxSubtotal></cbc:TaxAmount></cac:TaxTotal>", f(7), f(6))
            x.AppendFormat("<cac:Item><cbc:Description>{0}</cbc:Description><cac:BuyersItemIdentification><cbc:ID>{1}</cbc:ID></cac:BuyersItemIdentification><cac:SellersItemIdentification><cbc:ID>S{2}</cbc:ID></cac:SellersItemIdentification>", f(2), f(1), i + 1)
            x.AppendFormat("<cac:StandardItemIdentification><cbc:ID>{0}</cbc:ID></cac:StandardItemIdentification></cac:Item><cac:Price><cbc:PriceAmount>{1}</cbc:PriceAmount></cac:Price></cac:{2}Line>", f(0), f(4), kind)
        Next
        x.AppendFormat("<cac:TaxTotal><cbc:TaxAmount>{0}</cbc:TaxAmount></cac:TaxTotal></{1}>", tax, kind)
        Return db.WriteFile(number & ".xml", x.ToString())
    End Function

    ''' <summary>One EDIFACT message; lines are "item code|description|qty|price|net|rate|tax".</summary>
    Private Shared Function EdiMessage(ByVal type As String, ByVal number As String, ByVal supplierId As String, ByVal party As String, ByVal ParamArray lines() As String) As String()
        Dim m As New List(Of String) From {"UNH+" & number & "+INVOIC:D:96A:UN'", "BGM+" & type & "+" & number & "+9'", "DTM+137:20240315:102'", "RFF+DQ:DEL1'", "NAD+SU+" & supplierId & "::9'", "NAD+DP+" & party & "::9'"}
        For i As Integer = 0 To lines.Length - 1
            Dim f() As String = lines(i).Split("|"c)
            m.AddRange({String.Format("LIN+{0}++{1}:EN'", i + 1, f(0)), "IMD+F++:::" & f(1) & "'", "QTY+47:" & f(2) & "'", "MOA+203:" & f(4) & "'", "PRI+AAB:" & f(3) & "'", "TAX+7+VAT+++:::" & f(5) & "+S'", "MOA+124:" & f(6) & "'"})
        Next
        m.AddRange({"UNS+S'", "UNT+" & (m.Count + 2) & "+" & number & "'"})
        Return m.ToArray()
    End Function

    Private Shared Function EdiFile(ByVal db As ShopDatabase, ByVal name As String, ByVal ParamArray messages()() As String) As String
        Dim all As New List(Of String) From {"UNB+UNOA:3+5000000000001+5000000000099+240315:1200+1'"}
        For Each m As String() In messages : all.AddRange(m) : Next
        all.Add("UNZ+" & messages.Length & "+1'")
        Return db.WriteFile(name, all.ToArray())
    End Function

    Private Shared Function Fixed(ByVal width As Integer, ByVal ParamArray fields() As Object) As String
        Dim b() As Char = New String(" "c, width).ToCharArray()
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim t As String = CStr(fields(i + 1))
            t.CopyTo(0, b, CInt(fields(i)) - 1, t.Length)
        Next
        Return New String(b)
    End Function

    Private Shared Function MelHeader(ByVal client As String, ByVal supplier As String, ByVal invoice As String, ByVal type As String, ByVal day As String) As String
        Return Fixed(320, 1, client, 6, supplier, 11, invoice, 19, type, 22, "PO1", 28, "11", 30, day)
    End Function

    ''' <summary>A Melrirel line: weight is "kkkkkggg" for a weighted item, "" otherwise.</summary>
    Private Shared Function MelLine(ByVal invoice As String, ByVal no As Integer, ByVal group As String, ByVal code As String, ByVal barcode As String, ByVal desc As String,
                                    ByVal pack As Integer, ByVal qty As Integer, ByVal weight As String, ByVal cost As Decimal, ByVal surcharge As Decimal, ByVal tax As Decimal) As String
        Return Fixed(280, 1, invoice, 9, no.ToString("0000"), 13, group, 16, code, 23, code, 30, barcode, 59, desc, 110, pack.ToString("0000"), 119, qty.ToString("00000"),
                     130, If(weight = "", "0", "1"), 131, If(weight = "", "00000000", weight), 155, cost.ToString("00000.00"), 195, surcharge.ToString("00000.00"), 267, tax.ToString("00.00"))
    End Function

    <Fact>
    Public Sub ImportVALVIDORFile_Celtrino_WritesDocumentLinesAndNewItems()
        Using db As New ShopDatabase()
            Setup(db)
            Dim file As String = Celtrino(db, "INV2001", "380", "5012345678903", "24.00", "2.40",
                                          "05010000000011|OJ1L|Orange Juice|12|1.00|12.00|20|2.40", "5010000000028||Bread|6|2.00|12.00|0|0.00")
            Dim invoice As SupplierInvoice = Component.ImportVALVIDORFile(file, "INV2001", #3/15/2024#, EDISuppliers.Fetch("CELT"))

            Assert.Equal("The file was imported successfully.", LastShown())
            Assert.Single(invoice.Documents)
            Dim h As DataRow = db.Rows("select * from FCInvoiceCredit").Cast(Of DataRow).Single()
            Assert.Equal({"INV2001", "CELT", "PO77"}, {h("DocumentNumber"), h("FCSupplierCode"), h("DeliveryDocumentNumber")})
            Assert.Equal({24D, 2.4D}, {Dec(h("TotalNetValue")), Dec(h("TotalTaxValue"))})
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))    ' header kept unsaved (EDIImportCreateHeaderForEachFile off)
            Dim lines = db.Rows("select l.ItemCode, l.TaxCode, l.UnitIdentifier, s.BarCode, s.SourceID from FCInvoiceCreditLine l join FCStockItem2 s on s.FCStockItemID = l.FCStockItemID order by l.LineNumber")
            Assert.Equal({"OJ1L", "T1", "1", "501000000001", "2"}, lines(0).ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal({"", "T0", "2", "501000000002", "2"}, lines(1).ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItemConfirmation"))
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "INV2001.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub Celtrino_TotalsMismatchFixesHeaderAndDuplicateIsSkipped_BothWarnings()
        Using db As New ShopDatabase()
            Setup(db)
            Dim m As New CeltrinoImportManager(EDISuppliers.Fetch("CELT"))
            Assert.True(m.ImportFile(Celtrino(db, "INV1", "380", "5012345678903", "30.00", "2.40", "501|A|Juice|12|1.00|12.00|20|2.40"), "INV1", Today))
            Assert.Contains("Totals Mismatch", Messages(m.Warnings))
            Assert.Equal(12D, Dec(db.Scalar("select TotalNetValue from FCInvoiceCredit")))

            m = New CeltrinoImportManager(EDISuppliers.Fetch("CELT"))
            Assert.True(m.ImportFile(Celtrino(db, "INV1", "380", "5012345678903", "12.00", "2.40", "501|A|Juice|12|1.00|12.00|20|2.40"), "INV1", Today))
            Assert.Contains("already exists", Messages(m.Warnings))
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit"))
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCreditLine"))
        End Using
    End Sub

    <Fact>
    Public Sub Celtrino_CreditSignAndUnknownSupplier_FailTheWholeFile()
        Using db As New ShopDatabase()
            Setup(db)
            ' A credit note's lines must come to a negative gross: a positive one fails the file and nothing stays.
            Assert.Null(Component.ImportVALVIDORFile(Celtrino(db, "CR1", "381", "5012345678903", "5.00", "0.00", "501|A|Juice|5|1.00|5.00|0|0.00"), "CR1", Today, EDISuppliers.Fetch("CELT")))
            Assert.Equal("The file import failed. Please review the errors that follow.", LastShown())
            Assert.Equal(0L, db.Scalar("select count(*) from FCInvoiceCredit") + db.Scalar("select count(*) from FCStockItem2"))

            Dim credit = Component.ImportVALVIDORFile(Celtrino(db, "CR2", "381", "5012345678903", "-5.00", "0.00", "501|A|Juice|-5|1.00|-5.00|0|0.00"), "CR2", Today, EDISuppliers.Fetch("CELT"))
            Assert.Equal(FCDocumentTypeEnum.Credit, credit.Documents(0).DocumentType)
            Assert.Equal(-5D, Dec(db.Scalar("select LineQuantity from FCInvoiceCreditLine")))

            Dim m As New CeltrinoImportManager(EDISuppliers.Fetch("CELT"))
            Assert.False(m.ImportFile(Celtrino(db, "INV9", "380", "999", "1.00", "0.00", "501|A|Juice|1|1.00|1.00|0|0.00"), "INV9", Today))
            Assert.Contains("'999' [Celtrino] was not found", Messages(m.Errors))
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportVALVIDORFile_EDIFact_WritesEachMessageAsADocument()
        Using db As New ShopDatabase()
            Setup(db)
            db.Exec("insert into ParamRecord values ('1_EDIFACT_SHOP_MAP', '5000000000123=SHOP1'), ('EDIFACT_SHOP_MAP', 'x=GLOBAL')")
            Dim file As String = EdiFile(db, "e1.edi",
                EdiMessage("380", "EINV1", "5000000000001", "5000000000123", "5010000000035|Milk 2L|10|1.25|12.50|0|0.00", "5010000000042|Kitchen Roll|4|2.00|8.00|20|1.60"),
                EdiMessage("381", "ECRN2", "5000000000001", "5000000000123", "5010000000035|Milk 2L|-2|1.25|-2.50|0|0.00"))
            Dim invoice = Component.ImportVALVIDORFile(file, "E1", #3/15/2024#, EDISuppliers.Fetch("EDIF"))

            Assert.Equal("The file was imported successfully.", LastShown())
            Assert.Equal(2, invoice.Documents.Count)
            Dim docs = db.Rows("select DocumentNumber, FCDocumentTypeID, FCSupplierCode, TotalNetValue, TotalTaxValue, VMEShopCode, DeliveryDocumentNumber, SysNotes from FCInvoiceCredit order by 1")
            Assert.Equal({"ECRN2", "2", "EDIF", "-2.5", "0", "SHOP1", "DEL1", "e1.edi"}, docs(0).ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal({"EINV1", "1", "EDIF", "20.5", "1.6", "SHOP1", "DEL1", "e1.edi"}, docs(1).ItemArray.Select(Function(v) CStr(v)))
            ' The credit's line reuses the item the invoice created (same supplier item code).
            Assert.Equal(3L, db.Scalar("select count(*) from FCInvoiceCreditLine where FCStockItemID > 0"))
            Assert.Equal({"5010000000035", "5010000000042"}, db.Rows("select SupplierItemCode from FCStockItem2 where SourceID = 9 order by 1").Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItemConfirmation"))
        End Using
    End Sub

    <Fact>
    Public Sub EDIFact_FailedMessagesAreRolledBackAndTheRestKept()
        Using db As New ShopDatabase()
            Setup(db)
            db.Exec("insert into ParamRecord values ('EDIFACT_SHOP_MAP', 'P1=SHOP1')")
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'DUP')")
            Dim m As New EDIFactImportManager(EDISuppliers.Fetch("EDIF"))
            Assert.False(m.ImportFile(EdiFile(db, "e2.edi",
                EdiMessage("380", "DUP", "5000000000001", "P1", "A1|Milk|1|1.00|1.00|0|0.00"),
                EdiMessage("220", "ORD1", "5000000000001", "P1", "A1|Milk|1|1.00|1.00|0|0.00"),
                EdiMessage("380", "OK1", "5000000000001", "P1", "A1|Milk|1|1.00|1.00|0|0.00"),
                EdiMessage("380", "NOSHOP", "5000000000001", "P9", "A1|Milk|1|1.00|1.00|0|0.00"),
                EdiMessage("380", "BADQTY", "5000000000001", "P1", "A2|Milk|x|1.00|1.00|0|0.00"),
                EdiMessage("380", "NOSUP", "777", "P1", "A1|Milk|1|1.00|1.00|0|0.00")), "E2", Today))
            Dim errs As String = Messages(m.Errors)
            For Each text As String In {"already imported", "Invalid EDI Message Type: 220", "[P9] Not found in mapping", "'777' was not found"}
                Assert.Contains(text, errs)
            Next
            Assert.Equal(5, m.Errors.Count)
            Assert.Equal("OK1", db.Scalar("select group_concat(DocumentNumber) from FCInvoiceCredit where FCSupplierCode = 'EDIF'"))
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItem2"))   ' BADQTY's new item A2 rolled back

            ' A file of which no message goes in fails with a file-level error.
            Assert.Null(Component.ImportVALVIDORFile(EdiFile(db, "e3.edi", EdiMessage("380", "OK1", "5000000000001", "P1", "A1|Milk|1|1.00|1.00|0|0.00")), "E3", Today, EDISuppliers.Fetch("EDIF")))
            Assert.Equal("The file import failed. Please review the errors that follow.", LastShown())
        End Using
    End Sub

    <Fact>
    Public Sub EDIFactFile_GroupsSegmentsIntoMessagesAndLines()
        Using db As New ShopDatabase()
            Dim f As New EDIFactFile(db.WriteFile("p.edi", "UNB+UNOA:3+S1+R1'", "UNH+1+INVOIC'", "BGM+380+N1'", "LIN+1++C1:EN'", "QTY+47:5'", "LIN+2++C2:EN'", "UNS+S'", "MOA+77:9'", "UNT+8+1'", "UNH+2+INVOIC'", "UNT+2+2'"))
            Assert.Equal(2, f.Messages.Count)
            Assert.Equal("S1", f.GetLine("UNB").GetValue(2))
            Dim docLines = f.Messages(0).DocLines
            Assert.Equal(2, docLines.Count)                                  ' BGM before the first LIN and MOA after UNS are left out
            Assert.Equal({"LIN", "QTY"}, docLines(0).Lines.Select(Function(l) l.Type))
            Assert.Equal("5", docLines(0).Lines.GetLine("QTY", "47").GetValue(1, 1))
            Assert.Equal("", docLines(0).Lines.GetLine("LIN").GetValue(3, 5))    ' a missing sub-value reads empty
            Assert.Throws(Of Exception)(Function() docLines(1).Lines.GetLine("QTY"))
            Assert.Empty(f.Messages(1).DocLines)
        End Using
    End Sub

    <Fact>
    Public Sub GetEDISupplierFromFile_MatchesEachFormatByItsOwnRule()
        Using db As New ShopDatabase()
            Setup(db)
            Assert.Equal("CELT", Component.GetEDISupplierFromFile(Celtrino(db, "X1", "380", "5012345678903", "0", "0")).FCEDISupplierCode)
            Assert.Null(Component.GetEDISupplierFromFile(Celtrino(db, "X2", "380", "111", "0", "0")))
            Assert.Equal("EDIF", Component.GetEDISupplierFromFile(EdiFile(db, "a.edi")).FCEDISupplierCode)
            Assert.Equal("INVC", Component.GetEDISupplierFromFile(db.WriteFile("XINV_01.CSV", "a,b")).FCEDISupplierCode)
            ' With a single EDI supplier the file is not looked at.
            db.Exec("delete from FCEDISupplier where FCEDISupplierCode <> 'MELR'")
            Assert.Equal("MELR", Component.GetEDISupplierFromFile(db.WriteFile("any.txt", "x")).FCEDISupplierCode)
        End Using
    End Sub

    <Fact>
    Public Sub EDIFileImportCollection_ListsCsvThenXmlThenEdiFilesWithTheirSuppliers()
        Using db As New ShopDatabase()
            Setup(db)
            Dim folder As String = Path.Combine(db.Folder, "in")
            EdiFile(db, "in/e5.edi")
            Celtrino(db, "in/c7", "380", "5012345678903", "0", "0")
            db.WriteFile("in/inv_3.csv", "a,b")
            db.WriteFile("in/notes.txt", "x")
            Dim list As New EDIFileImportCollection(folder)
            Assert.Equal({"inv_3.csv|INVC|inv_3", "c7.xml|CELT|c7", "e5.edi|EDIF|e5"},
                         list.Select(Function(i) Path.GetFileName(i.FileName) & "|" & i.EDISupplierCode & "|" & i.InvoiceNumber))
            Assert.All(list, Sub(i) Assert.Equal("Ready for import", i.StatusString))
        End Using
    End Sub

    <Fact>
    Public Sub ImportMelrirelFile_WritesInvoiceWithSurchargedAndWeightedLines()
        Using db As New ShopDatabase()
            Setup(db)
            Dim header As String = db.WriteFile("rlinh0315.txt", MelHeader("C100", "MEL01", "00045001", "INV", "15/03/24"))
            db.WriteFile("rlind0315.txt", MelLine("00045001", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 2, "", 9D, 0.6D, 20D),
                         MelLine("00045002", 1, "005", "1111111", "5010000000011", "Other invoice", 1, 1, "", 1D, 0D, 0D),
                         MelLine("00045001", 2, "012", "7654321", "2000000000121", "Ham (kg)", 1, 1, "00002500", 3D, 0.5D, 0D))
            Dim invoices = Component.ImportMelrirelFile(header, EDISuppliers.Fetch("MELR"))

            Assert.Equal("The file was imported successfully.", LastShown())
            Assert.Single(invoices)
            Dim s As DataRow = db.Rows("select * from FCSupplierInvoice").Cast(Of DataRow).Single()
            Assert.Equal({"00045001", "MELR", "rlinh0315.txt", "202411"}, {s("DocumentNumber"), s("FCEDISupplierCode"), s("SourceFileName"), s("WeekNumber")})
            Assert.Equal({26.6D, 3.72D}, {Dec(s("TotalNetValue")), Dec(s("TotalTaxValue"))})
            Dim h As DataRow = db.Rows("select * from FCInvoiceCredit").Cast(Of DataRow).Single()
            Assert.Equal({"1", "MELR", "45001", s("FCSupplierInvoiceID").ToString(), "2024-03-15"}, {CStr(h("FCDocumentTypeID")), h("FCSupplierCode"), h("DeliveryDocumentNumber"), CStr(h("FCSupplierInvoiceID")), CDate(h("DocumentDate")).ToString("yyyy-MM-dd")})
            ' Cheddar: 9.00 + 0.60 surcharge / 2 cases; ham: 3.00 + 0.50 / 2.5 kg, quantity in kg.
            Dim lines = db.Rows("select ItemCode, CaseQuantity, LineQuantity, ItemUnitPrice, LineNetValue, LineTaxValue, TaxCode from FCInvoiceCreditLine order by LineNumber")
            Assert.Equal({"1234567", "6", "2", "9.3", "18.6", "3.72", "T1"}, lines(0).ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal({"7654321", "1", "2.5", "3.2", "8", "0", "T0"}, lines(1).ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal({"501000000005", "200000000012"}, db.Rows("select BarCode from FCStockItem2 order by FCStockItemID").Cast(Of DataRow).Select(Function(r) CStr(r(0))))
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "rlind0315.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportMelrirelFiles_ImportsEveryHeaderFileAndSkipsImportedInvoices()
        Using db As New ShopDatabase()
            Setup(db)
            Dim folder As String = Path.Combine(db.Folder, "mel")
            db.WriteFile("mel/x_rlinh1.dat", MelHeader("C100ALT", "MEL01", "INV1", "INV", "15/03/24"), MelHeader("C100", "MEL01", "CRN2", "CRN", "16/03/24"))
            db.WriteFile("mel/x_rlind1.dat", MelLine("INV1", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 1, "", 9D, 0D, 20D), MelLine("CRN2", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 1, "", 9D, 0D, 20D))
            db.WriteFile("mel/rlinh2.txt", MelHeader("C100", "MEL01", "INV1", "INV", "15/03/24"))
            db.WriteFile("mel/rlind2.txt", MelLine("INV1", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 1, "", 9D, 0D, 20D))
            Dim invoices = Component.ImportMelrirelFiles(folder, EDISuppliers.Fetch("MELR"))

            Assert.Equal("The file was imported successfully.", LastShown())
            Assert.Equal({"CRN2", "INV1"}, invoices.Select(Function(i) i.DocumentNumber).OrderBy(Function(n) n))
            Assert.Equal("CRN2:2,INV1:1", db.Scalar("select group_concat(DocumentNumber || ':' || FCDocumentTypeID) from (select * from FCInvoiceCredit order by DocumentNumber)"))
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItem2"))    ' the second line finds the item the first created
            Assert.Empty(Directory.GetFiles(folder))                          ' all four files archived
            Assert.Throws(Of Exception)(Function() Component.ImportMelrirelFiles(folder, EDISuppliers.Fetch("MELR")))
        End Using
    End Sub

    <Fact>
    Public Sub Melrirel_FailingInvoicesAreReportedAndNotSaved()
        Using db As New ShopDatabase()
            Setup(db)
            db.Exec("update FCParameter set InvoiceImportNominalMapSource = 1")
            db.Exec("insert into FCWholesalerNominalMap (CompanyID, WholesalerReference, AllowancePc, NominalCode) values (1, '05', 2.5, '4000')")
            db.Exec("insert into ParamRecord values ('FC.Melrirel.Import.Ignore', 'DEPOSIT,BAG')")
            Dim header As String = db.WriteFile("rlinh9.txt", MelHeader("C999", "MEL01", "A1", "INV", "15/03/24"), MelHeader("C100", "XXXXX", "A2", "INV", "15/03/24"),
                                                MelHeader("C100", "MEL01", "A3", "INV", "15/03/24"), MelHeader("C100", "MEL01", "A4", "INV", "15/03/24"))
            Dim m As New MelrirelImportManager(EDISuppliers.Fetch("MELR"))
            Assert.False(m.ImportFile(header, True))          ' no lines file yet
            Assert.Contains("line details could not be found", Messages(m.Errors))

            db.WriteFile("rlind9.txt", MelLine("A1", 1, "005", "1", "501", "x", 1, 1, "", 1D, 0D, 0D), MelLine("A2", 1, "005", "2", "502", "x", 1, 1, "", 1D, 0D, 0D),
                         MelLine("A3", 1, "077", "3", "503", "x", 1, 1, "", 1D, 0D, 0D),
                         MelLine("A4", 1, "005", "4", "504", "x", 1, 2, "", 1D, 0D, 0D), MelLine("A4", 2, "005", "DEPOSIT", "", "x", 1, 1, "", 1D, 0D, 0D))
            m = New MelrirelImportManager(EDISuppliers.Fetch("MELR"))
            Assert.False(m.ImportFile(header, True))
            Dim errs As String = Messages(m.Errors)
            For Each text As String In {"'C999' do not match", "'XXXXX' was not found", "Commodity group [77]"}
                Assert.Contains(text, errs)
            Next
            ' Only A4 is saved, without its ignored DEPOSIT line, with the mapped nominal and allowance; the files stay for a retry.
            Dim line As DataRow = db.Rows("select d.DocumentNumber, l.NominalCode, l.LineDiscountValue, l.LineNetValue from FCInvoiceCredit d join FCInvoiceCreditLine l on l.FCInvoiceCreditID = d.FCInvoiceCreditID").Cast(Of DataRow).Single()
            Assert.Equal({"A4", "4000", "0.05", "2"}, line.ItemArray.Select(Function(v) CStr(v)))
            Assert.Equal({"A4"}, m.SupplierInvoices.Select(Function(i) i.DocumentNumber))
            Assert.True(IO.File.Exists(header))

            ' Run again, not silent: A4 is reported as already imported.
            m = New MelrirelImportManager(EDISuppliers.Fetch("MELR"))
            m.ImportFile(header, False)
            Assert.Contains("Invoice was already imported!", Messages(m.Warnings))
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

End Class
