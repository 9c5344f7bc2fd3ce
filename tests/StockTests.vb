Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Obtaza.Connect.Common
Imports Obtaza.Connect.Franchise.DTS
Imports Obtaza.Windows.Forms
Imports Xunit

''' <summary>Stock items (till and Connections Hub), stock initialisation, mis-mapped lines, clean-up, and the warnings viewer.</summary>
Public Class StockTests

    ''' <summary>Suppliers, two nominal accounts (10/01 Grocery, 20 Drinks) and one whose date is broken (30/05).</summary>
    Private Shared Sub AddBasics(ByVal db As ShopDatabase)
        ' SUP2's VALVIDORSupplierCode CB900 is the central billing code given to hub supplier
        ' HUBCB in the hub test, so hub item H1 resolves to SUP2. CONS1 is the consolidated code
        ' that hub items H2 and H4 carry, so they resolve to SUP1.
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORSupplierCode, ConsolidatedSupplierCode) values (1, 'SUP1', 'Fresh Foods', 'V100', 'CONS1')")
        db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName, VALVIDORSupplierCode, ConsolidatedSupplierCode) values (1, 'SUP2', 'Central Drinks', 'CB900', 'CONS2')")
        ' Account 1 (department 10, sub-department 01) is the nominal a staged item with
        ' department 10/01 is expected to get. Account 2 (department 20 with an empty
        ' sub-department) is what hub item H1 is expected to get.
        db.Exec("insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, NominalCode, CostCentre, Department) values (1, 1, '10', '01', '', 'Grocery', '5000', 'CC1', 'GRO')")
        db.Exec("insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, NominalCode, CostCentre, Department) values (2, 1, '20', '', '', 'Drinks', '5100', 'CC1', 'DRK')")
        ' Account 3 has no nominal code and a DateModified that is not a date. The till test
        ' stages S30 under 30/05 and expects that row to fail and stay staged.
        db.Exec("insert into FCNominalAccount (FCNominalAccountID, CompanyID, IntegrationDepartment, IntegrationSubDepartment, IntegrationCostCentre, IntegrationNominalDescr, DateModified) values (3, 1, '30', '05', '', 'Household', 'last Tuesday')")
    End Sub

    Private Shared Sub AddItem(ByVal db As ShopDatabase, ByVal id As Integer, ByVal code As String, ByVal supplier As String, ByVal barCode As String, ByVal source As Integer, ByVal nominal As Integer)
        db.Exec("insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, ItemDescription, FCSupplierCode, BarCode, BarCodeTypeID, SourceID, FCNominalAccountID) values (@p0, 1, @p1, @p1, @p2, @p3, 1, @p4, @p5)", id, code, supplier, barCode, source, nominal)
    End Sub

    ''' <summary>
    ''' The supplier is always SUP1 and the description is the code plus ' desc' (SQLite ||
    ''' concatenation). Rows get increasing StockItemIDs in insertion order, which the till test
    ''' relies on when it reads back what is left.
    ''' </summary>
    Private Shared Sub Stage(ByVal db As ShopDatabase, ByVal shop As String, ByVal code As String, ByVal barCode As String, ByVal dep As String, ByVal subDep As String)
        db.Exec("insert into DTSStockItem (ShopCode, SupplierCode, ItemCode, ItemDescription, ItemBarCode, DepartmentCode, SubDepartmentCode, BarCodeType) values (@p0, 'SUP1', @p1, @p1 || ' desc', @p2, @p3, @p4, 1)", shop, code, barCode, dep, subDep)
    End Sub

    ''' <summary>Invoice 1 (pending unless posted) and order 1 of SUP1; lines use the given stock item IDs.</summary>
    Private Shared Sub AddDocuments(ByVal db As ShopDatabase, ByVal invoiceItem As Integer, ByVal orderItem As Integer, ByVal orderSupplier As String)
        ' Company 1's invoice INV100 for SUP1, with SageURN 0.
        db.Exec("insert into FCInvoiceCredit (FCInvoiceCreditID, CompanyID, FCDocumentTypeID, DocumentNumber, DocumentDate, FCSupplierCode, SageURN) values (1, 1, 1, 'INV100', '2026-11-02', 'SUP1', 0)")
        ' The invoice line is mapped to 5100/CC1/DRK, the same as account 2. It therefore differs
        ' from any item whose nominal is account 1, which the mis-mapping test depends on.
        db.Exec("insert into FCInvoiceCreditLine (FCInvoiceCreditID, FCStockItemID, LineNumber, ItemCode, NominalCode, CostCentre, Department) values (1, @p0, 1, 'X', '5100', 'CC1', 'DRK')", invoiceItem)
        ' An empty orderSupplier gives an order with no supplier code, which the initialisation
        ' test uses to provoke a "no FC Supplier Code" failure.
        db.Exec("insert into FCPurchaseOrder (FCPurchaseOrderID, CompanyID, FCDocumentTypeID, DocumentNumber, DocumentDate, FCSupplierCode) values (1, 1, 1, 'DEL200', '2026-11-03', @p0)", orderSupplier)
        db.Exec("insert into FCPurchaseOrderLine (FCPurchaseOrderID, FCStockItemID, LineNumber, ItemCode) values (1, @p0, 1, 'Y')", orderItem)
    End Sub

    ''' <summary>
    ''' Fails the test unless the query returns exactly one row, so every later field check reads a
    ''' single unambiguous row.
    ''' </summary>
    Private Shared Function Row(ByVal db As ShopDatabase, ByVal sql As String, ByVal ParamArray values() As Object) As DataRow
        Dim rows As DataRowCollection = db.Rows(sql, values)
        Assert.Equal(1, rows.Count)
        Return rows(0)
    End Function

    ''' <summary>
    ''' Depth-first search through the control tree, checking each child before descending into it.
    ''' It returns the first control of type T, or the first with that name when one is given, and
    ''' returns Nothing when nothing matches.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(ByVal parent As Control, Optional ByVal name As String = Nothing) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso (name Is Nothing OrElse c.Name = name) Then Return DirectCast(c, T)
            Dim inner As T = Find(Of T)(c, name)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>A designer control of a form that has been closed (and so no longer lists its controls).</summary>
    Private Shared Function Member(Of T)(ByVal form As Form, ByVal name As String) As T
        ' Reads the named instance property through reflection, public or not, so it works after
        ' the form has closed. A name that doesn't exist makes GetProperty return Nothing, and the
        ' call then throws.
        Return DirectCast(form.GetType().GetProperty(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(form, Nothing), T)
    End Function

    <Fact>
    Public Sub TillImport_AddsNewItems_ConfirmsNominalChange_KeepsOtherShopAndFailedRows()
        ' Using disposes the database, which closes the Component session and deletes the folder.
        ' The assembly-wide setting makes tests run one at a time, since they all share that one
        ' session.
        Using db As New ShopDatabase()
            AddBasics(db)
            ' Existing item 1 has barcode 501234567890. Staged A200's 5012345678900, once its last
            ' character is removed, is that same barcode, so A200 is treated as known.
            AddItem(db, 1, "A200", "SUP1", "501234567890", 0, 2)
            ' The spaces and the last character are expected to be stripped: " 5000112637922 "
            ' becomes "500011263792".
            Stage(db, "SHOP1", "A100", " 5000112637922 ", "10", "01")
            Stage(db, "SHOP1", "A200", "5012345678900", "10", "01")
            ' No nominal account exists for department 40, so the import is expected to add an
            ' "Unknown" one.
            Stage(db, "SHOP1", "N1", "", "40", "02")
            Stage(db, "SHOP1", "S30", "", "30", "05")
            ' FCParameter sets the shop code to SHOP1, so this SHOP2 row must be left untouched.
            Stage(db, "SHOP2", "B100", "5901234123457", "10", "01")
            ' Shown keeps every message box text across tests. Clearing it makes Last() refer only
            ' to this run.
            MyMessageBox.Shown.Clear()

            Component.ImportStockItems()

            ' New item: cleaned barcode, till source 0, the looked-up nominal and a NewStockItem confirmation.
            Dim a100 As DataRow = Row(db, "select * from FCStockItem2 where ItemCode = 'A100'")
            Assert.Equal("500011263792", a100("BarCode"))
            Assert.Equal(0L, CLng(a100("SourceID")))
            Assert.Equal(1L, CLng(a100("FCNominalAccountID")))
            ' Confirmation type 2 is what the test expects for a newly added item.
            Assert.Equal(2L, CLng(db.Scalar("select ConfirmationTypeID from FCStockItemConfirmation where FCStockItemID = @p0", a100("FCStockItemID"))))
            ' Known item (found by barcode): keeps its nominal 2, a NominalChange confirmation records nominal 1.
            Assert.Equal(2L, CLng(db.Scalar("select FCNominalAccountID from FCStockItem2 where FCStockItemID = 1")))
            Dim conf As DataRow = Row(db, "select * from FCStockItemConfirmation where FCStockItemID = 1")
            Assert.Equal(1L, CLng(conf("ConfirmationTypeID")))
            Assert.Equal(1L, CLng(conf("ChangedNominalID")))
            ' Unknown department: an "Unknown" nominal placeholder is saved and used.
            Dim unknown As DataRow = Row(db, "select * from FCNominalAccount where IntegrationDepartment = '40'")
            Assert.Equal("Unknown", unknown("IntegrationNominalDescr"))
            ' N1 must point at the new placeholder account, whatever ID it was given.
            Assert.Equal(CLng(unknown("FCNominalAccountID")), CLng(db.Scalar("select FCNominalAccountID from FCStockItem2 where ItemCode = 'N1'")))
            ' Transferred rows are deleted; the failed one and the other shop's stay; nothing of the failed one is kept.
            Assert.Equal({"S30", "B100"}, db.Rows("select ItemCode from DTSStockItem order by StockItemID").Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal(0L, CLng(db.Scalar("select count(*) from FCStockItem2 where ItemCode in ('S30', 'B100')")))
            ' The till path reports warnings even though most rows transferred.
            Assert.Contains("completed with warnings", MyMessageBox.Shown.Last())
        End Using
    End Sub

    <Fact>
    Public Sub TillImport_NothingStagedForThisShop_Fails()
        Using db As New ShopDatabase()
            AddBasics(db)
            Stage(db, "SHOP2", "B100", "5901234123457", "10", "01")
            ' ThrowsAny accepts any exception type, so only the message text is pinned down.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Component.ImportStockItems())
            Assert.Equal("There are no New StockItems to be transferred!", ex.Message)
            ' The failed run must not delete the other shop's staged row.
            Assert.Equal(1L, CLng(db.Scalar("select count(*) from DTSStockItem")))
        End Using
    End Sub

    <Fact>
    Public Sub HubImport_MatchesSuppliers_WritesOneItemPerUsableBarcode()
        Using db As New ShopDatabase()
            AddBasics(db)
            ' This flag switches ImportStockItems from the staged till rows to the hub database.
            db.Exec("update FCParameter set IntegrateWithConnectionsHub = 1")
            ' The second argument creates the hub schema. The file is named hub.db and placed next
            ' to shop.db, matching ConnectionsHubDatabaseName in FCParameter.
            Dim hub As New Obtaza.Connect.Database.DataServer(Path.Combine(db.Folder, "hub.db"),
                "CREATE TABLE ACSStockItem (ACSStockItemID INTEGER PRIMARY KEY, ItemCode TEXT, ItemDescription TEXT, DepartmentCode TEXT, SupplierCode TEXT);" &
                "CREATE TABLE ACSStockItemBarCode (ACSStockItemBarCodeID INTEGER PRIMARY KEY, ACSStockItemID INTEGER, BarCode TEXT, BarCodeTypeID INTEGER);" &
                "CREATE TABLE ACSSupplier (SupplierCode TEXT PRIMARY KEY, IsCentralBilling BOOLEAN, CentralBillingCode TEXT);")
            ' HUBCB is flagged as central billing, so it is matched through CB900 and not through
            ' its own code.
            hub.Execute("insert into ACSSupplier values ('HUBCB', 1, 'CB900')")
            ' H3's supplier NOSUCH matches no FCSupplier row, so the code is kept as written. H4
            ' is included to show that an item with an unusable barcode is skipped.
            hub.Execute("insert into ACSStockItem values (1, 'H1', 'Cola', '20', 'HUBCB'), (2, 'H2', 'Rice', '10', 'CONS1'), (3, 'H3', 'Soap', '30', 'NOSUCH'), (4, 'H4', 'Fruit', '10', 'CONS1')")
            ' H4's barcode is only blanks, which leaves three items. H1's "05449000000996" loses
            ' its leading zero and last character, giving "544900000099".
            hub.Execute("insert into ACSStockItemBarCode (ACSStockItemID, BarCode, BarCodeTypeID) values (1, '05449000000996', 1), (2, '5000112637922', 1), (3, '4000000000013', 1), (4, '  ', 1)")
            hub.Close()
            MyMessageBox.Shown.Clear()

            Component.ImportStockItems()

            Dim items As DataRowCollection = db.Rows("select ItemCode, FCSupplierCode, BarCode, SourceID, FCNominalAccountID from FCStockItem2 order by ItemCode")
            Assert.Equal(3, items.Count)
            ' Central billing supplier matched by its central billing code; others by consolidated code; an unknown
            ' supplier keeps the hub code. Barcodes are cleaned and lose leading zeroes; hub items are source 4.
            Assert.Equal({"H1", "SUP2", "544900000099", "4", "2"}, items(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
            Assert.Equal({"H2", "SUP1", "500011263792", "4"}, items(1).ItemArray.Take(4).Select(Function(v) CStr(v)).ToArray())
            Assert.Equal({"H3", "NOSUCH", "400000000001", "4"}, items(2).ItemArray.Take(4).Select(Function(v) CStr(v)).ToArray())
            ' Hub items have no sub-department: department 10 with an empty one is a new "Unknown" account.
            Assert.Equal("Unknown", db.Scalar("select IntegrationNominalDescr from FCNominalAccount where FCNominalAccountID = @p0", items(1)("FCNominalAccountID")))
            ' The hub path does not call the relinking procedure, so there is no warning.
            Assert.Equal("The Stock Items import completed successfully.", MyMessageBox.Shown.Last())
        End Using
    End Sub

    <Fact>
    Public Sub InitializePhaseOne_MovesOldItems_AndRecordsEachFailureOnTheOldItem()
        Using db As New ShopDatabase()
            AddBasics(db)
            ' A supplier whose code is empty. The order from AddDocuments with "" as its supplier
            ' refers to it.
            db.Exec("insert into FCSupplier (CompanyID, FCSupplierCode, SupplierName) values (1, '', 'Cash and carry')")
            ' Item 1 is the existing item the test expects OLD1 to take over through one of OLD1's
            ' barcodes.
            AddItem(db, 1, "ZZ", "SUP1", "0501234567890", 0, 2)
            ' The invoice line links old item 102 to SUP1. The order line links 103 to an order
            ' with no supplier code. 101 and 104 have no document lines.
            AddDocuments(db, 102, 103, "")
            db.Exec("insert into FCStockItem (FCStockItemID, CompanyID, SourceID, ItemCode, ItemDescription, SupplierItemCode, SupplierItemDescription, FCNominalAccountID) values " &
                    "(101, 1, 0, 'OLD1', 'Tea', '', '', 1), (102, 1, 1, 'OLD2', 'Bread', 'SB-2', 'Bread White', 1), (103, 1, 0, 'OLD3', 'Jam', '', '', 1), (104, 1, 0, 'OLD4', 'Soap', '', '', 1)")
            ' Both barcodes belong to OLD1. The first is unknown and yields a new item; the
            ' second, once cleaned, leads to item 1.
            db.Exec("insert into FCStockItemBarcode (FCStockItemID, BarCode, BarCodeTypeID) values (101, '5000112637922', 1), (101, '05012345678900', 2)")
            MyMessageBox.Shown.Clear()

            Component.ImportStockItems_Initialize()

            ' Barcode route: a new item for an unknown barcode; a known (cleaned) barcode takes over the existing
            ' item and overwrites its nominal. Then the relinking procedure fails and the old item gets -1 and its text.
            Dim tea As DataRow = Row(db, "select * from FCStockItem2 where BarCode = '500011263792'")
            Assert.Equal({"OLD1", "Init", "1"}, {CStr(tea("ItemCode")), CStr(tea("LoginName")), CStr(tea("FCNominalAccountID"))})
            Assert.Equal({"OLD1", "1"}, Row(db, "select ItemCode, FCNominalAccountID from FCStockItem2 where FCStockItemID = 1").ItemArray.Select(Function(v) CStr(v)).ToArray())
            ' No barcode, SourceID 1: supplier from the latest invoice line; stored with an empty barcode.
            Dim bread As DataRow = Row(db, "select * from FCStockItem2 where ItemCode = 'OLD2'")
            Assert.Equal({"SUP1", "SB-2", "", "0"}, {CStr(bread("FCSupplierCode")), CStr(bread("SupplierItemCode")), CStr(bread("BarCode")), CStr(bread("BarCodeTypeID"))})
            ' Ordered by FCStockItemID, the rows are OLD1 to OLD4, which the index checks below
            ' rely on.
            Dim old As DataRowCollection = db.Rows("select NewStock_Transferred, NewStock_NewID, NewStock_TransferError from FCStockItem order by FCStockItemID")
            For Each r As DataRow In old
                ' Every old item is marked transferred with new ID -1, whether it was written or
                ' failed.
                Assert.Equal({"1", "-1"}, {CStr(Convert.ToInt32(r(0))), CStr(r(1))})
            Next
            Assert.False(String.IsNullOrEmpty(CStr(old(0)(2))))
            ' OLD1 and OLD2 were written, and both carry the same error text from the relinking
            ' step.
            Assert.Equal(old(0)(2), old(1)(2))
            Assert.Equal("ITEM Could Not be transferred (no FC Supplier Code)", old(2)(2))
            Assert.Equal("ITEM Could Not be transferred (no latest doc line found)", old(3)(2))
            ' The two failed items must not have been written at all.
            Assert.Equal(0L, CLng(db.Scalar("select count(*) from FCStockItem2 where ItemCode in ('OLD3', 'OLD4')")))
            ' Success is silent.
            Assert.Empty(MyMessageBox.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub InitializePhaseTwo_ProcedureCallFails_ErrorReachesTheCaller()
        Using db As New ShopDatabase()
            MyMessageBox.Shown.Clear()
            ' This database has no extra data added, and the phase-two call is expected to throw.
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Component.ImportStockItems_Initialize2())
            ' The progress form shows the step as failed; no message box (the failure is thrown, not returned).
            Dim form As ProgressGrid = Application.OpenForms.OfType(Of ProgressGrid)().Last()
            ' The item is read before Close, and its texts stay readable after the form is gone.
            Dim stepRow As ListViewItem = Find(Of ListView)(form).Items(0)
            form.Close()
            ' Sub-item 1 holds the status and sub-item 3 the error message of the step.
            Assert.Equal({"Till Stock Initialization Finilizing...", "Failed", ex.Message}, {stepRow.Text, stepRow.SubItems(1).Text, stepRow.SubItems(3).Text})
            Assert.Empty(MyMessageBox.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub MisMappedLines_ConfirmedOnce_AndNoneFails()
        Using db As New ShopDatabase()
            AddBasics(db)
            ' Item 4 uses nominal 1 (5000/CC1/GRO).
            AddItem(db, 4, "M10", "SUP1", "", 1, 1)
            AddDocuments(db, 4, 4, "SUP1")
            db.Exec("insert into FCInvoiceCreditLine (FCInvoiceCreditID, FCStockItemID, LineNumber, ItemCode, NominalCode, CostCentre, Department) values (1, 4, 2, 'X', '5000', 'CC1', 'GRO')")
            For line As Integer = 3 To 27
                db.Exec("insert into FCInvoiceCreditLine (FCInvoiceCreditID, FCStockItemID, LineNumber, ItemCode, NominalCode) values (1, 4, @p0, 'X', '5100')", line)
            Next

            Component.ValidateInvoiceLinesIncorrectlyMapped()

            ' Only the lines whose nominal differs from their item's get a Validation confirmation of the item's nominal, once per item.
            Dim conf As DataRow = Row(db, "select * from FCStockItemConfirmation")
            Assert.Equal({"4", "1", "11", "1", "9", "10", "01", "Grocery"},
                         {"FCStockItemID", "FCDocumentLineID", "ConfirmationSourceID", "ConfirmationTypeID", "ConfirmationActionID", "ChangedDep", "ChangedSubDep", "ChangedDepDescr"}.Select(Function(c) CStr(conf(c))).ToArray())
            ' A second run finds the same 26 lines but the confirmation exists already; progress counts within the total.
            Dim progress As New List(Of String)
            Dim manager As New DTSStockManager2()
            ' Each progress event is recorded as "RecordNo/TotalRecords".
            AddHandler manager.StepProgress, Sub(sender, e) progress.Add(e.RecordNo & "/" & e.TotalRecords)
            ' The method returns True even though it adds nothing new.
            Assert.True(manager.ValidateInvoicePendingMismapped())
            Assert.Equal({"25/26"}, progress)
            Assert.Equal(1L, CLng(db.Scalar("select count(*) from FCStockItemConfirmation")))
            ' Once the lines are mapped like their item, there is nothing to validate: that is an error.
            db.Exec("update FCInvoiceCreditLine set NominalCode = '5000', CostCentre = 'CC1', Department = 'GRO'")
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Component.ValidateInvoiceLinesIncorrectlyMapped())
            Assert.Equal("There are no Incorrectly Mapped Transactions!", ex.Message)
        End Using
    End Sub

    <Fact>
    Public Sub CleanUp_DeletesUnusedItems_KeepsUsedAndPriceHistory_ClearsLostNominal()
        Using db As New ShopDatabase()
            AddBasics(db)
            AddItem(db, 1, "A200", "SUP1", "501234567890", 0, 2)
            ' Items 1 and 2 appear on no document line and are expected to be deleted, which gives
            ' the count of 2 below. Item 1 is deleted even though its nominal is valid.
            AddItem(db, 2, "Z900", "SUP1", "590123412345", 0, 99)
            ' Items 3 to 5 point at nominal 99, which does not exist.
            AddItem(db, 3, "PH1", "SUP1", "", 5, 99)
            AddItem(db, 4, "M10", "SUP1", "", 1, 99)
            AddItem(db, 5, "W20", "SUP2", "", 1, 99)
            AddItem(db, 6, "W30", "SUP2", "", 1, 2)
            ' Item 4 is used by invoice lines and item 5 by an order line, so both are kept but
            ' lose their nominal (0 afterwards).
            AddDocuments(db, 4, 5, "SUP2")
            ' Item 6 is used and its nominal 2 exists, so it keeps it.
            db.Exec("insert into FCPurchaseOrderLine (FCPurchaseOrderID, FCStockItemID, LineNumber, ItemCode) values (1, 6, 2, 'Z')")
            ' Item 7 belongs to company 2 and must be left alone.
            db.Exec("insert into FCStockItem2 (FCStockItemID, CompanyID, ItemCode, SourceID, FCNominalAccountID) values (7, 2, 'OTHER', 0, 99)")
            MyMessageBox.Shown.Clear()

            Component.RunStockItemsCleanUp()

            ' The result rows are built as "ID:nominal" strings with SQLite's || operator.
            Assert.Equal({"3:99", "4:0", "5:0", "6:2", "7:99"}, db.Rows("select FCStockItemID || ':' || FCNominalAccountID from FCStockItem2 order by FCStockItemID").Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal("The unused stock item clean-up completed successfully: 2 stock item(s) deleted.", MyMessageBox.Shown.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Viewer_ShowsWarningsAndErrors_DoubleClickOpensTheEntrysDetails()
        Using db As New ShopDatabase()
            AddBasics(db)
            Stage(db, "SHOP1", "A100", "5000112637922", "10", "01")
            ' A100 transfers and S30 fails, so the manager ends up with both warnings and an
            ' error.
            Stage(db, "SHOP1", "S30", "", "30", "05")
            Dim manager As New DTSStockManager2
            Assert.True(manager.TransferInStock())
            Assert.True(manager.HasWarnings AndAlso manager.HasErrors)

            ' While the viewer is open (the stand-in's unattended ShowDialog pumps messages), read its grids and
            ' double-click the error row; the details form it opens is shown and closed in turn.
            Dim errorCells(), warningCells(), headers() As String
            Dim collapsed As Boolean = True
            Dim details As RALNONOFormBase = Nothing
            ' A Windows Forms timer ticks on the UI thread through the message loop. It can
            ' therefore act while ShowErrorWarnings is blocked in the viewer's dialog.
            Dim timer As New Timer With {.Interval = 1}
            AddHandler timer.Tick,
                Sub()
                    Dim open As Form = Application.OpenForms.OfType(Of ErrorAndWarningViewerForm).FirstOrDefault()
                    ' The timer keeps ticking until the viewer is open.
                    If open Is Nothing Then Return
                    ' The timer is stopped first so the inspection and the double-click happen
                    ' only once.
                    timer.Stop()
                    Dim split As SplitContainer = Find(Of SplitContainer)(open)
                    ' The test expects both panels to be visible, since both grids have entries.
                    collapsed = split.Panel1Collapsed OrElse split.Panel2Collapsed
                    Dim errors As DataGridView = Find(Of DataGridView)(Find(Of RALNONOMessageGrid)(open, "gridErrors"))
                    Dim warnings As DataGridView = Find(Of DataGridView)(Find(Of RALNONOMessageGrid)(open, "gridWarnings"))
                    ' Only visible columns count, for headers and for cells.
                    headers = errors.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.HeaderText).ToArray()
                    errorCells = errors.Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell).Where(Function(c) c.OwningColumn.Visible)).Select(Function(c) CStr(c.Value)).ToArray()
                    warningCells = warnings.Rows.Cast(Of DataGridViewRow).SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell).Where(Function(c) c.OwningColumn.Visible)).Select(Function(c) CStr(c.Value)).ToArray()
                    ' This is the Message cell of the first error row. Clicking 5 pixels inside
                    ' its corner places the click inside the cell.
                    Dim cell As Rectangle = errors.GetCellDisplayRectangle(errors.Columns("Message").Index, 0, False)
                    Dim click As New MouseEventArgs(MouseButtons.Left, 2, cell.X + 5, cell.Y + 5, 0)
                    ' OnMouseDoubleClick is protected, so it is invoked through reflection with a
                    ' two-click left-button event.
                    GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(errors, {click})
                    ' LastShown at this point is the details form opened by the double-click.
                    details = RALNONOFormBase.LastShown
                End Sub
            timer.Start()
            Component.ShowErrorWarnings(manager)
            ' The dialog has returned, so the timer is no longer needed.
            timer.Dispose()

            Dim viewer As ErrorAndWarningViewerForm = Assert.IsType(Of ErrorAndWarningViewerForm)(RALNONOFormBase.LastShown)
            Assert.Equal("Process: Till Stock Item Details Import - Error / Warnings Report", viewer.Text)
            Assert.False(collapsed)
            Assert.Equal({"Item Code", "Item BarCode", "Message"}, headers)
            ' These are the visible cells of the single error row, in column order.
            Assert.Equal({"SUP1", "S30-S30 desc", manager.Errors(0).Message}, errorCells)
            ' Three visible warning cells are read in total.
            Assert.Equal(3, warningCells.Length)
            Assert.StartsWith("NOT CRITICAL: Routine FC_StockItem2_RefreshDocumentLineLinks", warningCells(2))
            ' The double-click opened the details of that error.
            Dim shown As ErrorDetailsForm = Assert.IsType(Of ErrorDetailsForm)(details)
            Assert.Equal("DTS Error Details", shown.Text)
            ' The details panel joins the supplier and the document text into one description.
            Assert.Equal("Supplier A/C: SUP1 - Doc. No.: S30-S30 desc", Member(Of RALNONOMessagePanel)(shown, "RalnonoMessagePanel1").MessageDescription)
            Assert.Equal(manager.Errors(0).Message, Member(Of TextBox)(shown, "TextBox1").Text)
        End Using
    End Sub

End Class
