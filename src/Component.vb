' Runs supplier invoice, delivery and DTS imports from the user interface and reports each
' outcome. Each routine builds an import or transfer manager and usually binds a ProgressGrid to
' it. It then makes one import call, closes the grid, and shows a message box, plus the modal
' viewer in ShowErrorWarnings when the manager holds warnings or errors. GetEDISupplierFromFile
' matches a file to one of the active company's EDI suppliers. CreateImportManager turns such a
' supplier into a manager, and ImportVALVIDORFile builds its manager through it. The active
' company's EDI suppliers and franchise partner type are the shared state that steers these
' choices.
Imports Obtaza.Connect
Imports Obtaza.Connect.Franchise
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports System.IO
Imports Obtaza.Windows.Forms

''' <summary>
''' Every member is Shared, so the class is used without an instance. The active company is read
''' through fully qualified base types, not through this class.
''' </summary>
Public Class Component
    Inherits Obtaza.Connect.Franchise.Component

#Region "Methods - PUblic Functions"
    Public Shared Function ImportMelrirelFiles(ByVal path As String, ByVal ediSupplier As EDISupplier) As SupplierInvoices
        ' The folder is checked first, so a missing or unreachable path fails fast with one
        ' exception instead of failing inside Directory.GetFiles.
        If Not Directory.Exists(path) Then Throw New Exception("The default import folder os either not set or not accessible!")

        ' Only file names containing "rlinh" are picked up. An empty result is treated as an error
        ' rather than as a silent no-op.
        Dim files As String() = Directory.GetFiles(path, "*rlinh*.*")
        If files.Length = 0 Then Throw New Exception("No files to import!")

        ' One manager is shared by all files, so SupplierInvoices accumulates the invoices of
        ' every file in the folder.
        Dim Manager As New MelrirelImportManager(ediSupplier)

        For Each file As String In files
            Try
                ' Each file gets its own Try, so a file that throws shows its message and the loop
                ' moves on to the next file instead of abandoning the rest.
                Manager.ImportFile(file, True)
            Catch ex As Exception
                MyMessageBox.ErrorBox(ex.Message)
            End Try
        Next
        ' VB's Or evaluates both flags. The success message appears only when the manager has
        ' neither warnings nor errors.
        If (Manager.HasWarnings Or Manager.HasErrors) Then
            ShowErrorWarnings(Manager)
        Else
            ' A clean run can still produce zero invoices, for example when every file was already
            ' imported, so the count picks the message.
            If Manager.SupplierInvoices.Count > 0 Then
                MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfull)
            Else
                MyMessageBox.Show("No new invoices to import.")
            End If
        End If
        ' The invoices are returned even after warnings or errors, so the caller receives whatever
        ' did import.
        Return Manager.SupplierInvoices
    End Function

    Public Shared Function ImportMelrirelFile(ByVal fileName As String, ByVal ediSupplier As EDISupplier) As SupplierInvoices
        Dim Manager As New MelrirelImportManager(ediSupplier)
        ' Unlike the folder import, there is no Try here, so an exception from ImportFile reaches
        ' the caller and no message is shown.
        Manager.ImportFile(fileName, False)
        If (Manager.HasWarnings Or Manager.HasErrors) Then
            ShowErrorWarnings(Manager)
        Else
            ' The success message is shown without checking how many invoices were produced.
            MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfull)
        End If
        Return Manager.SupplierInvoices
    End Function

    Public Shared Function GetEDISupplierFromFile(ByVal fileName As String)
        ' With exactly one configured supplier, that supplier is returned without inspecting the
        ' file at all.
        If Global.Obtaza.Connect.Franchise.Component.ActiveCompany.EDISuppliers.Count = 1 Then
            Return Global.Obtaza.Connect.Franchise.Component.ActiveCompany.EDISuppliers(0)

        End If

        ' The extension is lowercased and its leading dot trimmed, so "INV001.TXT" gives ext "txt"
        ' and docName "inv001" for the name match below.
        Dim ext As String = Path.GetExtension(fileName).ToLower.Trim("."c)
        Dim docName As String = Path.GetFileNameWithoutExtension(fileName).ToLower

        ' Suppliers are tried in collection order and the first match wins. With no suppliers the
        ' loop does nothing and Nothing is returned.
        For Each supplier As EDISupplier In Global.Obtaza.Connect.Franchise.Component.ActiveCompany.EDISuppliers
            ' A supplier whose FileCheckExpression is empty is never considered a match.
            If Not String.IsNullOrEmpty(supplier.FileCheckExpression) Then
                If supplier.IsCeltrino Then
                    'Get Supplier ID From File
                    Dim invManager As New CeltrinoImportManager(supplier)
                    ' For Celtrino suppliers the match is made on content: the manager reads a
                    ' supplier ID from the file and compares it with CheckExpressionID.
                    If supplier.CheckExpressionID = invManager.GetEDISupplierID(fileName) Then
                        Return supplier
                    End If

                ElseIf supplier.IsEDIFact Then
                    Dim invManager As New EDIFactImportManager(supplier)
                    ' EDIFact suppliers are matched the same way, using the ID the EDIFact manager
                    ' reads from the file.
                    If supplier.CheckExpressionID = invManager.GetEDISupplierID(fileName) Then
                        Return supplier
                    End If
                Else
                    ' Other suppliers match on the file name, case-insensitively. With
                    ' CheckExpression "Inv" and CheckExpressionExt "TXT", the file
                    ' "Weekly_INV_01.txt" gives docName "weekly_inv_01", which contains "inv", and
                    ' ext "txt" equals "txt", so it matches.
                    If docName.Contains(supplier.CheckExpression.ToLower) And ext = supplier.CheckExpressionExt.ToLower Then
                        Return supplier
                    End If
                End If
            End If
        Next
        ' Nothing means no configured supplier recognised the file.
        Return Nothing

    End Function

    Public Shared Function CreateImportManager(ByVal ediSupplier As EDISupplier) As SupplierInvoiceManagerBase
        ' thow an exception if no EdiSupplier is defined
        If ediSupplier Is Nothing Then Throw New Exception("Function: CreateImportManager, parameter EDISupplier is null!!!")

        ' The supplier's own format flags are checked before the company's partner type, so a
        ' Celtrino or EDIFact supplier gets its format manager whatever the partner type is.
        Dim invManager As SupplierInvoiceManagerBase = Nothing

        If ediSupplier.IsCeltrino Then
            invManager = New CeltrinoImportManager(ediSupplier)
        ElseIf ediSupplier.IsEDIFact Then
            invManager = New EDIFactImportManager(ediSupplier)
        Else
            'Check for fixed sypplier files (no fileCheckexpression found)
            If (Global.Obtaza.Connect.Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.VALVIDOR) Then
                invManager = New VALVIDORImportManager(ediSupplier)
            ElseIf (Global.Obtaza.Connect.Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.BelritixWarehouse) Then
                invManager = New BelritixImportManager(ediSupplier)
            ElseIf (Global.Obtaza.Connect.Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.NISA) Then
                invManager = New NISAImportManager(ediSupplier)
            ElseIf (Global.Obtaza.Connect.Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.Musgraves) Then
                invManager = New MusgravesImportManager(ediSupplier)
            Else
                ' Any partner type other than the four listed ends in this exception, so a new
                ' partner type needs its own branch here.
                Throw New Exception("Franchise Partner Type on SysModule table is not set!")
            End If
        End If
        Return invManager
    End Function

    Public Shared Function ImportVALVIDORFile(ByVal fileName As String, ByVal invoiceNo As String, ByVal invoiceDate As Date, ByVal ediSupplier As EDISupplier) As SupplierInvoice
        ' The manager comes from CreateImportManager, so this routine imports any supplier type,
        ' and any exception thrown there reaches the caller.
        Dim Manager As SupplierInvoiceManagerBase = CreateImportManager(ediSupplier)

        ' The grid is created before the import starts so that it can follow the manager's
        ' progress. Cancel and close confirmation are turned off because the import runs to
        ' completion in one call.
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' Import the file and track the progress...
        If (Manager.ImportFile(fileName, invoiceNo, invoiceDate) = True) Then
            form.Close()

            ' A successful import with warnings shows both the success-with-warnings message and
            ' the viewer.
            If (Manager.HasWarnings) Then
                MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfullWithWarnings)
                ShowErrorWarnings(Manager)
            Else
                MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfull)
            End If
            Return Manager.SupplierInvoice
        Else
            form.Close()
            ' On failure the error box comes first and the viewer with the manager's details
            ' follows.
            MyMessageBox.ErrorBox(My.Resources.Msg_VALVIDORImportFailed)
            ShowErrorWarnings(Manager)

            If (Global.Obtaza.Connect.Franchise.Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.NISA) Then
                ' Invoice Save is done in the import manager, so return the
                ' documents that were already saved
                If (Manager.SupplierInvoice.Documents.Count > 0) Then
                    Return Manager.SupplierInvoice
                End If
            End If
            ' Nothing tells the caller that no usable invoice exists. For NISA, this also happens
            ' when no documents were saved before the failure.
            Return Nothing
        End If
    End Function

    Public Shared Sub ImportVALVIDORDeliveryFile(ByVal fileNames As String())
        ' The delivery manager takes no supplier and handles every file name in one ImportFiles
        ' call.
        Dim Manager As New VALVIDORDeliveryFileImportManager

        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' Import the file and track the progress...
        Manager.ImportFiles(fileNames)
        form.Close()
        ' Warnings are tested before errors, so a run with both shows the success-with-warnings
        ' message. The viewer still lists both.
        If (Manager.HasWarnings) Then
            MyMessageBox.Show(String.Format(My.Resources.Msg_VALVIDORImportSuccesfullWithWarnings, "VALVIDOR Deliveries"))
            ShowErrorWarnings(Manager)
        ElseIf (Manager.HasErrors) Then
            MyMessageBox.Show(String.Format(My.Resources.Msg_VALVIDORImportFailed, "VALVIDOR Deliveries"))
            ShowErrorWarnings(Manager)
        Else
            MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "VALVIDOR Deliveries"))
        End If
    End Sub

    Public Shared Function ImportBelritixWarehouseFile(ByVal fileName As String, ByVal invoiceNo As String, ByVal invoiceDate As Date, ByVal ediSupplier As EDISupplier) As SupplierInvoice
        ' Make sure the active franchise partner is Belritix Warehouse
        If Global.Obtaza.Connect.Component.ActiveCompany.FCPartnerType <> ACSFranchisePartners.BelritixWarehouse Then
            Throw New Exception("Only Belritix Warehouse Invoices can be processed with this routine!")
        End If

        ' This routine builds its manager directly rather than through CreateImportManager.
        Dim Manager As New BelritixWarehouseImportManager(ediSupplier)

        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' Import the file and track the progress...
        If (Manager.ImportFile(fileName, invoiceNo, invoiceDate) = True) Then
            form.Close()

            If (Manager.HasWarnings) Then
                MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfullWithWarnings)
                ShowErrorWarnings(Manager)
            Else
                MyMessageBox.Show(My.Resources.Msg_VALVIDORImportSuccesfull)
            End If
            Return Manager.SupplierInvoice
        Else
            form.Close()
            MyMessageBox.ErrorBox(My.Resources.Msg_VALVIDORImportFailed)
            ShowErrorWarnings(Manager)
            ' Unlike ImportVALVIDORFile, a failed Belritix Warehouse import never returns a
            ' partial invoice.
            Return Nothing
        End If
    End Function

    Public Shared Sub ImportPurchaseOrders()
        ' The DTS routines below follow one pattern: bind a ProgressGrid to the manager, run a
        ' single transfer that returns True on success, close the grid, then report.
        Dim Manager As New DTSPOManager
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' The grid is closed on both branches before any message box, so it never stays open
        ' behind a dialog.
        If (Manager.TransferInPurchaseOrder()) Then
            form.Close()
            If (Manager.HasWarnings) Then
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfullWithWarnings, "Deliveries"))
                ShowErrorWarnings(Manager)
            Else

                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "Deliveries"))
            End If
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Deliveries"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ImportPurchaseInvoices()
        Dim Manager As New DTSPLInvManager
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' This routine repeats the transfer-and-report pattern for purchase invoices and credits,
        ' with its own label in each message.
        If (Manager.TransferInInvoiceCredit()) Then
            form.Close()
            If (Manager.HasWarnings) Then
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfullWithWarnings, "Purchase Invoices"))
                ShowErrorWarnings(Manager)
            Else

                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "Purchase Invoices"))
            End If
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Purchase Invoices"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ImportPriceHistoryDetails()
        Dim Manager As New DTSPriceHistoryManager
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' Same pattern for price history details. The label passed to String.Format fills the
        ' resource message's placeholder.
        If (Manager.TransferInHistory()) Then
            form.Close()
            If (Manager.HasWarnings) Then
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfullWithWarnings, "Price History Details"))
                ShowErrorWarnings(Manager)
            Else

                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "Price History Details"))
            End If
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Price History Details"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ImportSuppliers()
        Dim Manager As New DTSSupplierManager
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' Same pattern for suppliers. Only the manager type, the transfer call and the label
        ' change between these routines.
        If (Manager.TransferInSupplier()) Then
            form.Close()
            If (Manager.HasWarnings) Then
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfullWithWarnings, "Suppliers"))
                ShowErrorWarnings(Manager)
            Else

                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "Suppliers"))
            End If
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Suppliers"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub RunStockItemsCleanUp()
        Dim Manager As New DTSStockCleanUpManager
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' The manager's cleanup method reports success or failure for removing stock items.
        If (Manager.RemoveUnsedStockItems()) Then

            form.Close()
            ' Unlike most routines here, errors on a successful run are shown as warnings instead
            ' of changing the outcome.
            If (Manager.HasWarnings Or Manager.HasErrors) Then
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSStockItemCleanUpSuccessfullWithWarnings, Manager.DeletedRecords))
                ShowErrorWarnings(Manager)
            Else
                MyMessageBox.Show(String.Format(My.Resources.Msg_DTSStockItemCleanUpSuccessfull, Manager.DeletedRecords))
            End If
        Else
            form.Close()
            ' DeletedRecords is put into the message in all three outcomes, including the failure
            ' message.
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSStockItemCleanUpFailed, Manager.DeletedRecords))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ImportStockItems()
        ' The parameterless overload passes False, so every outcome is reported.
        ImportStockItems(False)
    End Sub

    Public Shared Sub ImportStockItems(ByVal doNotShowWarnings As Boolean)
        Dim Manager As New DTSStockManager2
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        If (Manager.TransferInStock()) Then
            form.Close()
            ' Passing True suppresses every message after a successful transfer, including the
            ' success message and the viewer. Failures are still reported below.
            If (Not doNotShowWarnings) Then
                If (Manager.HasWarnings Or Manager.HasErrors) Then
                    MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfullWithWarnings, "Stock Items"))
                    ShowErrorWarnings(Manager)
                Else
                    MyMessageBox.Show(String.Format(My.Resources.Msg_DTSImportSuccesfull, "Stock Items"))
                End If
            End If
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Stock Items"))
            ShowErrorWarnings(Manager)
        End If
    End Sub
    Public Shared Sub ImportStockItems_Initialize()
        Dim Manager As New DTSStockManager2
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False

        ' The initialize routines stay silent on success and only show the error box and viewer
        ' when the call returns False.
        If (Manager.InitializeNewStock()) Then
            form.Close()
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Initialize Stock Items"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ImportStockItems_Initialize2()
        Dim Manager As New DTSStockManager2
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False


        ' Phase II uses a fresh DTSStockManager2, so no state is carried over from an earlier
        ' InitializeNewStock call.
        If (Manager.InitializeNewStock2()) Then
            form.Close()
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Initialize (Phase II) Stock Items"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ValidateInvoiceLinesIncorrectlyMapped()
        Dim Manager As New DTSStockManager2
        Dim form As New ProgressGrid(Manager)
        ' Configure the progress indicator/grid
        form.AllowCancel = False
        form.ExtendedView = True
        form.ConfirmOnClose = False


        ' This validation is also silent on success. The "failed" resource message is reused with
        ' its own label when it returns False.
        If (Manager.ValidateInvoicePendingMismapped()) Then
            form.Close()
        Else
            form.Close()
            MyMessageBox.ErrorBox(String.Format(My.Resources.Msg_DTSImportFailed, "Validate Invoice Lines Incorrectly Mapped"))
            ShowErrorWarnings(Manager)
        End If
    End Sub

    Public Shared Sub ShowErrorWarnings(ByVal importManager As ManagerBase)
        ' Accepts any ManagerBase, which is why the import, delivery and DTS managers all share
        ' this viewer.
        Dim frm As New ErrorAndWarningViewerForm
        frm.InitializeForm(importManager)
        ' ShowDialog blocks until the user closes the viewer, so the calling routine's next
        ' message or return waits for it.
        frm.ShowDialog()
        ' A form shown with ShowDialog is hidden, not disposed, when it closes, so it is disposed
        ' explicitly here.
        frm.Dispose()
    End Sub
#End Region

End Class
