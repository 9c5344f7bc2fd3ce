Imports System.IO
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>EDI files: Celtrino XML, EDIFACT, Melrirel; a file's EDI supplier; a folder's import list.</summary>
Public Class EDIImportTests

    ''' <summary>
    ''' CEL is the Celtrino supplier's VALVIDORSupplierCode, the ID in the CELT check rule and the
    ''' EndpointID written into matching Celtrino files; EDI is the sender in every EDIFACT file's
    ''' UNB segment, the ID in the EDIF check rule and the usual NAD+SU supplier.
    ''' </summary>
    Private Const CEL As String = "5012345678903", EDI As String = "5000000000001"
    ''' <summary>
    ''' These are the texts the Component import calls leave as the last message shown, and
    ''' LastShown reads them back.
    ''' </summary>
    Private Const OK As String = "The file was imported successfully.", FAILED As String = "The file import failed. Please review the errors that follow."

    ''' <summary>
    ''' Company 1 gets three suppliers (CELT keyed by CEL, EDIF with an empty code, MELR keyed by
    ''' MEL01), four EDI suppliers with their file check rules, and two tax rates; the expected rows
    ''' show a rate of 20 becoming T1 and a rate of 0 becoming T0.
    ''' </summary>
    Private Shared Sub Setup(db As ShopDatabase)
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, SupplierShortName, VALVIDORSupplierCode) values " &
                "(1, 'CELT', 'Celtrino', 'Celt', @p0), (1, 'EDIF', 'Dairy', 'Dairy', ''), (1, 'MELR', 'Melrirel', 'Mel', 'MEL01')", CEL)
        ' The || joins the parameter onto the rule text in SQL, so the EDIF and CELT rules end
        ' with the EDI and CEL values; INVC matches by file name and extension, and MELR has no
        ' rule.
        db.Exec("insert into FCEDISupplier (CompanyID, FCEDISupplierCode, FileCheckExpression) values (1, 'EDIF', 'FORMAT=EDIFACT;ID=' || @p0), " &
                "(1, 'INVC', 'NAME=inv_;EXT=csv'), (1, 'MELR', ''), (1, 'CELT', 'FORMAT=CELTRINO;ID=' || @p1)", EDI, CEL)
        db.Exec("insert into FCTaxRate (CompanyID, TaxCode, TaxRate, IntegrationTaxName) values (1, 'T1', 20, 'Standard'), (1, 'T0', 0, 'Zero')")
    End Sub

    ''' <summary>
    ''' Flattens a query's result to one string, with fields joined by "|" and rows by ";", so one
    ''' Assert.Equal checks a whole table; the row order is whatever the query gives, which is why
    ''' the tests use order by clauses.
    ''' </summary>
    Private Shared Function Vals(db As ShopDatabase, sql As String) As String
        Return String.Join(";", db.Rows(sql).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    Private Shared Function Sup(code As String) As EDISupplier
        Return EDISuppliers.Fetch(code)
    End Function

    Private Shared Function LastShown() As String
        Return MyMessageBox.Shown(MyMessageBox.Shown.Count - 1)
    End Function

    ''' <summary>
    ''' Joins the messages of a manager's Errors or Warnings with " | " so Assert.Contains can find
    ''' one message among many; each item must be an Exception or the cast throws.
    ''' </summary>
    Private Shared Function Messages(list As IEnumerable) As String
        Return String.Join(" | ", list.Cast(Of Exception)().Select(Function(e) e.Message))
    End Function

    ''' <summary>Lines: "barcode|buyer code|description|qty|price|net|rate|tax"; 381 = credit note.</summary>
    Private Shared Function Celtrino(db As ShopDatabase, number As String, typeCode As String, endpoint As String, net As String, tax As String, ParamArray lines() As String) As String
        ' In UBL order: the document's TaxTotal before its lines; a line's TaxSubtotal beside its TaxAmount.
        Dim k As String = If(typeCode = "381", "CreditNote", "Invoice")
        ' The tests read these header fields back: the ID becomes the document number and PO77 the
        ' delivery document number, and the supplier is looked up by the EndpointID, so an
        ' endpoint other than CEL gives "was not found"; TaxTotal and LegalMonetaryTotal carry the
        ' file's tax and net, which the import checks against the lines.
        Dim x As String = String.Format("<{0} xmlns:cac='c' xmlns:cbc='b'>", k) & E("cbc:ID", number) & E("cbc:IssueDate", "2024-03-15") & E("cbc:" & k & "TypeCode", typeCode) &
            E("cac:OrderReference.cbc:ID", "PO77") & E("cac:AccountingSupplierParty.cac:Party", E("cbc:EndpointID", endpoint) & E("cac:PartyName.cbc:Name", "Celtrino")) &
            E("cac:Delivery", E("cbc:ActualDeliveryDate", "2024-03-14") & E("cac:DeliveryParty.cac:PartyIdentification.cbc:ID", "C100")) & E("cac:TaxTotal.cbc:TaxAmount", tax) &
            E("cac:LegalMonetaryTotal.cbc:LineExtensionAmount", net)
        ' Each line's fields map as follows: the barcode goes to StandardItemIdentification and
        ' the buyer code to BuyersItemIdentification, followed by the description, quantity, net,
        ' tax rate as Percent, tax and price; line IDs run L1, L2 and so on, and the seller's code
        ' is S plus the line's index.
        For i As Integer = 0 To lines.Length - 1
            Dim f() As String = lines(i).Split("|"c)
            x &= E("cac:" & k & "Line", E("cbc:ID", "L" & (i + 1)) & E("cbc:" & If(k = "Invoice", "Invoiced", "Credited") & "Quantity", f(3)) & E("cbc:LineExtensionAmount", f(5)) &
                E("cac:TaxTotal", E("cbc:TaxAmount", f(7)) & E("cac:TaxSubtotal.cac:TaxCategory.cbc:Percent", f(6))) & E("cac:Price.cbc:PriceAmount", f(4)) &
                E("cac:Item", E("cbc:Description", f(2)) & E("cac:BuyersItemIdentification.cbc:ID", f(1)) & E("cac:SellersItemIdentification.cbc:ID", "S" & i) & E("cac:StandardItemIdentification.cbc:ID", f(0))))
        Next
        ' The file name is the document number plus .xml, so a number such as "in/c7" writes
        ' c7.xml under the in folder; the import calls take the path that is returned.
        Return db.WriteFile(number & ".xml", x & "</" & k & ">")
    End Function

    ''' <summary>Elements nested along a dotted path.</summary>
    Private Shared Function E(path As String, value As String) As String
        Dim tags() As String = path.Split("."c)
        Return String.Concat(tags.Select(Function(t) "<" & t & ">")) & value & String.Concat(tags.Reverse().Select(Function(t) "</" & t & ">"))
    End Function

    ''' <summary>One EDIFACT message; lines are "item code|description|qty|price|net|rate|tax".</summary>
    Private Shared Function EdiMessage(type As String, number As String, supplierId As String, party As String, ParamArray lines() As String) As String()
        ' Each segment ends with the apostrophe terminator; RFF+DQ:DEL1 gives the expected
        ' delivery document number DEL1, NAD+SU carries the supplier ID (777 is reported as not
        ' found) and NAD+DP carries the party that the shop map turns into a shop code.
        Dim m As New List(Of String) From {"UNH+1+INVOIC'", "BGM+" & type & "+" & number & "+9'", "DTM+137:20240315:102'", "RFF+DQ:DEL1'", "NAD+SU+" & supplierId & "::9'", "NAD+DP+" & party & "::9'"}
        For i As Integer = 0 To lines.Length - 1
            Dim f() As String = lines(i).Split("|"c)
            ' For "A1|Milk|1|1.00|1.00|0|0.00" the segments are LIN+1++A1:EN', an IMD with Milk,
            ' QTY+47:1', MOA+203:1.00' for the net, PRI+AAB:1.00', a TAX with rate 0 and
            ' MOA+124:0.00' for the tax.
            m.AddRange({String.Format("LIN+{0}++{1}:EN'", i + 1, f(0)), "IMD+F++:::" & f(1) & "'", "QTY+47:" & f(2) & "'", "MOA+203:" & f(4) & "'", "PRI+AAB:" & f(3) & "'", "TAX+7+VAT+++:::" & f(5) & "+S'", "MOA+124:" & f(6) & "'"})
        Next
        ' UNT's segment count is fixed at 9, whatever the message holds.
        m.AddRange({"UNS+S'", "UNT+9+1'"})
        Return m.ToArray()
    End Function

    ''' <summary>
    ''' The UNA and UNB envelope is written even when there are no messages, and UNB names EDI as
    ''' the sender, which is what lets the EDIF rule recognise a file such as a.edi.
    ''' </summary>
    Private Shared Function EdiFile(db As ShopDatabase, name As String, ParamArray messages()() As String) As String
        Dim all As New List(Of String) From {"UNA:+.? '", "UNB+UNOA:3+" & EDI & "+5000000000099+240315:1200+1'"}
        For Each m As String() In messages : all.AddRange(m) : Next
        all.Add("UNZ+1+1'")
        Return db.WriteFile(name, all.ToArray())
    End Function

    ''' <summary>
    ''' The fields are pairs of a 1-based column and a text; each text is copied over a line of
    ''' spaces starting at its column, so Fixed(6, 1, "AB", 4, "C") gives "AB C  "; a text that runs
    ''' past width throws, and where pairs overlap the later one wins.
    ''' </summary>
    Private Shared Function Fixed(width As Integer, ParamArray fields() As Object) As String
        Dim b() As Char = New String(" "c, width).ToCharArray()
        For i As Integer = 0 To fields.Length - 1 Step 2
            Dim t As String = CStr(fields(i + 1))
            t.CopyTo(0, b, CInt(fields(i)) - 1, t.Length)
        Next
        Return New String(b)
    End Function

    ''' <summary>
    ''' A 320-column Melrirel header: the client at column 1 (C999 is reported as not matching), the
    ''' supplier code at 6 (looked up against MEL01), the invoice number at 11, the type INV or CRN
    ''' at 19 and the date as dd/MM/yy at 30.
    ''' </summary>
    Private Shared Function MelHeader(client As String, supplier As String, invoice As String, type As String, day As String) As String
        Return Fixed(320, 1, client, 6, supplier, 11, invoice, 19, type, 22, "PO1", 28, "11", 30, day)
    End Function

    ''' <summary>A Melrirel line: weight is "kkkkkggg" for a weighted item, "" otherwise.</summary>
    Private Shared Function MelLine(invoice As String, no As Integer, group As String, code As String, barcode As String, desc As String,
                                    pack As Integer, qty As Integer, weight As String, cost As Decimal, surcharge As Decimal, tax As Decimal) As String
        ' A 280-column line: the invoice number at column 1 ties it to its header, followed by the
        ' line number, the commodity group at 13, the item code at 16 and 23, the barcode,
        ' description, pack size and quantity, the weighted flag at 130 (1 only when a weight is
        ' given), the weight at 131, the unit cost at 155, the surcharge at 195 and the tax rate
        ' at 267.
        Return Fixed(280, 1, invoice, 9, no.ToString("0000"), 13, group, 16, code, 23, code, 30, barcode, 59, desc, 110, pack.ToString("0000"), 119, qty.ToString("00000"),
                     130, If(weight = "", "0", "1"), 131, If(weight = "", "00000000", weight), 155, cost.ToString("00000.00"), 195, surcharge.ToString("00000.00"), 267, tax.ToString("00.00"))
    End Function

    <Fact>
    Public Sub ImportVALVIDORFile_Celtrino_WritesDocumentLinesAndNewItems()
        Using db As New ShopDatabase()
            Setup(db)
            ' The two lines sum to the header's totals: net 12.00 + 12.00 = 24.00 and tax 2.40 +
            ' 0.00 = 2.40; the first line has a 14-digit barcode and a buyer code, the second an
            ' empty buyer code and a zero rate.
            Dim file As String = Celtrino(db, "INV2001", "380", CEL, "24.00", "2.40",
                                          "05010000000011|OJ1L|Orange Juice|12|1.00|12.00|20|2.40", "5010000000028||Bread|6|2.00|12.00|0|0.00")
            Dim invoice As SupplierInvoice = Component.ImportVALVIDORFile(file, "INV2001", #3/15/2024#, Sup("CELT"))

            Assert.Equal(OK, LastShown())
            Assert.Single(invoice.Documents)
            ' An FCSupplierInvoiceID of 0 shows that the document is not tied to a saved header.
            Assert.Equal("INV2001|CELT|PO77|24|2.4|0", Vals(db, "select DocumentNumber, FCSupplierCode, DeliveryDocumentNumber, TotalNetValue, TotalTaxValue, FCSupplierInvoiceID from FCInvoiceCredit"))
            Assert.Equal(0L, db.Scalar("select count(*) from FCSupplierInvoice"))  ' header kept unsaved (EDIImportCreateHeaderForEachFile off)
            ' Traced: 05010000000011 is stored as 501000000001 and 5010000000028 as 501000000002,
            ' with any leading zero and the last digit dropped; the line without a buyer code gets
            ' an empty ItemCode, and both new items get SourceID 2.
            Assert.Equal("OJ1L|T1|1|501000000001|2;|T0|2|501000000002|2",
                         Vals(db, "select l.ItemCode, l.TaxCode, l.UnitIdentifier, s.BarCode, s.SourceID from FCInvoiceCreditLine l join FCStockItem2 s on s.FCStockItemID = l.FCStockItemID order by l.LineNumber"))
            ' Two confirmations, matching the two items the file created.
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItemConfirmation"))
            ' The imported file ends up in the archive folder.
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "INV2001.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub Celtrino_TotalsMismatchFixesHeaderAndDuplicateIsSkipped_BothWarnings()
        Using db As New ShopDatabase()
            Setup(db)
            ' The header's net of 30.00 disagrees with the single line's 12.00; the import still
            ' succeeds but gives a Totals Mismatch warning, and the saved net is taken from the
            ' line.
            Dim l As String = "501|A|Juice|12|1.00|12.00|20|2.40", m As New CeltrinoImportManager(Sup("CELT"))
            Assert.True(m.ImportFile(Celtrino(db, "INV1", "380", CEL, "30.00", "2.40", l), "INV1", Today))
            Assert.Contains("Totals Mismatch", Messages(m.Warnings))
            Assert.Equal("12", Vals(db, "select TotalNetValue from FCInvoiceCredit"))

            m = New CeltrinoImportManager(Sup("CELT"))
            ' The same document number is imported again with a fresh manager: this gives a
            ' warning and still succeeds, but no second document or line is written.
            Assert.True(m.ImportFile(Celtrino(db, "INV1", "380", CEL, "12.00", "2.40", l), "INV1", Today))
            Assert.Contains("already exists", Messages(m.Warnings))
            Assert.Equal("1|1", Vals(db, "select (select count(*) from FCInvoiceCredit), (select count(*) from FCInvoiceCreditLine)"))
        End Using
    End Sub

    <Fact>
    Public Sub Celtrino_CreditSignAndUnknownSupplier_FailTheWholeFile()
        Using db As New ShopDatabase()
            Setup(db)
            ' A credit line with a positive gross fails the file; nothing stays.
            Assert.Null(Component.ImportVALVIDORFile(Celtrino(db, "CR1", "381", CEL, "5.00", "0.00", "501|A|Juice|5|1.00|5.00|0|0.00"), "CR1", Today, Sup("CELT")))
            Assert.Equal(FAILED, LastShown())
            ' Neither the document nor the new stock item of the failed credit is kept.
            Assert.Equal("0|0", Vals(db, "select (select count(*) from FCInvoiceCredit), (select count(*) from FCStockItem2)"))

            ' With a negative quantity and net, the same credit note imports as a Credit document
            ' and keeps the quantity as -5.
            Dim credit = Component.ImportVALVIDORFile(Celtrino(db, "CR2", "381", CEL, "-5.00", "0.00", "501|A|Juice|-5|1.00|-5.00|0|0.00"), "CR2", Today, Sup("CELT"))
            Assert.Equal(FCDocumentTypeEnum.Credit, credit.Documents(0).DocumentType)
            Assert.Equal("-5", Vals(db, "select LineQuantity from FCInvoiceCreditLine"))

            Dim m As New CeltrinoImportManager(Sup("CELT"))
            ' Endpoint 999 matches no supplier, so the file fails with an error naming the
            ' endpoint and the supplier's name.
            Assert.False(m.ImportFile(Celtrino(db, "INV9", "380", "999", "1.00", "0.00", "501|A|Juice|1|1.00|1.00|0|0.00"), "INV9", Today))
            Assert.Contains("'999' [Celtrino] was not found", Messages(m.Errors))
            ' Only CR2 remains.
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

    <Fact>
    Public Sub ImportVALVIDORFile_EDIFact_WritesEachMessageAsADocument()
        Using db As New ShopDatabase()
            Setup(db)
            ' The company-prefixed map gives party 5000000000123 the shop SHOP1; the global map
            ' holds no entry for that party.
            db.Exec("insert into ParamRecord values ('1_EDIFACT_SHOP_MAP', '5000000000123=SHOP1'), ('EDIFACT_SHOP_MAP', 'x=GLOBAL')")
            ' No header totals are written, so the totals come from the lines: the invoice's net
            ' is 12.50 + 8.00 = 20.50 with tax 1.60 from the Kitchen Roll line alone, and the
            ' credit's net is -2.50 with no tax.
            Dim file As String = EdiFile(db, "e1.edi",
                EdiMessage("380", "EINV1", EDI, "5000000000123", "5010000000035|Milk 2L|10|1.25|12.50|0|0.00", "5010000000042|Kitchen Roll|4|2.00|8.00|20|1.60"),
                EdiMessage("381", "ECRN2", EDI, "5000000000123", "5010000000035|Milk 2L|-2|1.25|-2.50|0|0.00"))
            Dim invoice = Component.ImportVALVIDORFile(file, "E1", #3/15/2024#, Sup("EDIF"))

            Assert.Equal(OK, LastShown())
            Assert.Equal(2, invoice.Documents.Count)
            ' The rows are ordered by document number, so the credit ECRN2 (type 2) comes first;
            ' DEL1 comes from the RFF segment and SysNotes holds the file name.
            Assert.Equal("ECRN2|2|EDIF|-2.5|0|SHOP1|DEL1|e1.edi;EINV1|1|EDIF|20.5|1.6|SHOP1|DEL1|e1.edi",
                         Vals(db, "select DocumentNumber, FCDocumentTypeID, FCSupplierCode, TotalNetValue, TotalTaxValue, VMEShopCode, DeliveryDocumentNumber, SysNotes from FCInvoiceCredit order by 1"))
            ' The credit reuses the item the invoice created.
            Assert.Equal("1|5010000000035;2|5010000000042;1|5010000000035", Vals(db, "select l.LineNumber, s.SupplierItemCode from FCInvoiceCreditLine l join FCStockItem2 s on s.FCStockItemID = l.FCStockItemID and s.SourceID = 9 order by l.FCInvoiceCreditLineID"))
            ' Two confirmations, matching the two items created, since the credit created none.
            Assert.Equal(2L, db.Scalar("select count(*) from FCStockItemConfirmation"))
        End Using
    End Sub

    <Fact>
    Public Sub EDIFact_FailedMessagesAreRolledBackAndTheRestKept()
        Using db As New ShopDatabase()
            Setup(db)
            ' Only the global map exists here and it knows P1 alone, so party P9 has no shop.
            db.Exec("insert into ParamRecord values ('EDIFACT_SHOP_MAP', 'P1=SHOP1')")
            ' An existing document numbered DUP makes the first message a duplicate.
            db.Exec("insert into FCInvoiceCredit (CompanyID, DocumentNumber) values (1, 'DUP')")
            Dim m As New EDIFactImportManager(Sup("EDIF"))
            Dim line As String = "A1|Milk|1|1.00|1.00|0|0.00"
            ' There are six messages and each fails for its own reason except OK1: a duplicate, an
            ' order (type 220), an unknown party, a non-numeric quantity and an unknown supplier
            ' 777.
            Assert.False(m.ImportFile(EdiFile(db, "e2.edi", EdiMessage("380", "DUP", EDI, "P1", line), EdiMessage("220", "ORD1", EDI, "P1", line),
                EdiMessage("380", "OK1", EDI, "P1", line), EdiMessage("380", "NOSHOP", EDI, "P9", line),
                EdiMessage("380", "BADQTY", EDI, "P1", "A2|Milk|x|1.00|1.00|0|0.00"), EdiMessage("380", "NOSUP", "777", "P1", line)), "E2", Today))
            Dim errs As String = Messages(m.Errors)
            For Each text As String In {"already imported", "Invalid EDI Message Type: 220", "[P9] Not found in mapping", "'777' was not found"}
                Assert.Contains(text, errs)
            Next
            ' One error for each of the five failed messages; ImportFile returned False even
            ' though OK1 was saved.
            Assert.Equal(5, m.Errors.Count)
            ' Only OK1 stays; BADQTY's new item A2 is rolled back with its header.
            Assert.Equal("OK1|A1", Vals(db, "select (select group_concat(DocumentNumber) from FCInvoiceCredit where FCSupplierCode = 'EDIF'), (select group_concat(SupplierItemCode) from FCStockItem2)"))

            ' No document imported: the file fails.
            Assert.Null(Component.ImportVALVIDORFile(EdiFile(db, "e3.edi", EdiMessage("380", "OK1", EDI, "P1", line)), "E3", Today, Sup("EDIF")))
            ' The file's only message is OK1, which the previous run saved, so nothing is
            ' imported.
            Assert.Equal(FAILED, LastShown())
        End Using
    End Sub

    <Fact>
    Public Sub EDIFactFile_GroupsSegmentsIntoMessagesAndLines()
        Using db As New ShopDatabase()
            ' Message 1 holds a BGM, two LIN groups (only the first with a QTY), a UNS and a
            ' trailing MOA; message 2 holds only its UNH and UNT.
            Dim f As New EDIFactFile(db.WriteFile("p.edi", "UNB+UNOA:3+S1+R1'", "UNH+1+INVOIC'", "BGM+380+N1'", "LIN+1++C1:EN'", "QTY+47:5'", "LIN+2++C2:EN'", "UNS+S'", "MOA+77:9'", "UNT+8+1'", "UNH+2+INVOIC'", "UNT+2+2'"))
            Assert.Equal(2, f.Messages.Count)
            Dim docLines = f.Messages(0).DocLines
            ' Segments before the first LIN and after UNS are left out.
            Assert.Equal("LIN QTY|LIN", String.Join("|", docLines.Select(Function(d) String.Join(" ", d.Lines.Select(Function(l) l.Type)))))
            ' QTY+47:5 splits into QTY and 47:5; GetLine finds the QTY whose qualifier is 47, and
            ' component 1 of element 1 is 5.
            Assert.Equal("5", docLines(0).Lines.GetLine("QTY", "47").GetValue(1, 1))
            ' Element 3 of LIN+1++C1:EN is C1:EN, which has no component 5, and asking for one
            ' gives an empty string rather than an error.
            Assert.Equal("", docLines(0).Lines.GetLine("LIN").GetValue(3, 5))
            ' The second LIN group has no QTY, so GetLine throws.
            Assert.Throws(Of Exception)(Function() docLines(1).Lines.GetLine("QTY"))
            ' A message without any LIN has no lines.
            Assert.Empty(f.Messages(1).DocLines)
        End Using
    End Sub

    <Fact>
    Public Sub GetEDISupplierFromFile_MatchesEachFormatByItsOwnRule()
        Using db As New ShopDatabase()
            Setup(db)
            ' The endpoint CEL matches the ID in the CELT rule.
            Assert.Equal("CELT", Component.GetEDISupplierFromFile(Celtrino(db, "X1", "380", CEL, "0", "0")).FCEDISupplierCode)
            ' An endpoint that no rule names gives Nothing.
            Assert.Null(Component.GetEDISupplierFromFile(Celtrino(db, "X2", "380", "111", "0", "0")))
            ' A file with only the envelope still matches EDIF by its UNB sender.
            Assert.Equal("EDIF", Component.GetEDISupplierFromFile(EdiFile(db, "a.edi")).FCEDISupplierCode)
            ' XINV_01.CSV matches the INVC rule NAME=inv_;EXT=csv despite the leading X and the
            ' upper case.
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
            ' Four files: an EDIFACT file, a Celtrino file (written as c7.xml), an INVC csv and a
            ' text file that no rule matches.
            EdiFile(db, "in/e5.edi")
            Celtrino(db, "in/c7", "380", CEL, "0", "0")
            db.WriteFile("in/inv_3.csv", "a,b")
            db.WriteFile("in/notes.txt", "x")
            Dim list As New EDIFileImportCollection(Path.Combine(db.Folder, "in"))
            ' The list holds the csv, then the xml, then the edi, leaves out notes.txt, and takes
            ' each invoice number from the file name without its extension.
            Assert.Equal({"inv_3.csv|INVC|inv_3", "c7.xml|CELT|c7", "e5.edi|EDIF|e5"}, list.Select(Function(i) String.Join("|", Path.GetFileName(i.FileName), i.EDISupplierCode, i.InvoiceNumber)))
        End Using
    End Sub

    <Fact>
    Public Sub ImportMelrirelFile_WritesInvoiceWithSurchargedAndWeightedLines()
        Using db As New ShopDatabase()
            Setup(db)
            ' The lines for this header go in a file with the same name but rlind in place of
            ' rlinh, as in every Melrirel test here.
            Dim header As String = db.WriteFile("rlinh0315.txt", MelHeader("C100", "MEL01", "00045001", "INV", "15/03/24"))
            ' The second line belongs to invoice 00045002, which has no header, and it does not
            ' appear in the result; the Ham weight 00002500 means 2 kg 500 g, so its quantity is
            ' 2.5.
            db.WriteFile("rlind0315.txt", MelLine("00045001", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 2, "", 9D, 0.6D, 20D),
                         MelLine("00045002", 1, "005", "1111111", "5010000000011", "Other", 1, 1, "", 1D, 0D, 0D),
                         MelLine("00045001", 2, "012", "7654321", "2000000000121", "Ham (kg)", 1, 1, "00002500", 3D, 0.5D, 0D))
            Dim invoices = Component.ImportMelrirelFile(header, Sup("MELR"))

            Assert.Equal(OK, LastShown())
            Assert.Single(invoices)
            ' Net: 9.30 × 2 = 18.60 plus 3.20 × 2.5 = 8.00 gives 26.60; tax: 20% of 18.60 gives
            ' 3.72; the date 15/03/24 gives week 202411, that is year 2024 and week 11.
            Assert.Equal("00045001|MELR|rlinh0315.txt|202411|26.6|3.72", Vals(db, "select DocumentNumber, FCEDISupplierCode, SourceFileName, WeekNumber, TotalNetValue, TotalTaxValue from FCSupplierInvoice"))
            ' The delivery document number drops the invoice number's leading zeros (00045001
            ' gives 45001), and the date is read as day, month, year.
            Assert.Equal("1|MELR|45001|1|2024-03-15|26.6", Vals(db, "select FCDocumentTypeID, FCSupplierCode, DeliveryDocumentNumber, FCSupplierInvoiceID, date(DocumentDate), TotalNetValue from FCInvoiceCredit"))
            ' Price: 9.00 + 0.60 surcharge / 2 cases; 3.00 + 0.50 / 2.5 kg (quantity in kg).
            Assert.Equal("1234567|6|2|9.3|18.6|3.72|T1|501000000005;7654321|1|2.5|3.2|8|0|T0|200000000012",
                         Vals(db, "select l.ItemCode, CaseQuantity, LineQuantity, ItemUnitPrice, LineNetValue, LineTaxValue, TaxCode, s.BarCode from FCInvoiceCreditLine l join FCStockItem2 s on s.FCStockItemID = l.FCStockItemID order by LineNumber"))
            ' The lines file also ends up in the archive folder.
            Assert.True(IO.File.Exists(Path.Combine(db.Folder, "archive", "rlind0315.txt")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportMelrirelFiles_ImportsEveryHeaderFileAndSkipsImportedInvoices()
        Using db As New ShopDatabase()
            Setup(db)
            Dim folder As String = Path.Combine(db.Folder, "mel")
            ' The same cheddar line is reused for every invoice, so all the lines share item
            ' 1234567.
            Dim cheddar As String = MelLine("INV1", 1, "005", "1234567", "5010000000059", "Cheddar", 6, 1, "", 9D, 0D, 20D)
            ' One header file holds two invoices and uses an x_ prefix and a .dat extension; the
            ' header in rlinh2 repeats INV1.
            db.WriteFile("mel/x_rlinh1.dat", MelHeader("C100", "MEL01", "INV1", "INV", "15/03/24"), MelHeader("C100", "MEL01", "CRN2", "CRN", "16/03/24"))
            db.WriteFile("mel/x_rlind1.dat", cheddar, cheddar.Replace("INV1", "CRN2"))
            db.WriteFile("mel/rlinh2.txt", MelHeader("C100", "MEL01", "INV1", "INV", "15/03/24"))
            db.WriteFile("mel/rlind2.txt", cheddar)
            Dim invoices = Component.ImportMelrirelFiles(folder, Sup("MELR"))

            Assert.Equal(OK, LastShown())
            ' Two documents, INV1 and CRN2.
            Assert.Equal(2, invoices.Count)
            ' INV1 once (the other copy is skipped silently); one item for all lines.
            Assert.Equal("CRN2|2;INV1|1", Vals(db, "select DocumentNumber, FCDocumentTypeID from FCInvoiceCredit order by 1"))
            ' One stock item, because every line has the same code.
            Assert.Equal(1L, db.Scalar("select count(*) from FCStockItem2"))
            Assert.Empty(Directory.GetFiles(folder))  ' all four files archived
            ' Once the folder is empty, another run throws.
            Assert.Throws(Of Exception)(Function() Component.ImportMelrirelFiles(folder, Sup("MELR")))
        End Using
    End Sub

    <Fact>
    Public Sub Melrirel_FailingInvoicesAreReportedAndNotSaved()
        Using db As New ShopDatabase()
            Setup(db)
            ' Nominal mapping is switched on, with group 05 mapped to nominal 4000 and a 2.5%
            ' allowance; A4's net of 2 × 1.00 = 2 then gets 2.5% of it, 0.05, as its line
            ' discount.
            db.Exec("update FCParameter set InvoiceImportNominalMapSource = 1")
            db.Exec("insert into FCWholesalerNominalMap (CompanyID, WholesalerReference, AllowancePc, NominalCode) values (1, '05', 2.5, '4000')")
            ' Lines with the code DEPOSIT or BAG are left out.
            db.Exec("insert into ParamRecord values ('FC.Melrirel.Import.Ignore', 'DEPOSIT,BAG')")
            ' Four headers: A1 has an unknown client, A2 an unknown supplier code, and A3 and A4
            ' are correct; A3's line later carries an unmapped group.
            Dim header As String = db.WriteFile("rlinh9.txt", MelHeader("C999", "MEL01", "A1", "INV", "15/03/24"), MelHeader("C100", "XXXXX", "A2", "INV", "15/03/24"),
                                                MelHeader("C100", "MEL01", "A3", "INV", "15/03/24"), MelHeader("C100", "MEL01", "A4", "INV", "15/03/24"))
            Dim m As New MelrirelImportManager(Sup("MELR"))
            Assert.False(m.ImportFile(header, True))  ' no lines file yet
            Assert.Contains("line details could not be found", Messages(m.Errors))

            ' Builds a test line with quantity qty, pack 1, cost 1.00 and no tax; a one-character
            ' code gets the barcode "50" plus the code, and longer codes get no barcode.
            Dim ln = Function(inv As String, grp As String, code As String, qty As Integer) MelLine(inv, 1, grp, code, If(code.Length = 1, "50" & code, ""), "x", 1, qty, "", 1D, 0D, 0D)
            ' A4 has two lines, item 4 at quantity 2 and an ignored DEPOSIT line; A3's line has
            ' group 077, which the map does not cover.
            db.WriteFile("rlind9.txt", ln("A1", "005", "1", 1), ln("A2", "005", "2", 1), ln("A3", "077", "3", 1), ln("A4", "005", "4", 2), ln("A4", "005", "DEPOSIT", 1))
            m = New MelrirelImportManager(Sup("MELR"))
            ' The file still fails, because three of the four invoices fail.
            Assert.False(m.ImportFile(header, True))
            Dim errs As String = Messages(m.Errors)
            For Each text As String In {"'C999' do not match", "'XXXXX' was not found", "Commodity group [77]"}
                Assert.Contains(text, errs)
            Next
            ' Only A4 is saved, without its ignored DEPOSIT line, with the mapped nominal and allowance; the files stay.
            Assert.Equal("A4|4000|0.05|2", Vals(db, "select d.DocumentNumber, l.NominalCode, l.LineDiscountValue, l.LineNetValue from FCInvoiceCredit d join FCInvoiceCreditLine l on l.FCInvoiceCreditID = d.FCInvoiceCreditID"))
            ' The manager's SupplierInvoices lists only the invoice that was saved.
            Assert.Equal({"A4"}, m.SupplierInvoices.Select(Function(i) i.DocumentNumber))
            Assert.True(IO.File.Exists(header))

            ' Run again, not silent: A4 is reported as already imported.
            m = New MelrirelImportManager(Sup("MELR"))
            m.ImportFile(header, False)
            Assert.Contains("Invoice was already imported!", Messages(m.Warnings))
            ' No second copy of A4 is saved.
            Assert.Equal(1L, db.Scalar("select count(*) from FCInvoiceCredit"))
        End Using
    End Sub

End Class
