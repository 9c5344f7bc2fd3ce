' Imports stock item data into the new stock tables and reports progress through ManagerBase's
' process and step events. Each public entry point follows the same sequence. It resets
' _currentStep, raises a start step and calls InitializeImportInternal. It then runs a batch loop
' and ends the step with either warning counts or a normal step end. TransferInStock reads
' incoming items either from the Connections Hub or from the DTS staging table, chosen by the
' IntegrateWithConnectionsHub parameter. It creates or updates StockItem rows and records
' confirmations for new items or nominal changes. InitializeNewStock migrates old stock items and
' relinks document lines, InitializeNewStock2 checks line counts, and
' ValidateInvoicePendingMismapped records change confirmations. Per-item failures are logged into
' the inherited warning and error collections and the loop continues, while failures outside the
' loop are reported as a step error and rethrown.
Imports System.ComponentModel
Imports System.Text

Imports Obtaza.Connect
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.Component
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise.DTS.HubData.PersistentObjects
Imports Obtaza.Connect.Franchise.DTS.HubData.BusinessObjects
Imports Obtaza.Connect.Franchise.DTS.HubData.Component
Imports Obtaza.Data.Core.v2.PersistentObjects
Imports System.Data.SqlClient
Imports Obtaza.Windows.Forms

Public Class DTSStockManager2
    Inherits ManagerBase

#Region "Progress Form"

    Public Overrides ReadOnly Property ProgressFormDescription() As String
        Get
            Return "Please wait while the program imports and validates the information from source tables"
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormTitle() As String
        Get
            ' The same IntegrateWithConnectionsHub flag also chooses the import path in
            ' TransferInStock, so the title matches the source actually read.
            If Obtaza.Connect.Franchise.Component.ParameterInfo.IntegrateWithConnectionsHub Then
                Return "Import Stock Item Details from Connections Hub"
            Else
                Return String.Format("Import {0} Stock Item Details", IntegratedTillSystemName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Tells ManagerBase which kind of import this manager performs.
    ''' </summary>
    Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
        Get
            Return ImportTypeEnumX.StockItems
        End Get
    End Property

#End Region

#Region "Transfer Stock New Items"

    ''' <summary>
    ''' Returns False only when InitializeImportInternal fails. Per-item problems still return True
    ''' and are only reported as warning events. Any other exception is reported as a step error and
    ''' rethrown, and the Finally block raises the process end event in every case, including the
    ''' early Return False.
    ''' </summary>
    Public Function TransferInStock() As Boolean
        Dim stepArgs As StepStartEventArgs = Nothing
        Try
            RaiseProcessStartEvent()
            ' Reset before the first step is raised, as in each public entry point of this class.
            _currentStep = -1

            stepArgs = RaiseStepStartEvent(String.Format("{0} Stock Transfer Started...", IntegratedTillSystemName))

            If InitializeImportInternal() = False Then
                RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            ' Only the DTS path refreshes document line links afterwards; hub items are written
            ' without that stored procedure call.
            If Obtaza.Connect.Franchise.Component.ParameterInfo.IntegrateWithConnectionsHub Then
                TransferHubStockInRecursive(stepArgs)
            Else
                TransferStockInRecursive(stepArgs)

                AssignStockItemToDocumentLines()
            End If

            ' Uses Or, so both counts are reported together even when one is zero; for example 3
            ' warnings and 0 errors gives two events, "3 Warnings" and "0 Errors".
            If HasWarnings Or HasErrors Then
                RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Warnings.Count))
                RaiseStepWarningEvent(stepArgs, String.Format("{0} Errors", Errors.Count))
            Else
                RaiseStepEndEvent(stepArgs)
            End If

            Return True

        Catch excep As Exception
            ' A message mentioning SupplierCode is replaced by a fixed message, both in the step
            ' error event and in the rethrown exception.
            If excep.Message.Contains("SupplierCode") Then
                Dim msg As String = "The Stock Maintenance system is yet not implemented on this system!"
                RaiseStepErrorEvent(stepArgs, msg)
                Throw New Exception(msg)
            Else
                RaiseStepErrorEvent(stepArgs, excep.Message)
                Throw excep
            End If
        Finally
            RaiseProcessEndEvent()
        End Try
    End Function

    ''' <summary>
    ''' Counts the shop's staged items first; a count of zero throws, which TransferInStock turns
    ''' into a step error. Load is then called repeatedly until it returns False. Each successfully
    ''' transferred item is deleted from staging inside its transaction, so every Load sees only
    ''' what remains.
    ''' </summary>
    Private Sub TransferStockInRecursive(ByVal args As StepStartEventArgs)
        Dim items As New DTSStockItems()
        Dim totCount As Integer = items.CountByShop(Obtaza.Connect.Franchise.Component.ParameterInfo.RetailShopCode)

        If totCount = 0 Then
            Throw New Exception("There are no New StockItems to be transferred!")
        End If
        Dim count As Integer = 0
        While items.Load(Obtaza.Connect.Franchise.Component.ParameterInfo.RetailShopCode) = True
            TransferStockInRecursive(items, totCount, count, args)
        End While
    End Sub

    ''' <summary>
    ''' Each item runs in its own transaction, so the new stock item and the deletion of its staging
    ''' row are committed or rolled back together. A failed item is logged with its supplier code
    ''' and "ItemCode-Description" and the loop moves on. count is passed ByRef so progress
    ''' accumulates across batches; with 250 items, progress events fire at 100 and 200.
    ''' </summary>
    Private Sub TransferStockInRecursive(ByVal incomingItems As DTSStockItems, ByRef totCount As Int32, ByRef count As Integer, ByVal args As StepStartEventArgs)
        For Each incomingItem As DTSStockItem In incomingItems
            Try
                Obtaza.Connect.Component.DataServer.BeginTransaction()
                TransferStockIn(incomingItem)
                incomingItems.Delete(incomingItem.StockItemID)
                Obtaza.Connect.Component.DataServer.Commit()
            Catch excep As Exception
                Obtaza.Connect.Component.DataServer.Rollback()
                Me.AddDTSException(New DTSException(incomingItem.SupplierCode, incomingItem.ItemCode & "-" & incomingItem.ItemDescription, excep))
                RaiseStepErrorEvent(args, excep.Message)
            Finally
                count += 1
                If count Mod 100 = 0 Then RaiseStepProcessEvent(args, count, totCount)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Looks up an existing stock item by barcode, item code and supplier, and resolves the nominal
    ''' from department and sub-department. A missing item is created and flagged NewStockItem. An
    ''' existing item whose nominal differs is flagged NominalChange but keeps its current
    ''' FCNominalAccountID; only the confirmation carries the new one. The descriptive fields below
    ''' are overwritten on every run.
    ''' </summary>
    Private Sub TransferStockIn(ByVal incomingItem As DTSStockItem)
        Try
            Dim items As New StockItems()
            Dim confirmationType As FCStockItemConfirmationTypeEnum = FCStockItemConfirmationTypeEnum.None


            Dim stockItem As StockItem = FindStockItem(FCStockItemSourceEnum.DTS, incomingItem.ItemBarCode, incomingItem.ItemCode, incomingItem.SupplierCode)
            Dim nominal As NominalAccount = GetNominal(incomingItem.DepartmentCode, incomingItem.SubDepartmentCode)

            If stockItem Is Nothing Then
                stockItem = items.AddNew()
                stockItem.CompanyID = ActiveCompanyId
                stockItem.FCNominalAccountID = nominal.FCNominalAccountID
                stockItem.LoginName = SecurityToken.Identity.Name
                confirmationType = FCStockItemConfirmationTypeEnum.NewStockItem
            ElseIf nominal.FCNominalAccountID <> stockItem.FCNominalAccountID Then
                confirmationType = FCStockItemConfirmationTypeEnum.NominalChange
            End If

            ' DTS items are stored with SourceID 0, whereas the hub path stores
            ' FCStockItemSourceEnum.Hub.
            stockItem.SourceID = 0
            stockItem.FCSupplierCode = incomingItem.SupplierCode
            stockItem.ItemCode = incomingItem.ItemCode
            stockItem.ItemDescription = incomingItem.ItemDescription
            ' The stored barcode is cleaned with ClearBarCode, while FindStockItem above was given
            ' the raw incoming barcode.
            stockItem.BarCode = Obtaza.Connect.DTS.Component.ClearBarCode(incomingItem.ItemBarCode)
            stockItem.BarCodeTypeID = incomingItem.BarCodeType
            stockItem.Update()

            ' Recorded only for a new item or a nominal change. It carries the nominal's
            ' integration department, sub-department, cost centre and description together with
            ' its ID.
            If confirmationType <> FCStockItemConfirmationTypeEnum.None Then
                AddStockItemConfirmation(stockItem, FCStockItemConfirmationSourceEnum.DTS, confirmationType, nominal.IntegrationDepartment, nominal.IntegrationSubDepartment, nominal.IntegrationCostCentre, nominal.IntegrationNominalDescr, nominal.FCNominalAccountID, 0)
            End If

        Catch excep As Exception
            Throw excep
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first nominal matching department and sub-department with an empty third
    ''' criterion. When none matches, it saves a new nominal described as "Unknown" for that pair.
    ''' Later calls with the same pair then find and reuse it instead of creating another. In the
    ''' DTS path this save happens inside the caller's per-item transaction.
    ''' </summary>
    Private Function GetNominal(ByVal dep As String, ByVal subDep As String) As NominalAccount
        Dim nominals As New NominalAccounts()
        If nominals.LoadByIntegrationNominal(dep, subDep, String.Empty) Then
            Return nominals(0)
        Else
            Dim nominal As NominalAccount = nominals.AddNew()
            nominal.CompanyID = ActiveCompanyId
            nominal.IntegrationDepartment = dep
            nominal.IntegrationSubDepartment = subDep
            nominal.IntegrationNominalDescr = "Unknown"
            nominal.LoginName = SecurityToken.Identity.Name
            nominal.DateModified = DateTime.Now
            nominal.Update()

            Return nominal
        End If
    End Function

    ''' <summary>
    ''' Runs the relinking stored procedure with a 600 second timeout. Any failure becomes a "NOT
    ''' CRITICAL" warning rather than an exception, so TransferInStock still returns True and only
    ''' the warning count shows it.
    ''' </summary>
    Private Sub AssignStockItemToDocumentLines()
        Try
            Dim cmd As SqlCommand = PrepareSPCommand("FC_StockItem2_RefreshDocumentLineLinks")
            cmd.CommandTimeout = 600
            cmd.ExecuteNonQuery()
        Catch excep As Exception
            _warnings.Add(New DTSWarning("N/A", "N/A", String.Format("NOT CRITICAL: Routine FC_StockItem2_RefreshDocumentLineLinks threw the following error:{0}{0}{1}", Environment.NewLine(), excep.Message)))
        End Try
    End Sub

#End Region

#Region "Initialize New Stock"

#Region "Standard (item with one barcode only)"

    ''' <summary>
    ''' Same shape as TransferInStock, but the final report checks only warnings, not errors.
    ''' </summary>
    Public Function InitializeNewStock() As Boolean
        Dim stepArgs As StepStartEventArgs = Nothing
        Try
            RaiseProcessStartEvent()
            _currentStep = -1

            stepArgs = RaiseStepStartEvent(String.Format("{0} Stock Initialization Started...", IntegratedTillSystemName))

            If InitializeImportInternal() = False Then
                RaiseStepErrorEvent(stepArgs, "Init process failed!")
                Return False
            End If

            InitializeNewStockRecursive(stepArgs)

            If HasWarnings Then
                RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Warnings.Count))
            Else
                RaiseStepEndEvent(stepArgs)
            End If

            Return True

        Catch excep As Exception
            If excep.Message.Contains("SupplierCode") Then
                Dim msg As String = "The Stock Maintenance system is yet not implemented on this system!"
                RaiseStepErrorEvent(stepArgs, msg)
                Throw New Exception(msg)
            Else
                RaiseStepErrorEvent(stepArgs, excep.Message)
                Throw excep
            End If
        Finally
            RaiseProcessEndEvent()
        End Try
    End Function

    ''' <summary>
    ''' Each pass loads the next batch of untransferred old items. Every handled item is marked
    ''' NewStock_Transferred whether it succeeded or failed, which is what lets the next load move
    ''' on. Items without barcodes become one stock item. Items with barcodes are processed once per
    ''' barcode. Progress fires every 25 old items, counted per item rather than per barcode. No
    ''' explicit transaction is opened here.
    ''' </summary>
    Private Sub InitializeNewStockRecursive(ByVal args As StepStartEventArgs)
        Dim oldItems As New StockItems_OLD()
        Dim totCount As Integer = oldItems.NewStock_CountByCompany()
        Dim count As Integer = 0
        While oldItems.NewStock_LoadTop100ToTransfer() = True
            For Each oldItem As StockItem_OLD In oldItems
                If oldItem.BarCodes.Count = 0 Then
                    Try
                        InitializeNewStockTransfer(oldItem)
                    Catch excep As Exception
                        oldItem.NewStock_Transferred = True
                        oldItem.NewStock_NewID = -1
                        ' The stored error is kept to at most 255 characters; a 300-character
                        ' message keeps only its first 255.
                        If excep.Message.Length > 255 Then
                            oldItem.NewStock_TransferError =
                                excep.Message.Substring(0, 255)
                        Else
                            oldItem.NewStock_TransferError = excep.Message
                        End If
                        oldItem.Update()
                    End Try
                Else
                    ' A failure on one barcode marks the whole old item as failed with NewID -1,
                    ' but the remaining barcodes are still attempted.
                    For Each barCode As StockItemBarcode In oldItem.BarCodes
                        Try
                            InitializeNewStockTransfer(oldItem, barCode)
                        Catch excep As Exception
                            oldItem.NewStock_Transferred = True
                            oldItem.NewStock_NewID = -1
                            If excep.Message.Length > 255 Then
                                oldItem.NewStock_TransferError =
                                    excep.Message.Substring(0, 255)
                            Else
                                oldItem.NewStock_TransferError = excep.Message
                            End If
                            oldItem.Update()
                        End Try
                    Next
                End If
                count += 1
                If count Mod 25 = 0 Then RaiseStepProcessEvent(args, count, totCount)
            Next
        End While
    End Sub

    ''' <summary>
    ''' The supplier comes from the latest document line that used the old item. For SourceID 1 this
    ''' is the latest invoice or credit line; otherwise it is the latest purchase order line. A
    ''' missing line or an empty FC supplier code marks the item as failed with NewID -1 and a
    ''' reason, and returns without throwing.
    ''' </summary>
    Private Sub InitializeNewStockTransfer(ByVal oldItem As StockItem_OLD)
        If oldItem.BarCodes.Count > 0 Then Throw New Exception("Routine cannot be used if barcodes attached!")

        Dim items As New StockItems()
        Dim stockItem As StockItem = Nothing
        Dim confirmationType As FCStockItemConfirmationTypeEnum = FCStockItemConfirmationTypeEnum.None

        'find latest order...
        Dim latestLine As IFCDocumentLine = Nothing
        If oldItem.SourceID = 1 Then
            Dim invoiceLines As New InvoiceCreditLines()
            If invoiceLines.LoadLatestByItem(oldItem.FCStockItemID) Then
                latestLine = invoiceLines(0)
            End If
        Else
            Dim orderLines As New PurchaseOrderLines()
            If orderLines.LoadLatestByItem(oldItem.FCStockItemID) Then
                latestLine = orderLines(0)
            End If
        End If

        If latestLine Is Nothing Then
            oldItem.NewStock_NewID = -1
            oldItem.NewStock_Transferred = True
            oldItem.NewStock_TransferError = "ITEM Could Not be transferred (no latest doc line found)"
            oldItem.Update()
            Return
        End If

        If latestLine.ParentDocument.SupplierInfo.FCSupplierCode = String.Empty Then
            oldItem.NewStock_NewID = -1
            oldItem.NewStock_Transferred = True
            oldItem.NewStock_TransferError = "ITEM Could Not be transferred (no FC Supplier Code)"
            oldItem.Update()
            Return
        End If

        ' The match key depends on the source. SourceID 1 matches on supplier item code and other
        ' sources on item code, both within the FC supplier found above.
        If oldItem.SourceID = 1 Then
            If items.LoadBySupplierItemCode(oldItem.SupplierItemCode, latestLine.ParentDocument.SupplierInfo.FCSupplierCode) Then
                stockItem = items(0)
            End If
        Else
            If items.LoadByItemCode(oldItem.ItemCode, latestLine.ParentDocument.SupplierInfo.FCSupplierCode) Then
                stockItem = items(0)
            End If
        End If

        ' A new item takes the old item's nominal. An existing item with a different nominal keeps
        ' its own and gets a NominalChange confirmation below.
        If stockItem Is Nothing Then
            stockItem = items.AddNew()
            stockItem.CompanyID = ActiveCompanyId
            stockItem.FCNominalAccountID = oldItem.FCNominalAccountID
        ElseIf oldItem.FCNominalAccountID <> stockItem.FCNominalAccountID Then
            confirmationType = FCStockItemConfirmationTypeEnum.NominalChange
        End If

        stockItem.FCSupplierCode = latestLine.ParentDocument.SupplierInfo.FCSupplierCode
        ' Items migrated through this path carry no barcode, with type 0.
        stockItem.BarCode = String.Empty
        stockItem.BarCodeTypeID = 0
        stockItem.SourceID = oldItem.SourceID
        stockItem.ItemCode = oldItem.ItemCode
        stockItem.ItemDescription = oldItem.ItemDescription
        stockItem.SupplierItemCode = oldItem.SupplierItemCode
        stockItem.SupplierItemDescription = oldItem.SupplierItemDescription
        stockItem.LoginName = "Init"
        stockItem.Update()


        ' Skipped when the old item has no NominalInfo, even if the nominal IDs differ.
        If confirmationType = FCStockItemConfirmationTypeEnum.NominalChange AndAlso oldItem.NominalInfo IsNot Nothing Then
            AddStockItemConfirmation(stockItem, FCStockItemConfirmationSourceEnum.DTS, FCStockItemConfirmationTypeEnum.NominalChange, _
                                     oldItem.NominalInfo.IntegrationDepartment, _
                                     oldItem.NominalInfo.IntegrationSubDepartment, _
                                     oldItem.NominalInfo.IntegrationCostCentre, _
                                     oldItem.NominalInfo.IntegrationNominalDescr, _
                                     oldItem.FCNominalAccountID, _
                                     0)
        End If

        'carry on...
        RefreshDocumentLinesLink(oldItem.FCStockItemID, stockItem.FCStockItemID)

        ' NewStock_NewID is set only after the new item is saved and the document lines are
        ' relinked to its ID.
        oldItem.NewStock_NewID = stockItem.FCStockItemID
        oldItem.NewStock_Transferred = True

        oldItem.Update()
    End Sub

    ''' <summary>
    ''' Matches on the cleaned barcode alone, without a supplier. Unlike the barcode-less variant, a
    ''' different nominal on a matched item is overwritten directly rather than confirmed. When an
    ''' old item has two barcodes, the document lines are relinked once per barcode, and
    ''' NewStock_NewID ends up holding the item from the last barcode.
    ''' </summary>
    Private Sub InitializeNewStockTransfer(ByVal oldItem As StockItem_OLD, ByVal barCode As StockItemBarcode)

        Dim items As New StockItems()
        Dim stockItem As StockItem = Nothing

        If items.LoadByBarCode(Obtaza.Connect.DTS.Component.ClearBarCode(barCode.BarCode)) Then
            stockItem = items(0)
        End If

        If stockItem IsNot Nothing Then
            If oldItem.FCNominalAccountID <> stockItem.FCNominalAccountID Then
                stockItem.FCNominalAccountID = oldItem.FCNominalAccountID
            End If
        Else
            stockItem = items.AddNew()
            stockItem.CompanyID = ActiveCompanyId
            stockItem.BarCode = Obtaza.Connect.DTS.Component.ClearBarCode(barCode.BarCode)
            stockItem.BarCodeTypeID = barCode.BarCodeTypeID
            stockItem.FCNominalAccountID = oldItem.FCNominalAccountID
            stockItem.LoginName = "Init"
        End If
        ' These fields are also overwritten on a matched item, not only on a new one.
        stockItem.SourceID = oldItem.SourceID
        stockItem.ItemCode = oldItem.ItemCode
        stockItem.ItemDescription = oldItem.ItemDescription
        stockItem.SupplierItemCode = oldItem.SupplierItemCode
        stockItem.SupplierItemDescription = oldItem.SupplierItemDescription
        stockItem.Update()

        'carry on...
        RefreshDocumentLinesLink(oldItem.FCStockItemID, stockItem.FCStockItemID)


        oldItem.NewStock_Transferred = True
        oldItem.NewStock_NewID = stockItem.FCStockItemID
        oldItem.Update()
    End Sub

    ''' <summary>
    ''' Calls the relinking stored procedure with bigint OldID and NewID parameters. It enlists in
    ''' DataServer's active transaction when there is one, because ADO.NET rejects a command on a
    ''' connection with a pending transaction unless the command's Transaction is set.
    ''' </summary>
    Private Sub RefreshDocumentLinesLink(ByVal oldID As Int64, ByVal newID As Int64)
        Dim cmd As New SqlCommand("FC_StockItem2_Initialize_1", Obtaza.Connect.Component.DataServer.ActiveConnection)
        If Obtaza.Connect.Component.DataServer.ActiveTransaction IsNot Nothing Then cmd.Transaction = Obtaza.Connect.Component.DataServer.ActiveTransaction
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("OldID", SqlDbType.BigInt)
        cmd.Parameters.Add("NewID", SqlDbType.BigInt)
        cmd.Parameters("OldID").Value = oldID
        cmd.Parameters("NewID").Value = newID
        cmd.ExecuteNonQuery()
    End Sub

#End Region

    ''' <summary>
    ''' Second initialization phase: it only checks line counts and does not migrate items.
    ''' </summary>
    Public Function InitializeNewStock2() As Boolean
        Dim stepArgs As StepStartEventArgs = Nothing
        Try
            RaiseProcessStartEvent()
            _currentStep = -1

            stepArgs = RaiseStepStartEvent(String.Format("{0} Stock Initialization Finilizing...", IntegratedTillSystemName))

            If InitializeImportInternal() = False Then
                RaiseStepErrorEvent(stepArgs, "Init (PHSE II) process failed!")
                Return False
            End If

            InitializeNewStockRecursive2(stepArgs)

            If HasWarnings Then
                RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Warnings.Count))
            Else
                RaiseStepEndEvent(stepArgs)
            End If

            Return True

        Catch excep As Exception
            If excep.Message.Contains("SupplierCode") Then
                Dim msg As String = "The Stock Maintenance system is yet not implemented on this system!"
                RaiseStepErrorEvent(stepArgs, msg)
                Throw New Exception(msg)
            Else
                RaiseStepErrorEvent(stepArgs, excep.Message)
                Throw excep
            End If
        Finally
            RaiseProcessEndEvent()
        End Try
    End Function

    ''' <summary>
    ''' The stored procedure returns one row of six counts, with delivery lines, items and excluded
    ''' lines first and the same three for invoices after. Each line count must equal items plus
    ''' excluded. For example, 120 delivery lines with 100 items and 15 excluded adds the line "120
    ''' &lt;&gt; (100+15)". Any mismatch is thrown as a single exception, which InitializeNewStock2
    ''' reports as a step error.
    ''' </summary>
    Private Sub InitializeNewStockRecursive2(args As StepStartEventArgs)
        Try
            Dim cmd As SqlCommand = PrepareSPCommand("FC_StockItem2_Initialize_3")
            cmd.CommandTimeout = 600
            Dim dt As DataTable = ExecuteSPFillDataTable(cmd)

            Dim delLines As Integer = CInt(dt.Rows(0)(0))
            Dim delItems As Integer = CInt(dt.Rows(0)(1))
            Dim delExcl As Integer = CInt(dt.Rows(0)(2))
            Dim invLines As Integer = CInt(dt.Rows(0)(3))
            Dim invItems As Integer = CInt(dt.Rows(0)(4))
            Dim invExcl As Integer = CInt(dt.Rows(0)(5))

            Dim sb As New StringBuilder()
            If delLines <> (delItems + delExcl) Then
                sb.AppendLine(String.Format("Delivery Line Count do not match: {0} <> ({1}+{2})", delLines, delItems, delExcl))
            End If

            If invLines <> (invItems + invExcl) Then
                sb.AppendLine(String.Format("Invoice Line Count do not match: {0} <> ({1}+{2})", invLines, invItems, invExcl))
            End If

            ' A non-empty builder means at least one of the two checks failed.
            If Not String.IsNullOrEmpty(sb.ToString()) Then
                Throw New Exception(sb.ToString())
            End If

        Catch excep As Exception
            Throw excep
        End Try
    End Sub

#End Region

#Region "Validate & Update Invoice Pending Mapped Items"

    ''' <summary>
    ''' Same entry shape as InitializeNewStock, driving the mis-mapped invoice line check.
    ''' </summary>
    Public Function ValidateInvoicePendingMismapped() As Boolean
        Dim stepArgs As StepStartEventArgs = Nothing
        Try
            RaiseProcessStartEvent()
            _currentStep = -1

            stepArgs = RaiseStepStartEvent(String.Format("{0} Validating Invoice Pending Miss-Mapping...", IntegratedTillSystemName))

            If InitializeImportInternal() = False Then
                RaiseStepErrorEvent(stepArgs, "Init process failed!")
                Return False
            End If

            ValidateInvoicePendingMismappedRecursive(stepArgs)

            If HasWarnings Then
                RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Warnings.Count))
            Else
                RaiseStepEndEvent(stepArgs)
            End If

            Return True

        Catch excep As Exception
            If excep.Message.Contains("SupplierCode") Then
                Dim msg As String = "The Stock Maintenance system is yet not implemented on this system!"
                RaiseStepErrorEvent(stepArgs, msg)
                Throw New Exception(msg)
            Else
                RaiseStepErrorEvent(stepArgs, excep.Message)
                Throw excep
            End If
        Finally
            RaiseProcessEndEvent()
        End Try
    End Function

    ''' <summary>
    ''' No mis-mapped pending lines throws, which the caller reports as a step error. Each line gets
    ''' its own transaction, recording a Change confirmation from its stock item, that item's
    ''' nominal and the line ID. Failures are logged with "N/A" keys and rolled back, without a step
    ''' error event. Progress fires every 25 lines.
    ''' </summary>
    Private Sub ValidateInvoicePendingMismappedRecursive(args As StepStartEventArgs)
        Dim items As New InvoiceCreditLines()
        If Not items.LoadIncorrectlyMappedPending() Then
            Throw New Exception("There are no Incorrectly Mapped Transactions!")
        End If
        Dim totCount As Integer = items.Count
        Dim count As Integer = 0
        For Each item As InvoiceCreditLine In items
            Try
                Obtaza.Connect.Component.DataServer.BeginTransaction()
                AddStockItemConfirmationChangedItem(FCStockItemConfirmationSourceEnum.Validation, FCStockItemConfirmationActionEnum.Change, _
                                                    item.StockItem.NominalInfo, item.StockItem, item.FCInvoiceCreditLineID)
                Obtaza.Connect.Component.DataServer.Commit()
            Catch excep As Exception
                AddDTSException(New DTSException("N/A", "N/A", excep))
                Obtaza.Connect.Component.DataServer.Rollback()
            Finally
                count += 1
                If count Mod 25 = 0 Then RaiseStepProcessEvent(args, count, totCount)
            End Try
        Next
    End Sub

#End Region

#Region "New Stock from Connections Hub"

    ''' <summary>
    ''' Pulls new stock based on the connections hub
    ''' </summary>
    ''' <remarks>
    ''' The supplier matching is done via the supplier code already on the connections hub item.
    ''' </remarks>
    Private Sub TransferHubStockInRecursive(ByVal args As StepStartEventArgs)
        ' Points the hub data layer at the same server connection but at the configured hub
        ' database, which GetAllItems below relies on.
        HubData.Component.InitializeDataServer(Obtaza.Connect.Component.DataServer.ConnectionString, Obtaza.Connect.Franchise.Component.ParameterInfo.ConnectionsHubDatabaseName)

        ' All hub items are loaded at once, so items.Count serves as the progress total.
        Dim items = ACSStockItems.GetAllItems()
        Dim count = 0
        For Each hubItem As ACSStockItem In items
            ' Declared outside the Try so the error log shows whatever code was reached; it stays
            ' empty if GetSupplierCode itself throws.
            Dim supplierCode = String.Empty
            Try
                supplierCode = hubItem.GetSupplierCode()

                Dim supplier As Supplier = Nothing

                ' Central billing suppliers are tried by VALVIDOR code, first with the item's
                ' supplier code and then with its central billing code. Other suppliers are
                ' matched by consolidated code. With no match, the hub supplier code is stored
                ' unchanged.
                If hubItem.IsCentralBillingSupplier() Then
                    supplier = Suppliers.FetchSupplierByVALVIDORCode(supplierCode)
                    If supplier Is Nothing Then supplier = Suppliers.FetchSupplierByVALVIDORCode(hubItem.GetCentralBillingCode())
                Else
                    supplier = Suppliers.FetchSupplierByConsolidatedCode(supplierCode)
                End If

                ' A matched supplier's FC code replaces the hub code; the existing remark above
                ' covers the no-match case.
                If supplier IsNot Nothing Then
                    supplierCode = supplier.FCSupplierCode
                End If

                ' Unlike the DTS path, no explicit transaction is opened per item and nothing is
                ' removed from the hub.
                TransferHubStockIn(hubItem, supplierCode)
            Catch excep As Exception
                Me.AddDTSException(New DTSException(supplierCode, hubItem.ItemCode & "-" & hubItem.ItemDescription, excep))
                RaiseStepErrorEvent(args, excep.Message)
            Finally
                count += 1
                If count Mod 100 = 0 Then
                    RaiseStepProcessEvent(args, count, items.Count)
                End If
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Produces one stock item per barcode that is still non-empty after ClearBarCode, so an item
    ''' with no usable barcode writes nothing. The nominal is resolved from the department with an
    ''' empty sub-department. The lookup goes through DTSStockHubHelper with the Hub source.
    ''' </summary>
    Private Sub TransferHubStockIn(ByVal incomingItem As ACSStockItem, ByVal supplierCode As String)
        Try
            For Each hubBarCode In incomingItem.BarCodes
                If Not String.IsNullOrEmpty(Obtaza.Connect.DTS.Component.ClearBarCode(hubBarCode.BarCode)) Then
                    Dim confirmationType As FCStockItemConfirmationTypeEnum = FCStockItemConfirmationTypeEnum.None

                    Dim nominal As NominalAccount = GetNominal(incomingItem.DepartmentCode, String.Empty)
                    Dim stockItem As StockItem = DTSStockHubHelper.FindStockItem(FCStockItemSourceEnum.Hub, hubBarCode.BarCode, incomingItem.ItemCode, supplierCode)

                    ' A new item takes the resolved nominal and the current user's login name and
                    ' is flagged NewStockItem. An existing item with another nominal is only
                    ' flagged NominalChange and keeps its own nominal.
                    If stockItem Is Nothing Then
                        Dim items As New StockItems()
                        stockItem = items.AddNew()
                        stockItem.CompanyID = ActiveCompanyId
                        stockItem.FCNominalAccountID = nominal.FCNominalAccountID
                        stockItem.LoginName = SecurityToken.Identity.Name
                        confirmationType = FCStockItemConfirmationTypeEnum.NewStockItem
                    ElseIf nominal.FCNominalAccountID <> stockItem.FCNominalAccountID Then
                        confirmationType = FCStockItemConfirmationTypeEnum.NominalChange
                    End If

                    ' Marks the row as hub-sourced, unlike the DTS path which stores 0.
                    stockItem.SourceID = FCStockItemSourceEnum.Hub
                    stockItem.FCSupplierCode = supplierCode
                    stockItem.ItemCode = incomingItem.ItemCode
                    stockItem.ItemDescription = incomingItem.ItemDescription
                    ' The stored barcode is run through ClearBarCode and then
                    ' DropLeadingZeroes. The lookup above is given the raw hubBarCode.BarCode.
                    stockItem.BarCode = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(hubBarCode.BarCode))
                    stockItem.BarCodeTypeID = hubBarCode.BarCodeTypeID
                    stockItem.Update()

                    ' Same confirmation rule as the DTS path, recorded once per written barcode.
                    If confirmationType <> FCStockItemConfirmationTypeEnum.None Then
                        AddStockItemConfirmation(stockItem, FCStockItemConfirmationSourceEnum.DTS, confirmationType, nominal.IntegrationDepartment, nominal.IntegrationSubDepartment, nominal.IntegrationCostCentre, nominal.IntegrationNominalDescr, nominal.FCNominalAccountID, 0)
                    End If
                End If
            Next
        Catch excep As Exception
            Throw excep
        End Try
    End Sub

#End Region

End Class
