' Serves as the base for import managers. It reports progress through ISupportProgress events,
' collects errors and warnings, moves processed files to an archive folder, finds stock items, and
' records stock item confirmations. Each import step is wrapped in RaiseStepStartEvent, then
' either RaiseStepEndEvent or RaiseStepErrorEvent, with the returned args passed through so every
' event carries the same step number. InitializeImportInternal creates the error and warning
' collections, and AddDTSException loops over _errors, so initialization has to run first. Stock
' lookups return the first item found, and the confirmation methods save a new
' StockItemConfirmation row straight away through Update.
Imports System.IO
Imports Obtaza.CodeBase
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.Franchise.DTS.HubData
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms

''' <summary>
''' Derived managers supply the progress form texts and the import kind, and reuse the shared step,
''' error, lookup and confirmation plumbing.
''' </summary>
Public MustInherit Class ManagerBase
    Inherits Obtaza.Connect.Franchise.ManagerBase
    Implements ISupportProgress

#Region "Enums"

    ' ReSharper disable once InconsistentNaming
    Enum ImportTypeEnumX
        ''' <summary>
        ''' Values returned by the abstract ImportType property to identify which import a concrete
        ''' manager performs.
        ''' </summary>
        SupplierInvoice
        ShopDelivery
        StockItems
        SupplierAccounts
        PriceHistory
        SupplierDelivery
        StockItemsCleanUp
        ShopPurchaseInvoice
    End Enum

#End Region

#Region "Properties"

    ''' <summary>
    ''' Incremented by RaiseStepStartEvent only, so step numbers keep rising for the life of the
    ''' instance; the first step reported is 1.
    ''' </summary>
    Protected _currentStep As Int32
    ''' <summary>
    ''' Stays Nothing until InitializeImportInternal runs, which is why HasErrors checks for
    ''' Nothing.
    ''' </summary>
    Protected _errors As DTSExceptionCollection
    Protected _warnings As DTSWarningCollection

    ' Cache instances of various utils for performance
    Private _nominalUtil As NominalAccounts

#End Region

#Region "Constructors"

#End Region

#Region "ISupportProgress Implementation"

#End Region

#Region "Abstract Members"

    ''' <summary>
    ''' Returned unchanged by GetTitle for the progress form.
    ''' </summary>
    Public MustOverride ReadOnly Property ProgressFormTitle As String

    ''' <summary>
    ''' Returned unchanged by GetDescription.
    ''' </summary>
    Public MustOverride ReadOnly Property ProgressFormDescription As String

    Public MustOverride ReadOnly Property ImportType As ImportTypeEnumX

#End Region

#Region "Methods - Misc"

    ''' <summary>
    ''' Moves the file into ParameterInfo.ArchivePath under its own name. If a file of that name is
    ''' already there, the name gets a timestamp prefix, so invoice.csv becomes
    ''' yyyy.MM.dd_HH.mm.ss_invoice.csv with the current time filled in. Every exception is
    ''' swallowed, so a failed move leaves the source where it was and the caller is not told.
    ''' </summary>
    Protected Sub MoveFileToArchive(ByVal fileName As String)
        Try
            Dim archiveFileName As String = Path.GetFileName(fileName)

            If File.Exists(MyFile.Join(ParameterInfo.ArchivePath, archiveFileName)) Then
                archiveFileName = String.Format("{0}_{1}", Date.Now.ToString("yyyy.MM.dd_HH.mm.ss"), archiveFileName)
            End If

            archiveFileName = MyFile.Join(ParameterInfo.ArchivePath, archiveFileName)

            ' File.Move does not overwrite, so a name that still clashes after prefixing throws
            ' and ends in the empty Catch.
            File.Move(fileName, archiveFileName)
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Methods - Errors and Warnings"

    Public ReadOnly Property Errors As DTSExceptionCollection
        Get
            Return _errors
        End Get
    End Property

    Public ReadOnly Property Warnings As DTSWarningCollection
        Get
            Return _warnings
        End Get
    End Property

    ''' <summary>
    ''' Returns False both before initialization (collection is Nothing) and when the collection is
    ''' empty.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            If _errors Is Nothing Then
                Return False

            Else
                Return _errors.Count > 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as HasErrors, applied to the warnings collection.
    ''' </summary>
    Public ReadOnly Property HasWarnings As Boolean
        Get
            If _warnings Is Nothing Then
                Return False

            Else
                Return _warnings.Count > 0
            End If
        End Get
    End Property

#End Region

#Region "Methods - Initialize"

    ''' <summary>
    ''' Created on first access and cached, so one NominalAccounts instance serves the whole
    ''' manager.
    ''' </summary>
    Protected ReadOnly Property NominalUtil As NominalAccounts
        Get
            If _nominalUtil Is Nothing Then
                _nominalUtil = New NominalAccounts
            End If

            Return _nominalUtil
        End Get
    End Property

    ''' <summary>
    ''' Runs as its own progress step named "Initializing Import". It replaces both collections with
    ''' empty ones, so calling it again discards earlier errors and warnings. On failure it raises a
    ''' step error and then rethrows, so the caller still sees the exception.
    ''' </summary>
    Protected Overloads Overridable Function InitializeImportInternal() As Boolean
        Dim args As StepStartEventArgs = Nothing

        Try
            args = RaiseStepStartEvent("Initializing Import")

            _errors = New DTSExceptionCollection
            _warnings = New DTSWarningCollection

            RaiseStepEndEvent(args)

            Return True

        Catch ex As Exception
            RaiseStepErrorEvent(args, ex.Message)

            Throw ex
        End Try
    End Function

#End Region

#Region "Methods - Archive"

    ''' <summary>
    ''' Merges errors per supplier and document: only the first exception for a given SupplierCode
    ''' and DocumentNumber pair is kept. For example, with an existing error (S1, D100, "Missing
    ''' price"), a new (S1, D100, "Bad qty") is appended to it, a repeat of "Missing price" is
    ''' dropped, and (S1, D101, ...) is added as a separate entry.
    ''' </summary>
    Protected Sub AddDTSException(ByVal ex As DTSException)
        For Each existingException As DTSException In _errors
            If existingException.SupplierCode = ex.SupplierCode And existingException.DocumentNumber = ex.DocumentNumber Then
                If existingException.Message <> ex.Message Then
                    existingException.AppendMessage(ex.Message)
                End If

                Exit Sub
            End If
        Next

        _errors.Add(ex)
    End Sub

#End Region

#Region "StockItemConfirmation Methods"

    ''' <summary>
    ''' Convenience overload; the missing second and third barcodes are passed as empty strings,
    ''' which the full overload skips.
    ''' </summary>
    Protected Function FindStockItem(ByVal source As FCStockItemSourceEnum, ByVal barCode1 As String, ByVal itemCode As String, ByVal supplierCode As String) As StockItem
        Return FindStockItem(source, barCode1, String.Empty, String.Empty, itemCode, supplierCode)
    End Function

    ''' <summary>
    ''' Passes an empty third barcode to the full overload.
    ''' </summary>
    Protected Function FindStockItem(ByVal source As FCStockItemSourceEnum, ByVal barCode1 As String, ByVal barCode2 As String, ByVal itemCode As String, ByVal supplierCode As String) As StockItem
        Return FindStockItem(source, barCode1, barCode2, String.Empty, itemCode, supplierCode)
    End Function

    ''' <summary>
    ''' Chooses between two strategies with ParameterInfo.IntegrateWithConnectionsHub. The hub path
    ''' asks DTSStockHubHelper with each barcode in turn, and barcodes 2 and 3 are tried only when
    ''' not empty. The local path tries the three barcodes in turn, then falls back to a code lookup
    ''' that depends on the source. The first match wins.
    ''' </summary>
    Protected Function FindStockItem(ByVal source As FCStockItemSourceEnum, ByVal barCode1 As String, ByVal barCode2 As String, ByVal barCode3 As String, ByVal itemCode As String, ByVal supplierCode As String) As StockItem
        Dim stock As StockItem = Nothing
        If ParameterInfo.IntegrateWithConnectionsHub Then
            stock = DTSStockHubHelper.FindStockItem(source, barCode1, itemCode, supplierCode)

            ' Item and supplier codes are sent with every hub query; the hub path has no separate
            ' item-code fallback.
            If stock Is Nothing And Not String.IsNullOrEmpty(barCode2) Then
                stock = DTSStockHubHelper.FindStockItem(source, barCode2, itemCode, supplierCode)
            End If

            If stock Is Nothing And Not String.IsNullOrEmpty(barCode3) Then
                stock = DTSStockHubHelper.FindStockItem(source, barCode3, itemCode, supplierCode)
            End If

        Else
            '' Find by BarCode1
            stock = FindStockItemByBarCode(barCode1)

            If stock Is Nothing Then
                '' Find by BarCode2
                stock = FindStockItemByBarCode(barCode2)
            End If

            If stock Is Nothing Then
                '' Find by BarCode3
                stock = FindStockItemByBarCode(barCode3)
            End If

            ' Shop deliveries and invoices match on the supplier's own item code, after the
            ' supplier code is converted with Suppliers.GetFCSupplierCode. Every other source
            ' matches on item code and the supplier code as given.
            If source = FCStockItemSourceEnum.DeliveriesAndInvoicesToShops Then
                If stock Is Nothing Then
                    '' Find by ItemCode on Supplier's SuppliersItemCode
                    stock = FindStockItemBySupplierItemCode(itemCode, Suppliers.GetFCSupplierCode(supplierCode))
                End If
            Else
                If stock Is Nothing Then
                    '' Find by ItemCode and SupplierCode
                    stock = FindStockItemByItemCode(itemCode, supplierCode)
                End If
            End If
        End If

        Return stock
    End Function

    ''' <summary>
    ''' Normalizes with ClearBarCode, returns Nothing for an empty result, and then tries the
    ''' barcode as given before retrying with DropLeadingZeroes applied. When several items match,
    ''' the first one loaded is returned.
    ''' </summary>
    Protected Function FindStockItemByBarCode(barCode As String) As StockItem
        barCode = ClearBarCode(barCode)

        If String.IsNullOrEmpty(barCode) Then
            Return Nothing
        End If

        Dim stocks As New StockItems()
        If stocks.LoadByBarCode(barCode) Then
            Return stocks(0)

        Else
            barCode = DropLeadingZeroes(barCode)
            If stocks.LoadByBarCode(barCode) Then
                Return stocks(0)
            Else
                Return Nothing
            End If
        End If
    End Function

    Private Function FindStockItemByItemCode(itemCode As String, supplierCode As String) As StockItem
        ' Blank or whitespace-only codes return Nothing without a query; Trim is called on the
        ' argument, so it must not be Nothing.
        If String.IsNullOrEmpty(itemCode.Trim()) Then
            Return Nothing
        End If

        Dim stocks As New StockItems()
        If stocks.LoadByItemCode(itemCode, supplierCode) Then
            Return stocks(0)

        Else
            Return Nothing
        End If
    End Function

    Private Function FindStockItemBySupplierItemCode(supplierItemCode As String, supplierCode As String) As StockItem
        ' Same blank check as FindStockItemByItemCode before querying by supplier item code.
        If String.IsNullOrEmpty(supplierItemCode.Trim()) Then
            Return Nothing
        End If

        Dim stocks As New StockItems()
        If stocks.LoadBySupplierItemCode(supplierItemCode, supplierCode) Then
            Return stocks(0)

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Records a pending confirmation of a change to an existing item and saves it immediately
    ''' through Update.
    ''' </summary>
    Protected Sub AddStockItemConfirmation(stock As StockItem, source As FCStockItemConfirmationSourceEnum, confType As FCStockItemConfirmationTypeEnum,
                                           changedDep As String, changedSubDep As String, changedCC As String, changedDescr As String, changedNominalID As Int64,
                                           documentLineID As Int64)

        Dim confirmations As New StockItemConfirmations()
        Dim conf As StockItemConfirmation = Nothing

        ' Only NominalChanged is deduplicated. It is skipped when the item already has any
        ' confirmation with the same ChangedNominalID, whatever that confirmation's type or
        ' source; other types always add a row.
        If confType = FCStockItemConfirmationTypeEnum.NominalChanged Then
            '' check if there is an existing confirmation for the item
            conf = GetExistingStockItemConfirmationItem(stock.FCStockItemID, changedNominalID)

            If conf IsNot Nothing Then
                '' the confirmation has already been added, so don't do anything
                Return
            End If
        End If

        conf = confirmations.AddNew()

        conf.CompanyID = ActiveCompanyId
        conf.LoginName = SecurityToken.Identity.Name
        conf.FCStockItemID = stock.FCStockItemID
        conf.FCDocumentLineID = documentLineID
        conf.ConfirmationSourceID = source

        ' Items flagged IgnoreChanges are stored as CatPerNominal with action None, overriding the
        ' requested type.
        If stock.IgnoreChanges Then
            conf.ConfirmationTypeID = FCStockItemConfirmationTypeEnum.CatPerNominal
            conf.ConfirmationActionID = FCStockItemConfirmationActionEnum.None

        Else
            conf.ConfirmationTypeID = confType
            conf.ConfirmationActionID = FCStockItemConfirmationActionEnum.ExistingItemChanged
        End If

        conf.ChangedDep = changedDep
        conf.ChangedSubDep = changedSubDep
        conf.ChangedCC = changedCC
        conf.ChangedDepDescr = changedDescr
        conf.ChangedNominalID = changedNominalID

        conf.Update()
    End Sub

    ''' <summary>
    ''' Like AddStockItemConfirmation, but the type is NominalChanged and the department,
    ''' sub-department, cost centre, description and nominal ID all come from the given nominal
    ''' account.
    ''' </summary>
    Protected Sub AddStockItemConfirmationChangedItem(source As FCStockItemConfirmationSourceEnum, action As FCStockItemConfirmationActionEnum, nominal As NominalAccount,
                                                      stock As StockItem, documentLineID As Int64)

        Dim conf As StockItemConfirmation = Nothing

        ' Supplier account imports skip the duplicate check and always add a row; every other
        ' source adds nothing when the item already has a confirmation for this nominal ID.
        If source <> FCStockItemConfirmationSourceEnum.SupplierAccounts Then
            '' check if there is an existing confirmation for the item
            conf = GetExistingStockItemConfirmationItem(stock.FCStockItemID, nominal.FCNominalAccountID)

            If conf IsNot Nothing Then
                '' the confirmation has already been added, so don't do anything
                Return
            End If
        End If

        Dim confirmations As New StockItemConfirmations()

        conf = confirmations.AddNew()

        conf.CompanyID = ActiveCompanyId
        conf.FCStockItemID = stock.FCStockItemID
        conf.FCDocumentLineID = documentLineID
        conf.ConfirmationSourceID = source

        If stock.IgnoreChanges Then
            conf.ConfirmationTypeID = FCStockItemConfirmationTypeEnum.CatPerNominal
            conf.ConfirmationActionID = FCStockItemConfirmationActionEnum.None
        Else
            conf.ConfirmationTypeID = FCStockItemConfirmationTypeEnum.NominalChanged
            conf.ConfirmationActionID = action
        End If

        conf.LoginName = SecurityToken.Identity.Name

        conf.ChangedDep = nominal.IntegrationDepartment
        conf.ChangedSubDep = nominal.IntegrationSubDepartment
        conf.ChangedCC = nominal.IntegrationCostCentre
        conf.ChangedDepDescr = nominal.IntegrationNominalDescr
        conf.ChangedNominalID = nominal.FCNominalAccountID

        conf.Update()
    End Sub

    ''' <summary>
    ''' Always adds a NewItem confirmation, with no duplicate check and no IgnoreChanges override.
    ''' Cost centre and description are left empty, and the nominal ID is taken from the stock item
    ''' itself.
    ''' </summary>
    Protected Sub AddStockItemConfirmationNewItem(source As FCStockItemConfirmationSourceEnum, action As FCStockItemConfirmationActionEnum, stock As StockItem,
                                                  changedDep As String, changedSubDep As String, documentLineID As Int64)

        Dim confirmations As New StockItemConfirmations()

        Dim conf As StockItemConfirmation = confirmations.AddNew()

        conf.CompanyID = ActiveCompanyId
        conf.FCStockItemID = stock.FCStockItemID
        conf.FCDocumentLineID = documentLineID
        conf.ConfirmationSourceID = source
        conf.ConfirmationTypeID = FCStockItemConfirmationTypeEnum.NewItem
        conf.ConfirmationActionID = action
        conf.LoginName = SecurityToken.Identity.Name

        conf.ChangedDep = changedDep
        conf.ChangedSubDep = changedSubDep
        conf.ChangedCC = String.Empty
        conf.ChangedDepDescr = String.Empty
        conf.ChangedNominalID = stock.FCNominalAccountID

        conf.Update()
    End Sub

    ''' <summary>
    ''' Loads all confirmations for the item and returns the first with the given nominal ID. For
    ''' example, if item 42 has rows with nominal 7 and 9, asking for 9 returns the second row and
    ''' asking for 5 returns Nothing.
    ''' </summary>
    Private Function GetExistingStockItemConfirmationItem(ByVal fcStockItemID As Int64, ByVal changeNominalID As Int64) As StockItemConfirmation
        Dim confirmations As New StockItemConfirmations()
        If confirmations.LoadByStockItemID(fcStockItemID) Then
            For Each conf As StockItemConfirmation In confirmations
                If conf.ChangedNominalID = changeNominalID Then
                    '' the confirmation has already been added
                    Return conf
                End If
            Next
        End If

        Return Nothing
    End Function

#End Region

#Region "Progress Methods"

    Protected Sub RaiseProcessStartEvent() Implements ISupportProgress.RaiseProcessStartEvent
        RaiseEvent ProcessStart(Me, New EventArgs)
    End Sub

    Protected Sub RaiseProcessEndEvent() Implements ISupportProgress.RaiseProcessEndEvent
        RaiseEvent ProcessEnd(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Each call opens a new step; the third call in a run reports step 3. Cancel is always
    ''' disabled. The returned args must be passed to the end, error, warning and progress methods
    ''' so they report the same step number and name.
    ''' </summary>
    Protected Function RaiseStepStartEvent(stepName As String) As StepStartEventArgs Implements ISupportProgress.RaiseStepStartEvent
        _currentStep += 1

        Dim args As New StepStartEventArgs(_currentStep, stepName) With {
            .AllowCancel = False
        }

        RaiseEvent StepStart(Me, args)

        Return args
    End Function

    Protected Sub RaiseStepEndEvent(args As StepStartEventArgs) Implements ISupportProgress.RaiseStepEndEvent
        Dim eventArgs As New StepEndEventArgs(args.StepNo, True, False)

        RaiseEvent StepEnd(Me, eventArgs)
    End Sub

    Protected Sub RaiseStepErrorEvent(args As StepStartEventArgs, helpText As String) Implements ISupportProgress.RaiseStepErrorEvent
        ' The step name forms the heading, so a failure in initialization reads "Initializing
        ' Import Failed!", with helpText as the detail.
        Dim eventArgs As New StepErrorEventArgs(args.StepNo, String.Format("{0} Failed!", args.StepName), helpText)

        RaiseEvent StepError(Me, eventArgs)
    End Sub

    Protected Sub RaiseStepWarningEvent(args As StepStartEventArgs, helpText As String) Implements ISupportProgress.RaiseStepWarningEvent
        ' Same pattern as the error event, with "Warning!" appended to the step name.
        Dim eventArgs As New StepWarningEventArgs(args.StepNo, String.Format("{0} Warning!", args.StepName), helpText)

        RaiseEvent StepWarning(Me, eventArgs)
    End Sub

    ''' <summary>
    ''' Carries the current record number and the total for the step identified by args, so
    ''' listeners can show record-level progress.
    ''' </summary>
    Protected Sub RaiseStepProcessEvent(args As StepStartEventArgs, recordNo As Int32, totalRecords As Int32) Implements ISupportProgress.RaiseStepProcessEvent
        Dim eventArgs As New StepProgressEventArgs(args, recordNo, totalRecords)

        RaiseEvent StepProgress(Me, eventArgs)
    End Sub

#End Region

    Public Function GetDescription() As String Implements ISupportProgress.GetDescription
        Return ProgressFormDescription
    End Function

    Public Function GetTitle() As String Implements ISupportProgress.GetTitle
        Return ProgressFormTitle
    End Function

    ''' <summary>
    ''' Shadows hides any same-named member of the inherited manager base, so the Raise methods
    ''' above fire these events, which are also the ones exposed through ISupportProgress.
    ''' </summary>
    Public Shadows Event ProcessEnd As ISupportProgress.ProcessEndEventHandler Implements ISupportProgress.ProcessEnd

    Public Shadows Event ProcessStart As ISupportProgress.ProcessStartEventHandler Implements ISupportProgress.ProcessStart

    Public Shadows Event StepEnd As ISupportProgress.StepEndEventHandler Implements ISupportProgress.StepEnd

    Public Shadows Event StepError As ISupportProgress.StepErrorEventHandler Implements ISupportProgress.StepError

    Public Shadows Event StepProgress As ISupportProgress.StepProgressEventHandler Implements ISupportProgress.StepProgress

    Public Shadows Event StepStart As ISupportProgress.StepStartEventHandler Implements ISupportProgress.StepStart

    Public Shadows Event StepWarning As ISupportProgress.StepWarningEventHandler Implements ISupportProgress.StepWarning

    ''' <summary>
    ''' Always returns Nothing, so progress consumers get no data source from this class.
    ''' </summary>
    Public Function GetDataSource() As Object Implements ISupportProgress.GetDataSource
        Return Nothing
    End Function

End Class
