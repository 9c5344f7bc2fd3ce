' Moves staged shop purchase invoices and credits into the application's invoice records, and
' creates any stock items and nominal accounts the lines need along the way.
' TransferInInvoiceCredit opens the external connection and initializes the import, then hands off
' to TransferInInvoiceCreditInternal. That method gives each staged document its own transaction:
' it checks for duplicates, builds the header with CreateInvoiceHeader and builds the lines with
' CreateInvoiceLines, which in turn calls CreateStockItemObject and AddFreeOfChargeLine. A
' per-document problem is either recorded as a warning through AddDTSWarning or thrown as a
' DTSException, and a DTSException rolls back only that document. Any other exception stops the
' whole run. The manager's warning list, the base class's error state and the shared NominalUtil
' collection carry state across all of these calls.
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise.DTS.HubData
Imports Obtaza.Connect.DTS
Imports Obtaza.Data.Core
Imports Obtaza.Windows.Forms

''' <summary>
''' Import manager for shop purchase invoices and credits. The three overridden properties feed the
''' base class's progress form and report the import type.
''' </summary>
Public Class DTSPLInvManager
    Inherits ManagerBase

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides ReadOnly Property ProgressFormDescription() As String
        Get
            Return "Please wait while the program imports and validates the information from source tables"
        End Get
    End Property
    Public Overrides ReadOnly Property ProgressFormTitle() As String
        Get
            Return String.Format("Import {0} Purchase Invoices Details", Obtaza.Connect.Component.IntegratedTillSystemName)
        End Get
    End Property
    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.ShopPurchaseInvoice
        End Get
    End Property

    ''' <summary>
    ''' Returns False when initialization or the transfer reports failure, and True otherwise, even
    ''' when there are warnings. Unexpected exceptions are reported on the step and rethrown. The
    ''' Finally block disconnects and raises the process end event on every exit from the Try,
    ''' including the early False returns.
    ''' </summary>
    Public Function TransferInInvoiceCredit() As Boolean

        ' Make connection to SAGE
        Obtaza.Connect.Component.ConnectToSage()

        Dim stepArgs As StepStartEventArgs = Nothing

        Try
            ' Raise Event - Start Process
            Me.RaiseProcessStartEvent()

            Me._currentStep = -1
            stepArgs = Me.RaiseStepStartEvent(String.Format("{0} Purchase Invoice Transfer Started...", Obtaza.Connect.Component.IntegratedTillSystemName))

            ' Initialize object
            If Me.InitializeImportInternal() = False Then
                Me.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            ' Transfer Purchase Invoices
            If Me.TransferInInvoiceCreditInternal() = False Then
                Me.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            ' With warnings the step closes as a warning carrying the count, for example "3
            ' Warnings", but the function still returns True.
            If Me.HasWarnings = True Then
                Me.RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", Me.Warnings.Count))
            Else
                ' Raise Event - End Step
                Me.RaiseStepEndEvent(stepArgs)
            End If

            ' Done
            Return True

        Catch ex As Exception
            Me.RaiseStepErrorEvent(stepArgs, ex.Message)
            Throw ex
        Finally
            ' Disconnect from SAGE
            Obtaza.Connect.Component.DisconnectFromSage()

            ' Raise Event - End Process
            Me.RaiseProcessEndEvent()
        End Try

    End Function
    ''' <summary>
    ''' Returns Not HasErrors, so any document that failed with a DTSException makes the whole
    ''' transfer report False even though the other documents were committed. Other exceptions are
    ''' wrapped with the step description and rethrown as a plain Exception.
    ''' </summary>
    Private Function TransferInInvoiceCreditInternal() As Boolean

        ' Raise Event - Start Step
        Dim stepArgs As StepStartEventArgs = Me.RaiseStepStartEvent("Transferring Invoices")

        Try
            ' Application objects
            Dim oFCInvList As InvoiceCredits
            Dim oDTSInvCreditList As DTSInvoiceCredits

            ' Create a new FC Purch Invoice Collection / Update Collection
            oFCInvList = New InvoiceCredits

            oDTSInvCreditList = New DTSInvoiceCredits
            ' An empty staging list throws here. The catch below wraps it, so the caller sees an
            ' exception rather than a False result.
            If oDTSInvCreditList.LoadByMessage(Obtaza.Connect.Franchise.Component.ParameterInfo.RetailShopCode, DTSMessageEnum.None, DTSDirectionEnum.SHOP) = False Then
                Throw New Exception("There are no New Invoices to be transferred!")
            End If

            ' Iterate and add lines to FC 
            Dim index As Integer = 1
            Dim oDTSPurchInvoice As DTSInvoiceCredit
            For Each oDTSPurchInvoice In oDTSInvCreditList
                ' Each staged document commits or rolls back on its own. A DTSException rolls back
                ' only this document, records it and moves on to the next one. Any other exception
                ' rolls back and aborts the loop, while documents committed earlier stay saved.
                Try
                    ' Start SQL Transaction
                    Obtaza.Connect.Component.DataServer.BeginTransaction()

                    ' Check if invoice already exists, and if not, create the header 
                    If oFCInvList.IsDocumentNumberUnique(Trim(oDTSPurchInvoice.DocumentNumber)) = False Then
                        Me.AddDTSWarning(oDTSPurchInvoice, "Invoice has been already imported")
                    Else
                        Dim oInvoiceCredit As InvoiceCredit = CreateInvoiceHeader(oDTSPurchInvoice)
                        If oInvoiceCredit IsNot Nothing Then
                            CreateInvoiceLines(oDTSPurchInvoice, oInvoiceCredit)
                        End If
                    End If

                    ' The staged row is deleted for imported, duplicate and wholesaler-skipped
                    ' documents alike. Because the delete sits inside the transaction, a failed
                    ' document stays staged for a later run.
                    oDTSInvCreditList.Delete(oDTSPurchInvoice.PurchaseInvoiceCreditID)
                    ' Commit SQL Transaction
                    Obtaza.Connect.Component.DataServer.Commit()

                Catch dtsEx As DTSException
                    ' Add the exception to the collection and continue
                    Me.AddDTSException(dtsEx)
                    ' Rollback SQL Transaction
                    Obtaza.Connect.Component.DataServer.Rollback()

                Catch ex As Exception
                    ' Rollback SQL Transaction
                    Obtaza.Connect.Component.DataServer.Rollback()
                    ' Repass exception
                    Throw ex
                End Try

                ' Raise Event - Process
                Me.RaiseStepProcessEvent(stepArgs, index, oDTSInvCreditList.Count)
                ' Progress counts every document, failed ones included; with five staged documents
                ' the events report 1 of 5 through 5 of 5.
                index += 1
            Next

            ' Raise Event - End Step
            Me.RaiseStepEndEvent(stepArgs)

            ' Return result
            Return (Not Me.HasErrors)

        Catch ex As Exception
            Dim description As String = String.Format("Error occurred while transferring Invoices:{0}{0}{1}", vbNewLine, ex.Message)
            Me.RaiseStepErrorEvent(stepArgs, description)
            Throw New Exception(description)
        End Try

    End Function
    ''' <summary>
    ''' Any failure, including an unknown supplier or two invalid dates, is rethrown as a
    ''' DTSException keyed by supplier reference and document number, so the caller rolls back just
    ''' this document.
    ''' </summary>
    Private Function CreateInvoiceHeader(ByVal dtsInvoice As DTSInvoiceCredit) As InvoiceCredit
        Try
            ' Application objects
            Dim oFCSuppList As New Suppliers
            Dim oFCInvList As New InvoiceCredits

            ' A fresh collection is used on each call, and the header is saved only at Update. The
            ' wholesaler early return therefore leaves the new row unsaved.
            Dim oFCInvoice As InvoiceCredit = oFCInvList.AddNew()
            With oFCInvoice
                ' Try to find supplier based on the Supplier code
                If oFCSuppList.LoadByFCSupplierCode(dtsInvoice.SupplierReference) = False Then
                    Throw New Exception("Supplier Code is not found on Connect database!")
                End If
                ' Only the first supplier returned by the lookup is used. A non-empty EDI code
                ' marks the supplier as a wholesaler.
                If String.IsNullOrEmpty(oFCSuppList(0).FCEDISupplierCode) = False Then
                    ' Make sure all Wholesaler Invoices are ignored as these are imported via EDI file as Domestic Invoices
                    Me.AddDTSWarning(dtsInvoice, "Invoice belongs to a wholesaler supplier and has been ignored as it will be imported via electronic files")
                    Return Nothing
                End If

                ' Fails only when both dates fail IsValidDate; one valid date is enough to
                ' continue.
                If Me.IsValidDate(dtsInvoice.DocumentDate) = False And Me.IsValidDate(dtsInvoice.DeliveryDocumentDate) = False Then
                    Throw New Exception("Both Invoice Date and Delivery Date are missing!")
                End If

                ' Create FC Invoice object and insert fields
                .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                .FCDocumentTypeID = dtsInvoice.DocumentTypeID

                .DeliveryDocumentNumber = dtsInvoice.DeliveryDocumentNumber.Trim()
                .DeliveryDocumentDate = dtsInvoice.DeliveryDocumentDate
                ' The time is stripped from the document date only; the delivery date is stored as
                ' received.
                .DocumentDate = dtsInvoice.DocumentDate.Date
                .DocumentNumber = dtsInvoice.DocumentNumber.Trim()

                .NetValueAdjustment = dtsInvoice.Surcharge
                .DocumentDiscount = 0
                .TotalLineDiscountValue = 0

                ' Header values are converted with the supplier's exchange rate, so a net of 100
                ' at rate 1.2 is stored as 120.
                .TotalNetValue = dtsInvoice.TotalNetValue * oFCSuppList(0).ExRate

                ' Tax is zeroed for foreign suppliers or VAT-exempt shops, whatever the staged tax
                ' value.
                If oFCSuppList(0).IsForeing = True Or Obtaza.Connect.Franchise.Component.ParameterInfo.ShopIsVATExempt Then
                    .TotalTaxValue = 0
                Else
                    .TotalTaxValue = dtsInvoice.TotalTaxValue * oFCSuppList(0).ExRate
                End If

                .FCSupplierCode = dtsInvoice.SupplierReference.Trim()
                .SysNotes = String.Format("Imported from ConnectDT on : {0}", Date.Now.ToString("yyyy.MM.dd_HH.mm"))

                ' The week number is computed from the date-only document date set above.
                .WeekNumber = Obtaza.Connect.Franchise.Component.GetWeekNumber(.DocumentDate)

                ' Leave blank
                .FCSupplierInvoiceID = 0
                ' Leave blank
                .ReferencedInvoiceCreditID = 0
                ' Leave blank
                .SageURN = 0
                .ReconciledDocumentID = 0
                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

                ' For these two partner types the staged SysNotes text is stored as the shop code.
                If Obtaza.Connect.Franchise.Component.ActiveCompany.RCPartnerType = ACSRetailPartners.MELREZA Or Obtaza.Connect.Franchise.Component.ActiveCompany.RCPartnerType = ACSRetailPartners.BrasaRiaDT Then
                    .MELREZAShopCode = dtsInvoice.SysNotes.Trim()
                End If

                ' Update changes to Invoice object
                .Update()
            End With

            ' Return Invoice object
            Return oFCInvoice

        Catch ex As Exception
            Throw New DTSException(dtsInvoice.SupplierReference, dtsInvoice.DocumentNumber, ex)
        End Try

    End Function
    ''' <summary>
    ''' Lines are built from the staged lines and saved one at a time. The header's discount and
    ''' totals are then reconciled, and the header is saved again at the end.
    ''' </summary>
    Private Sub CreateInvoiceLines(ByVal dtsInvoice As DTSInvoiceCredit, ByVal oInvoice As InvoiceCredit)

        For Each oDTSInvoiceLine As DTSInvoiceCreditLine In dtsInvoice.Lines
            Try
                Dim appendConfirmationChange As Boolean = False
                Dim appendConfirmationNewItem As Boolean = False

                Dim oInvoiceCreditLine As InvoiceCreditLine = oInvoice.Lines.AddNew()
                With oInvoiceCreditLine
                    ' This call may add a stock item and set the two confirmation flags. It may
                    ' also overwrite the staged line's Department, which is read further down in
                    ' this method.
                    Dim oStockItem As StockItem = Me.CreateStockItemObject(dtsInvoice, oDTSInvoiceLine, appendConfirmationChange, appendConfirmationNewItem)

                    ' Add Invoice Line
                    .FCStockItemID = 0
                    If oStockItem IsNot Nothing Then
                        .FCStockItemID = oStockItem.FCStockItemID
                    End If

                    .FCInvoiceCreditID = oInvoice.FCInvoiceCreditID
                    .LineNumber = oDTSInvoiceLine.LineNumber

                    .ItemCode = oDTSInvoiceLine.ItemCode.Trim()
                    ' The stock item's code and description are used only when the staged code is
                    ' blank and a stock item was resolved. Otherwise the staged description is
                    ' kept, even if it is empty.
                    If (String.IsNullOrEmpty(.ItemCode) = True) And (oStockItem IsNot Nothing) Then
                        .ItemCode = oStockItem.ItemCode
                        .ItemDescription = oStockItem.ItemDescription.Trim()
                    Else
                        .ItemDescription = oDTSInvoiceLine.ItemDescription.Trim()
                    End If
                    .ItemBarcode = oDTSInvoiceLine.ItemBarcode.Trim()

                    ' The unit price, line net and line discount are all converted with the
                    ' supplier's exchange rate; only the discount is rounded to 2 places.
                    .ItemUnitPrice = oDTSInvoiceLine.UnitPrice * oInvoice.SupplierInfo.ExRate
                    .UnitIdentifier = FCDocumentLineUnitIdentifier.UnitPrice

                    .CaseQuantity = oDTSInvoiceLine.CaseQuantity

                    ' focQuantity stays 0 outside the partner type tested below, so no
                    ' free-of-charge line is added for other partners.
                    Dim focQuantity As Decimal = 0
                    If Obtaza.Connect.Component.ActiveCompany.RCPartnerType = ACSRetailPartners.BrasaRia Then
                        ' For BrasaRia the free-of-charge quantity arrives in hundredths in
                        ' LineEditTypeID. For example, 250 gives 2.5, and a line quantity of
                        ' 10 becomes 7.5 charged units.
                        focQuantity = Convert.ToDecimal(oDTSInvoiceLine.LineEditTypeID)
                        focQuantity = focQuantity / 100D
                        .LineQuantity = oDTSInvoiceLine.LineQuantity - focQuantity
                    Else
                        .LineQuantity = oDTSInvoiceLine.LineQuantity
                    End If
                    .LineNetValue = oDTSInvoiceLine.LineNetValue * oInvoice.SupplierInfo.ExRate

                    .LineDiscountPercent = 0
                    .LineDiscountValue = Math.Round(oDTSInvoiceLine.LineDiscountValue * oInvoice.SupplierInfo.ExRate, 2)

                    ' Foreign suppliers get zero tax even in shops that are not VAT-exempt. The
                    ' header totals are later rebuilt from these lines.
                    If oInvoice.SupplierInfo.IsForeing = True Then
                        .TaxRate = 0
                        .LineTaxValue = 0

                        If Obtaza.Connect.Component.ActiveCompany.RCPartnerType <> ACSRetailPartners.BrasaRia Then
                            ' For foreign suppliers outside BrasaRia, the net is rebuilt from
                            ' the rounded price. For example, 1.2345 rounds to 1.23, and 1.23
                            ' × 4 = 4.92.
                            .ItemUnitPrice = Math.Round(.ItemUnitPrice, 2)
                            .LineNetValue = .ItemUnitPrice * .LineQuantity
                        End If

                    ElseIf Obtaza.Connect.Franchise.Component.ParameterInfo.ShopIsVATExempt = True Then
                        .TaxRate = 0
                        .LineTaxValue = 0
                    Else
                        .TaxRate = oDTSInvoiceLine.TaxRate
                        .LineTaxValue = oDTSInvoiceLine.LineTaxValue
                    End If

                    ' Department may already hold the stock item's integration department if
                    ' CreateStockItemObject replaced it for a hub-sourced item.
                    .IntegrationDepartment = oDTSInvoiceLine.Department
                    .IntegrationSubDepartment = oDTSInvoiceLine.SubDepartment
                    .IntegrationCostCentre = String.Empty
                    ' Nominal fields are copied only when a stock item with nominal info was
                    ' resolved. Otherwise they keep the values the new line was created with.
                    If (oStockItem IsNot Nothing) AndAlso (oStockItem.NominalInfo IsNot Nothing) Then
                        .NominalCode = oStockItem.NominalInfo.NominalCode
                        .CostCentre = oStockItem.NominalInfo.CostCentre
                        .Department = oStockItem.NominalInfo.Department

                        .NominalDescription = oStockItem.NominalInfo.NominalDescription
                    End If

                    ' Update
                    .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

                    ' Update changes to Invoice Line object
                    .Update()

                    ' This runs after the charged line's Update, so the free-of-charge copy picks
                    ' up the saved field values.
                    If Obtaza.Connect.Component.ActiveCompany.RCPartnerType = ACSRetailPartners.BrasaRia And focQuantity > 0 Then
                        Me.AddFreeOfChargeLine(oInvoice, oInvoiceCreditLine, focQuantity)
                    End If

                    ' Add change in nominal for confirmation reason
                    If appendConfirmationChange = True And Obtaza.Connect.Franchise.Component.ParameterInfo.ApplyCustomAnalysisOnEPoSImport = False Then
                        ' NominalUtil is a shared collection: it is reloaded here and its first
                        ' row is read immediately, before any other load can replace it.
                        If NominalUtil.LoadByIntegrationNominal(oDTSInvoiceLine.Department, oDTSInvoiceLine.SubDepartment, String.Empty) = True Then
                            Me.AddStockItemConfirmationChangedItem(FCStockItemConfirmationSourceEnum.ConnectDT, FCStockItemConfirmationActionEnum.INUPDATE, NominalUtil(0), oStockItem, .FCInvoiceCreditLineID)
                        End If
                    End If
                    ' Add new Stock Item for confirmation reason
                    If appendConfirmationNewItem = True Then
                        Me.AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.ConnectDT, FCStockItemConfirmationActionEnum.INUPDATE, oStockItem, oDTSInvoiceLine.Department, oDTSInvoiceLine.SubDepartment, .FCInvoiceCreditLineID)
                    End If

                    ' Update cumulated value of discounts
                    oInvoice.TotalLineDiscountValue += oInvoiceCreditLine.LineDiscountValue
                End With
            Catch ex As Exception
                ' A failing line stops the remaining lines and the final header update. The caller
                ' then rolls back the whole document, header included.
                Throw New DTSException(dtsInvoice.SupplierReference, dtsInvoice.DocumentNumber, ex)
            End Try
        Next

        ' Check and adjust the total allowance value according to header / line discount value
        oInvoice.DocumentDiscount = dtsInvoice.TotalAllowance - oInvoice.TotalLineDiscountValue
        ' TotalLineDiscountValue holds the sum of the charged lines' discounts; free-of-charge
        ' lines are not added. For an invoice with an allowance of 10 and line discounts of 12,
        ' the difference is -2, so the document discount is reset to 12 and a warning is recorded.
        If oInvoice.DocumentDiscount < 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Invoice Then
            oInvoice.DocumentDiscount = oInvoice.TotalLineDiscountValue
            Me.AddDTSWarning(dtsInvoice, String.Format("Total Allowance value on Invoice Header: [{0}] is less than the total line discount value: [{1}] - Total Allowance field has been reset to proper value", dtsInvoice.TotalAllowance, oInvoice.TotalLineDiscountValue))

        ElseIf oInvoice.DocumentDiscount > 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Credit Then
            ' For a credit, a positive difference is reset the same way: an allowance of 8 with
            ' line discounts of 5 gives 3, so the discount becomes 5.
            oInvoice.DocumentDiscount = oInvoice.TotalLineDiscountValue
            Me.AddDTSWarning(dtsInvoice, String.Format("Total Allowance value on Return Header: [{0}] is less than the total line discount value: [{1}] - Total Allowance field has been reset to proper value", dtsInvoice.TotalAllowance, oInvoice.TotalLineDiscountValue))
        End If

        ' For foreign suppliers the header totals are rebuilt from every line, free-of-charge
        ' lines included, replacing the converted totals set on the header earlier.
        If oInvoice.SupplierInfo.IsForeing = True Then
            oInvoice.TotalNetValue = 0
            oInvoice.TotalTaxValue = 0
            For Each oInvLine As InvoiceCreditLine In oInvoice.Lines
                oInvLine.RecalculateLineValues(String.Empty)

                oInvoice.TotalNetValue += oInvLine.LineNetValue
                oInvoice.TotalTaxValue += oInvLine.LineTaxValue
            Next
        End If

        ' Custom analysis is turned on when the staged surcharge is non-zero or the parameter
        ' requires it.
        If oInvoice.NetValueAdjustment <> 0 Or Obtaza.Connect.Franchise.Component.ParameterInfo.ApplyCustomAnalysisOnEPoSImport = True Then
            oInvoice.UseCustomAnalysis = True
            oInvoice.PopulateCustomAnalysis()
        End If

        ' Update Invoice
        oInvoice.Update()
    End Sub

    ''' <summary>
    ''' Strictly later than the cutoff: the cutoff date itself and the default Date value both count
    ''' as invalid.
    ''' </summary>
    Private Function IsValidDate(ByVal d As Date) As Boolean
        Return (d > New Date(1901, 1, 1))
    End Function
    ''' <summary>
    ''' Clones a saved charged line into a second line on the same invoice that carries only the
    ''' free quantity at a 100% discount.
    ''' </summary>
    Private Sub AddFreeOfChargeLine(ByVal oInvoice As InvoiceCredit, ByVal oInvoiceLine As InvoiceCreditLine, ByVal focQuantity As Decimal)
        Dim focLine As InvoiceCreditLine = oInvoice.Lines.AddNew()

        ' Copy fields
        For Each oField As DataField In oInvoiceLine.Fields
            ' Every field except the line's own ID is copied by name, so the clone keeps the
            ' invoice link, line number, price, tax rate and nominal details.
            If oField.FieldName <> "FCInvoiceCreditLineID" Then
                focLine.Fields.Item(oField.FieldName).CurrentValue = oField.CurrentValue
            End If
        Next

        ' With the 10-unit example, the charged line holds 7.5 and this clone holds 2.5 at no
        ' cost.
        focLine.LineQuantity = focQuantity
        focLine.LineDiscountPercent = 100D  ' 100% OFF
        focLine.RecalculateLineValues(True)
        ' Update
        focLine.Update()
    End Sub
    ''' <summary>
    ''' Returns Nothing when both the code and the barcode are blank, and the line is then saved
    ''' with stock item ID 0. Errors are rethrown as a DTSException carrying only the message, which
    ''' CreateInvoiceLines wraps once more.
    ''' </summary>
    Protected Function CreateStockItemObject(ByVal dtsInvoice As DTSInvoiceCredit, ByVal dtsInvoiceLine As DTSInvoiceCreditLine, _
                                             ByRef appendConfirmationChange As Boolean, _
                                             ByRef appendConfirmationNewItem As Boolean) As StockItem

        ' Bypass DRS Null record with no ItemCode and Barcode
        Try
            If String.IsNullOrEmpty(dtsInvoiceLine.ItemCode.Trim()) = True And String.IsNullOrEmpty(dtsInvoiceLine.ItemBarcode.Trim()) = True Then
                Me.AddDTSWarning(dtsInvoice, String.Format("Line: {0} - Both BarCode and ItemCode are empty, a new Stock Item CANNOT be added", dtsInvoiceLine.LineNumber))
                Return Nothing
            End If

            ' Find Stock Item based on Barcode OR ItemCode
            Dim foundStockItem As StockItem = Me.FindStockItem(FCStockItemSourceEnum.Connect, dtsInvoiceLine.ItemBarcode, dtsInvoiceLine.ItemCode, dtsInvoice.SupplierReference)
            ' A newly created item skips the nominal comparison below; its confirmation comes
            ' through appendConfirmationNewItem instead.
            If foundStockItem Is Nothing Then
                ' Create new Stock Item and populate Integration Department and Subdepartment with that coming from EPoS
                foundStockItem = Me.AddStockItem(dtsInvoice, dtsInvoiceLine, appendConfirmationNewItem)
            ElseIf String.IsNullOrEmpty(dtsInvoiceLine.Department) = False And String.IsNullOrEmpty(dtsInvoiceLine.SubDepartment) = False Then
                ' Check if EPoS Nominal Details are different to those of the Stock Item and if this is the case flag it for confirmation
                If NominalUtil.LoadByIntegrationNominal(dtsInvoiceLine.Department, dtsInvoiceLine.SubDepartment, String.Empty) = True Then
                    If NominalUtil(0).FCNominalAccountID <> foundStockItem.FCNominalAccountID Then
                        ' Hub-sourced items under hub integration are never flagged for
                        ' confirmation. Instead the staged Department is replaced with the item's
                        ' own integration department, while the SubDepartment is left unchanged.
                        If foundStockItem.Source = FCStockItemSourceEnum.ConnectionHub And Franchise.Component.ParameterInfo.IntegrateWithConnectionsHub = True Then
                            appendConfirmationChange = False   ' Force never confirm
                            dtsInvoiceLine.Department = foundStockItem.NominalInfo.IntegrationDepartment
                        Else
                            appendConfirmationChange = True
                        End If
                    End If
                End If
            End If

            ' Update Found Stock Item with EPoS information
            If foundStockItem IsNot Nothing Then
                ' Code and description are refreshed from the staged line, for new and found items
                ' alike, unless the item is hub-sourced under hub integration. Blank staged values
                ' never overwrite existing ones.
                If Not (foundStockItem.Source = FCStockItemSourceEnum.ConnectionHub And Franchise.Component.ParameterInfo.IntegrateWithConnectionsHub = True) Then
                    If String.IsNullOrEmpty(dtsInvoiceLine.ItemCode) = False Then
                        foundStockItem.ItemCode = dtsInvoiceLine.ItemCode
                    End If
                    If String.IsNullOrEmpty(dtsInvoiceLine.ItemDescription) = False Then
                        foundStockItem.ItemDescription = dtsInvoiceLine.ItemDescription
                    End If
                    ' Update Stock Item
                    foundStockItem.Update()
                End If
            End If

            ' Return Stock Item object
            Return foundStockItem

        Catch ex As Exception
            Throw New DTSException(dtsInvoice.SupplierReference, dtsInvoice.DocumentNumber, String.Format("Unexpected error occurred while creating stock item:{0}{0}{1}", vbNewLine, ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Always sets appendConfirmationNewItem to True and saves the stock item, even when no nominal
    ''' account could be found or created.
    ''' </summary>
    Private Function AddStockItem(ByVal dtsInvoice As DTSInvoiceCredit, ByVal dtsInvoiceLine As DTSInvoiceCreditLine, ByRef appendConfirmationNewItem As Boolean) As StockItem

        Dim oFCList As StockItems = New StockItems()
        Dim oStockItem As StockItem = oFCList.AddNew()

        ' Insert Stock Item properties
        With oStockItem
            .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
            .ItemCode = dtsInvoiceLine.ItemCode.Trim()
            .ItemDescription = dtsInvoiceLine.ItemDescription.Trim()
            .SourceID = 0

            ' Supplier (Stock Item is linked only later at Revaluation stage)
            .FCSupplierCode = dtsInvoice.SupplierReference
            ' Nominal code
            If NominalUtil.LoadByIntegrationNominal(dtsInvoiceLine.Department, dtsInvoiceLine.SubDepartment, String.Empty) = True Then
                ' The first matching nominal row from the shared NominalUtil collection is used.
                .FCNominalAccountID = NominalUtil(0).FCNominalAccountID
            Else
                ' A missing department and subdepartment pair gets a new nominal account created
                ' from the staged values.
                Try
                    Dim oNominal As NominalAccount = NominalUtil.AddNew()
                    ' Insert Nominal Properties
                    oNominal.CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                    oNominal.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

                    oNominal.IntegrationDepartment = dtsInvoiceLine.Department
                    oNominal.IntegrationSubDepartment = dtsInvoiceLine.SubDepartment

                    ' Update Nominal
                    oNominal.Update()

                    .FCNominalAccountID = oNominal.FCNominalAccountID

                Catch ex As Exception
                    ' If creating the nominal account fails, a warning is recorded and the stock
                    ' item is saved without a nominal account ID.
                    Dim message As String
                    message = "Department/SubDepartment combination: [{0}/{1}] was not found, an error occurred while trying to add it"
                    Me.AddDTSWarning(dtsInvoice, String.Format(message, dtsInvoiceLine.Department, dtsInvoiceLine.SubDepartment))
                End Try
            End If
            ' The barcode passes through ClearBarCode before it is stored, unlike the invoice
            ' line, which keeps the trimmed raw barcode.
            .BarCode = Obtaza.Connect.DTS.Component.ClearBarCode(dtsInvoiceLine.ItemBarcode)
            .BarCodeTypeID = 2
            .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

            ' Update Stock Item
            .Update()
        End With

        ' Set confirmation flag
        appendConfirmationNewItem = True

        ' Return Stock Item
        Return oStockItem
    End Function
    ''' <summary>
    ''' Keeps at most one warning per supplier and document number pair. A second distinct message
    ''' is appended to the existing warning, and an exact repeat is dropped.
    ''' </summary>
    Private Sub AddDTSWarning(ByVal dtsInvoice As DTSInvoiceCredit, ByVal warningMessage As String)
        ' Add command to warning list

        For Each oWarning As DTSWarning In Me._warnings
            ' The match uses the untrimmed supplier reference and document number, and the loop
            ' stops at the first match.
            If oWarning.SupplierCode = dtsInvoice.SupplierReference And oWarning.DocumentNumber = dtsInvoice.DocumentNumber Then
                If oWarning.Message <> warningMessage Then
                    oWarning.AppendMessage(warningMessage)
                End If
                Exit Sub
            End If
        Next
        ' Add new warning
        Me._warnings.Add(New DTSWarning(dtsInvoice.SupplierReference, dtsInvoice.DocumentNumber, warningMessage))
    End Sub


End Class
