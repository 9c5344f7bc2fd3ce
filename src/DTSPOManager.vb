' Imports the shop's staged delivery records into purchase orders, one database transaction per
' staged order. TransferInPurchaseOrder wraps the run: it connects, raises the progress events,
' runs initialization and then the internal transfer, and in Finally disconnects and ends the
' process. For each staged order, TransferInPurchaseOrderInternal warns on duplicate document
' numbers; otherwise it builds a header with CreateOrderHeader and lines with CreateOrderLines,
' which find or create stock items through CreateStockItemObject and AddStockItem. The staged
' record is then deleted and the transaction committed. A DTSException is recorded and rolled back
' so the loop carries on, while any other exception rolls back and aborts the run.
Imports Obtaza.Connect
Imports Obtaza.Connect.Franchise
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.Common
Imports Obtaza.Data.Core
Imports Obtaza.Connect.Franchise.DTS.HubData
Imports System.ComponentModel

''' <summary>
''' Relies on ManagerBase for the step and process events, the step counter, and the warning and
''' error collections (_warnings, HasWarnings, HasErrors) filled during the transfer.
''' </summary>
Public Class DTSPOManager
    Inherits ManagerBase

#Region "Declarations and Properties"
    Public Overrides ReadOnly Property ProgressFormDescription As String
        Get
            Return "Please wait while the program imports and validates the information from source tables"
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormTitle As String
        Get
            ' The title is built at run time from the integrated till system name held on
            ' Component.
            Return String.Format("Import {0} Delivery Details", Component.IntegratedTillSystemName)
        End Get
    End Property

    Public Overrides ReadOnly Property ImportType As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.ShopDelivery
        End Get
    End Property

#End Region

#Region "Integrate Order"

    ''' <summary>
    ''' Returns False when initialization or the transfer reports failure and True otherwise, even
    ''' when warnings were raised; unexpected exceptions are shown on the step and then rethrown.
    ''' </summary>
    Public Function TransferInPurchaseOrder() As Boolean
        ' The connection is opened before Try, so if it throws, the Finally block below never runs
        ' and no process end event is raised.
        Component.ConnectToSage()
        Dim oStepEventArgs As Windows.Forms.StepStartEventArgs = Nothing
        Try
            RaiseProcessStartEvent()

            ' Resets the step counter kept by ManagerBase before the first step event of this run.
            _currentStep = -1
            oStepEventArgs = RaiseStepStartEvent(String.Format("{0} Purchase Order Transfer Started...", Component.IntegratedTillSystemName))

            ' A failed initialization stops the run before any staged order is read.
            If Not InitializeImportInternal() Then
                RaiseStepErrorEvent(oStepEventArgs, "Import process failed!")
                Return False
            End If

            If Not TransferInPurchaseOrderInternal() Then
                RaiseStepErrorEvent(oStepEventArgs, "Import process failed!")
                Return False
            End If

            ' Warnings collected during the transfer turn the closing step into a warning step,
            ' but the method still returns True.
            If HasWarnings Then
                RaiseStepWarningEvent(oStepEventArgs, String.Format("{0} Warnings", Warnings.Count))
            Else
                RaiseStepEndEvent(oStepEventArgs)
            End If

            Return True

        Catch ex As Exception
            RaiseStepErrorEvent(oStepEventArgs, ex.Message)
            Throw ex
        Finally
            ' Finally runs on every exit after the Try starts, including the early Return False
            ' paths, so the disconnect and process end event always follow a started run.
            Component.DisconnectFromSage()
            RaiseProcessEndEvent()
        End Try
    End Function

    ''' <summary>
    ''' Returns Not HasErrors, so any DTSException recorded by AddDTSException makes the result
    ''' False, even though the other orders were still processed and committed.
    ''' </summary>
    Private Function TransferInPurchaseOrderInternal() As Boolean
        Dim oStepEventArgs As Windows.Forms.StepStartEventArgs = RaiseStepStartEvent("Transferring Deliveries")

        Try
            Dim oOrders As New PurchaseOrders
            Dim oDTSOrders As New DTSPurchaseOrders
            ' When there is nothing to load, an exception is thrown rather than False returned;
            ' the outer Catch wraps it, so an empty queue ends the run with an error.
            If Not oDTSOrders.LoadByMessage(Component.ParameterInfo.RetailShopCode, DTSMessageEnum.NewPurchaseOrder, DTSDirectionEnum.Upload) Then
                Throw New Exception("There are no New Deliveries to be transferred!")
            End If

            Dim index As Integer = 1
            For Each oDTSOrder As DTSPurchaseOrder In oDTSOrders
                Try
                    ' Each staged order gets its own transaction, so the header, lines, stock
                    ' items, nominal accounts and the deletion of the staged record commit or roll
                    ' back together.
                    Component.DataServer.BeginTransaction()
                    ' check if already imported
                    If Not oOrders.IsDocumentNumberUnique(oDTSOrder.OrderReturnNumber.Trim) Then
                        ' A duplicate is only warned about; the staged record is still deleted and
                        ' committed below, so a repeated delivery leaves the queue without
                        ' creating a second order.
                        AddDTSWarning(oDTSOrder, "Delivery has been already imported")
                    Else
                        ' Create order header
                        Dim oOrder As PurchaseOrder = CreateOrderHeader(oDTSOrder)
                        ' now we need to create the order and lines based on details from the suppliers file
                        CreateOrderLines(oDTSOrder, oOrder)
                    End If
                    'Delete DTS order
                    oDTSOrders.Delete(oDTSOrder.PurchaseOrderReturnID)

                    Component.DataServer.Commit()
                Catch ex As DTSException
                    ' A DTSException is a failure of this order alone: it is recorded, the order's
                    ' changes and the deletion are rolled back so the staged record stays, and the
                    ' loop moves on.
                    AddDTSException(ex)
                    Component.DataServer.Rollback()
                Catch ex As Exception
                    ' Any other exception rolls back only the current order and aborts the loop;
                    ' orders committed earlier stay committed.
                    Component.DataServer.Rollback()
                    Throw ex
                End Try
                ' Progress is reported for every staged order, failed or not, with index running
                ' from 1 to Count.
                RaiseStepProcessEvent(oStepEventArgs, index, oDTSOrders.Count)
                index += 1
            Next

            RaiseStepEndEvent(oStepEventArgs)
            Return Not HasErrors
        Catch ex As Exception
            ' vbCrLf is used twice, putting a blank line between the heading and the inner
            ' message.
            Dim message As String = String.Format("Error occurred while transferring Deliveries:{0}{0}{1}", vbCrLf, ex.Message)
            RaiseStepErrorEvent(oStepEventArgs, message)
            Throw New Exception(message)
        End Try
    End Function

    ''' <summary>
    ''' Every failure, including a missing supplier or missing dates, is wrapped in a DTSException
    ''' tagged with supplier reference and order number, so the caller treats it as a failure of
    ''' this order only.
    ''' </summary>
    Private Function CreateOrderHeader(dtsOrder As DTSPurchaseOrder) As PurchaseOrder
        Try
            Dim oSuppliers As New Suppliers
            Dim oOrders As New PurchaseOrders
            Dim oOrder As PurchaseOrder = oOrders.AddNew()

            With oOrder
                ' The first supplier matching the reference supplies the exchange rate and the
                ' foreign flag used for every amount on this order.
                If Not oSuppliers.LoadByFCSupplierCode(dtsOrder.SupplierReference) Then
                    Throw New Exception("Supplier Code is not found on Connect database!")
                End If

                ' Validation
                If Not IsValidDate(dtsOrder.OrderReturnDate) And Not IsValidDate(dtsOrder.DeliveryDocumentDate) Then
                    ' A date counts as valid only after 1 Jan 1901, and the order is rejected only
                    ' when both dates fail; one valid date is enough.
                    Throw New Exception("Both Order Date and Delivery Date are missing!")
                End If

                ' Document fields
                .CompanyID = Component.ActiveCompanyID
                .FCDocumentTypeID = dtsOrder.DocumentTypeID
                .DeliveryDocumentNumber = dtsOrder.DeliveryDocumentNumber.Trim
                .DeliveryDocumentDate = dtsOrder.DeliveryDocumentDate
                ' .Date strips the time of day from the order date.
                .DocumentDate = dtsOrder.OrderReturnDate.Date
                .DocumentNumber = dtsOrder.OrderReturnNumber.Trim
                .DocumentDiscount = 0
                .TotalLineDiscountValue = 0
                ' Converted by the supplier exchange rate, e.g. a staged net of 100 at ExRate 1.2
                ' gives 120. These header totals are provisional: CreateOrderLines recomputes them
                ' from the saved lines.
                .TotalNetValue = dtsOrder.TotalNetValue * oSuppliers(0).ExRate
                ' A foreign supplier or a VAT-exempt shop gives the header zero tax.
                If oSuppliers(0).IsForeing Or Component.ParameterInfo.ShopIsVATExempt Then
                    .TotalTaxValue = 0
                Else
                    .TotalTaxValue = dtsOrder.TotalTaxValue * oSuppliers(0).ExRate
                End If
                .FCSupplierCode = dtsOrder.SupplierReference.Trim
                .ImportedBy = Component.SecurityToken.Identity.Name
                .ImportedDate = System.DateTime.Now.Date
                ' Provisional count from the staged lines; CreateOrderLines overwrites it with the
                ' number of lines actually added.
                .OriginalLineCount = dtsOrder.Lines.Count
                .ReconciledDocumentID = 0
                .LoginName = .ImportedBy

                ' Only for the two listed partner types is the VME shop code taken from the staged
                ' SysNotes field.
                If Component.ActiveCompany.RCPartnerType = ACSRetailPartners.BALAutomation Or Component.ActiveCompany.RCPartnerType = ACSRetailPartners.BALInception Then
                    ' Last ditch atempt to get the VME Shop Code
                    .VMEShopCode = dtsOrder.SysNotes.Trim
                End If
                ' Saved before any line is built, because each line copies
                ' oOrder.FCPurchaseOrderID.
                .Update()
            End With
            Return oOrder
        Catch ex As Exception
            Throw New DTSException(dtsOrder.SupplierReference, dtsOrder.OrderReturnNumber, ex)
        End Try
    End Function

    ''' <summary>
    ''' Any failure in a line is wrapped in a DTSException, which aborts the whole order so the
    ''' caller rolls back every line already saved. After the loop, the document discount is settled
    ''' and the totals are rebuilt from the saved lines.
    ''' </summary>
    Private Sub CreateOrderLines(dtsOrder As DTSPurchaseOrder, oOrder As PurchaseOrder)
        Dim totalVat As Decimal
        For Each oDTSOrderLine As DTSPurchaseOrderLine In dtsOrder.Lines
            Try
                Dim bAppendConfirmNewStockItem As Boolean = False
                Dim bAppendConfirmChangeItem As Boolean = False
                ' The line is added to oOrder.Lines, so the totals loop at the end includes it.
                Dim oOrderLine As PurchaseOrderLine = oOrder.Lines.AddNew()
                With oOrderLine
                    ' The two ByRef flags come back from CreateStockItemObject and decide which
                    ' confirmation records are written once the line is saved.
                    Dim oStockItem As StockItem = CreateStockItemObject(dtsOrder, oDTSOrderLine, bAppendConfirmChangeItem, bAppendConfirmNewStockItem)
                    .FCStockItemID = 0 'In case AddStockItem = False
                    If oStockItem IsNot Nothing Then .FCStockItemID = oStockItem.FCStockItemID
                    .FCPurchaseOrderID = oOrder.FCPurchaseOrderID
                    .LineNumber = oDTSOrderLine.LineNumber
                    .ItemCode = oDTSOrderLine.ItemCode.Trim
                    ' With a blank staged code and a matched stock item, the code and description
                    ' come from the stock item; otherwise the staged description is used, even
                    ' when the code is blank.
                    If String.IsNullOrEmpty(.ItemCode) And oStockItem IsNot Nothing Then
                        .ItemCode = oStockItem.ItemCode
                        .ItemDescription = oStockItem.ItemDescription.Trim
                    Else
                        .ItemDescription = oDTSOrderLine.ItemDescription.Trim
                    End If
                    .ItemBarcode = oDTSOrderLine.ItemBarcode.Trim
                    ' Prices are converted by the supplier exchange rate, e.g. a unit price of
                    ' 2.50 at ExRate 1.2 becomes 3.00.
                    .ItemUnitPrice = oDTSOrderLine.UnitPrice * oOrder.SupplierInfo.ExRate
                    .UnitIdentifier = FCDocumentLineUnitIdentifier.UseCasePrice
                    .CaseQuantity = oDTSOrderLine.CaseQuantity
                    .LineQuantity = oDTSOrderLine.LineQuantity
                    .LineNetValue = oDTSOrderLine.LineNetValue * oOrder.SupplierInfo.ExRate
                    .LineDiscountPercent = 0
                    ' The discount is rounded to 2 decimals after conversion; its sum drives the
                    ' document discount after the loop.
                    .LineDiscountValue = Math.Round(oDTSOrderLine.LineDiscountValue * oOrder.SupplierInfo.ExRate, 2)

                    ' Foreign-supplier lines carry no tax. Except for one partner type, the unit
                    ' price is rounded to 2 decimals and net is rebuilt from it, e.g. 3.333 × 3
                    ' becomes 3.33 × 3 = 9.99 instead of the staged net.
                    If oOrder.SupplierInfo.IsForeing Then
                        .TaxRate = 0
                        .LineTaxValue = 0

                        If Obtaza.Connect.Component.ActiveCompany.RCPartnerType <> ACSRetailPartners.CodMind Then
                            .ItemUnitPrice = Math.Round(.ItemUnitPrice, 2)
                            .LineNetValue = .ItemUnitPrice * .LineQuantity
                        End If

                    ElseIf Component.ParameterInfo.ShopIsVATExempt Then
                        .TaxRate = 0
                        .LineTaxValue = 0

                    ElseIf Obtaza.Connect.Component.ActiveCompany.RCPartnerType = ACSRetailPartners.HendersonTech Then
                        Dim mappedTaxRate As Decimal = TaxRates.FetchByRCIntegrationCode(CInt(oDTSOrderLine.TaxRate))
                        If mappedTaxRate < 0 Then
                            Throw New Exception(String.Format("Henderson Tech Tax Code {0} is not on RETAIL Mapping Table", oDTSOrderLine.TaxRate.ToString("00")))
                        Else
                            .TaxRate = mappedTaxRate
                            .LineTaxValue = Math.Round(oDTSOrderLine.LineNetValue * (mappedTaxRate / 100), 4)
                        End If
                    Else
                        ' In all other cases, the rate and tax amount are copied from the staged
                        ' line.
                        .TaxRate = oDTSOrderLine.TaxRate
                        .LineTaxValue = oDTSOrderLine.LineTaxValue
                    End If
                    ' Nominal Codes are not part of the standard transfer but we
                    ' add them now so they may be used in the future
                    .IntegrationDepartment = oDTSOrderLine.Department
                    .IntegrationSubDepartment = oDTSOrderLine.SubDepartment
                    .IntegrationCostCentre = String.Empty
                    .LoginName = Component.SecurityToken.Identity.Name
                    ' Saved first so the line has an FCPurchaseOrderLineID, which the RSP update
                    ' and the confirmation records below need.
                    .Update()

                    ' Need to update the RSP here 
                    Try
                        ' The RSP is written by a separate parameterised update on the saved line.
                        ' Any error there is swallowed, so a failed RSP write never fails the line
                        ' or the order.
                        Dim itemRsp As Double = oDTSOrderLine.ItemRSP
                        Dim oCommand As IDbCommand = Component.PrepareTextCommand("update FCPurchaseOrderLine set ItemRSP = @ItemRSP where FCPurchaseOrderLineID = @FCPurchaseOrderLineID")
                        Dim oRspParameter As IDbDataParameter = oCommand.CreateParameter()
                        oRspParameter.ParameterName = "@ItemRSP"
                        oRspParameter.Value = itemRsp
                        oCommand.Parameters.Add(oRspParameter)
                        Dim oLineParameter As IDbDataParameter = oCommand.CreateParameter()
                        oLineParameter.ParameterName = "@FCPurchaseOrderLineID"
                        oLineParameter.Value = .FCPurchaseOrderLineID
                        oCommand.Parameters.Add(oLineParameter)
                        oCommand.ExecuteNonQuery()
                        oCommand.Dispose()
                    Catch
                    End Try

                    ' A change confirmation is written only when the staged department and
                    ' subdepartment resolve to a nominal account, which is passed along with the
                    ' stock item.
                    If bAppendConfirmChangeItem Then
                        If NominalUtil.LoadByIntegrationNominal(oDTSOrderLine.Department, oDTSOrderLine.SubDepartment, String.Empty) Then
                            AddStockItemConfirmationChangedItem(FCStockItemConfirmationSourceEnum.EPOS, FCStockItemConfirmationActionEnum.Update, NominalUtil(0), oStockItem, .FCPurchaseOrderLineID)
                        End If
                    End If

                    If bAppendConfirmNewStockItem Then
                        AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.EPOS, FCStockItemConfirmationActionEnum.Update, oStockItem, oDTSOrderLine.Department, oDTSOrderLine.SubDepartment, .FCPurchaseOrderLineID)
                    End If

                    ' A running total of line discounts, used after the loop to derive the
                    ' document discount.
                    oOrder.TotalLineDiscountValue += oOrderLine.LineDiscountValue
                End With

            Catch ex As Exception
                Throw New DTSException(dtsOrder.SupplierReference, dtsOrder.OrderReturnNumber, ex)
            End Try
        Next

        ' Except for one partner type, the document discount is the header allowance less the line
        ' discounts, e.g. an allowance of 15 with line discounts of 10 gives 5. A negative result
        ' on a purchase order, or a positive one on a return, is replaced by the line discount
        ' total with a warning.
        If Obtaza.Connect.Component.ActiveCompany.RCPartnerType <> ACSRetailPartners.CodMind Then
            oOrder.DocumentDiscount = dtsOrder.TotalAllowance - oOrder.TotalLineDiscountValue

            If oOrder.DocumentDiscount < 0 And oOrder.DocumentType = FCDocumentTypeEnum.PurchaseOrder Then
                oOrder.DocumentDiscount = oOrder.TotalLineDiscountValue
                AddDTSWarning(dtsOrder, String.Format("Total Allowance value on Delivery Header: [{0}] is less than the total line discount value: [{1}] - Total Allowance field has been reset to proper value", dtsOrder.TotalAllowance, oOrder.TotalLineDiscountValue))
            ElseIf oOrder.DocumentDiscount > 0 And oOrder.DocumentType = FCDocumentTypeEnum.PurchaseReturn Then
                oOrder.DocumentDiscount = oOrder.TotalLineDiscountValue
                AddDTSWarning(dtsOrder, String.Format("Total Allowance value on Return Header: [{0}] is less than the total line discount value: [{1}] - Total Allowance field has been reset to proper value", dtsOrder.TotalAllowance, oOrder.TotalLineDiscountValue))
            End If
        End If

        ' The recorded line count becomes the number of lines actually added to the order.
        oOrder.OriginalLineCount = oOrder.Lines.Count
        ' Net is rebuilt from the line values. VAT is summed unrounded and rounded once to 2
        ' decimals, e.g. 0.333 three times gives 0.999, which becomes 1.00.
        totalVat = 0 : oOrder.TotalNetValue = 0
        For Each oOrderLine As PurchaseOrderLine In oOrder.Lines
            oOrder.TotalNetValue += oOrderLine.LineNetValue
            ' Total VAT updated here to avoid rounding problems
            totalVat += oOrderLine.LineTaxValue
        Next
        oOrder.TotalTaxValue = Math.Round(totalVat, 2)

        ' Saves the header again with the settled discount, line count and totals.
        oOrder.Update()
    End Sub

    Private Function IsValidDate(d As Date) As Boolean
        ' The default Date value, year 1, falls on or before this cutoff and so counts as missing.
        Return d > New Date(1901, 1, 1)
    End Function

    ''' <summary>
    ''' Adds a copy of an existing line for a free quantity: every field is copied, the quantity is
    ''' replaced and a 100% discount is applied, then the values are recalculated before saving.
    ''' </summary>
    Private Sub AddFreeOfChargeLine(oOrder As PurchaseOrder, oOrderLine As PurchaseOrderLine, focQuantity As Decimal)
        Dim oFOCOrderLine As PurchaseOrderLine
        oFOCOrderLine = oOrder.Lines.AddNew()
        For Each field As DataField In oOrderLine.Fields
            ' The line ID is skipped so the copy keeps its own identity.
            If field.FieldName <> "FCPurchaseOrderLineID" Then oFOCOrderLine.Fields.Item(field.FieldName).CurrentValue = field.CurrentValue
        Next
        oFOCOrderLine.LineQuantity = focQuantity
        oFOCOrderLine.LineDiscountPercent = 100
        oFOCOrderLine.RecalculateLineValues(True)
        oFOCOrderLine.Update()
    End Sub

    ''' <summary>
    ''' Returns Nothing, with a warning, when both code and barcode are blank; the line is then
    ''' saved with FCStockItemID 0. Otherwise it finds or creates the item and sets the ByRef flags.
    ''' Any failure becomes a DTSException that carries only the inner message text.
    ''' </summary>
    Protected Function CreateStockItemObject(dtsOrder As Obtaza.Connect.DTS.DTSPurchaseOrder, dtsOrderLine As Obtaza.Connect.DTS.DTSPurchaseOrderLine, ByRef appendConfirmationChange As Boolean, ByRef appendConfirmationNewItem As Boolean) As StockItem
        Try

            If String.IsNullOrEmpty(dtsOrderLine.ItemCode.Trim) And String.IsNullOrEmpty(dtsOrderLine.ItemBarcode.Trim) Then
                AddDTSWarning(dtsOrder, String.Format("Line: {0} - Both BarCode and ItemCode are empty, a new Stock Item CANNOT be added", dtsOrderLine.LineNumber))
                Return Nothing
            End If

            ' Matching uses the barcode, the item code and the supplier reference, with the
            ' invoice source.
            Dim oStockItem As StockItem = FindStockItem(FCStockItemSourceEnum.Invoice, dtsOrderLine.ItemBarcode, dtsOrderLine.ItemCode, dtsOrder.SupplierReference)
            If oStockItem Is Nothing Then
                '* If the Stock Item isnt found then add it 
                oStockItem = AddStockItem(dtsOrder, dtsOrderLine, appendConfirmationNewItem)
            Else
                '* If Stock item is found but the nominal changed from the incoming value 
                '* then change it (to be handled by connections hub if possible or by sales ledger if necessary)
                '* if we have a nominal account, change the incoming number to match it
                If NominalUtil.LoadByIntegrationNominal(dtsOrderLine.Department, dtsOrderLine.SubDepartment, String.Empty) Then
                    ' Hub-sourced items under hub integration keep their nominal. The incoming
                    ' department and subdepartment are replaced, so the line records the existing
                    ' ones and no change confirmation is raised.
                    If NominalUtil(0).FCNominalAccountID <> oStockItem.FCNominalAccountID Then
                        ' source = 4 is imported from the Connections Hub
                        If oStockItem.Source = FCStockItemSourceEnum.DTS And Component.ParameterInfo.IntegrateWithConnectionsHub Then
                            ' We don't append because the change is going to come from the hub
                            appendConfirmationChange = False
                            ' set the incoming nominal to be the one we already have
                            dtsOrderLine.Department = oStockItem.NominalInfo.IntegrationDepartment
                            ' The staged line object is changed in place, so CreateOrderLines
                            ' later writes these existing department values onto the order line.
                            dtsOrderLine.SubDepartment = oStockItem.NominalInfo.IntegrationSubDepartment
                        Else
                            ' The change confirmation is raised only when the nominal differs and
                            ' the item is not hub-owned under hub integration.
                            appendConfirmationChange = True
                        End If
                    End If
                End If
            End If

            If (oStockItem IsNot Nothing) Then
                ' Hub-sourced items under hub integration are never updated from a delivery.
                ' Other items take the incoming code and description, trimmed, when those are not blank.
                If Not (oStockItem.Source = FCStockItemSourceEnum.DTS And Component.ParameterInfo.IntegrateWithConnectionsHub) Then
                    ' Items just created by AddStockItem also pass through here, so they get a
                    ' second Update.
                    If Not String.IsNullOrEmpty(dtsOrderLine.ItemCode.Trim) Then oStockItem.ItemCode = dtsOrderLine.ItemCode.Trim
                    If Not String.IsNullOrEmpty(dtsOrderLine.ItemDescription.Trim) Then oStockItem.ItemDescription = dtsOrderLine.ItemDescription.Trim
                    oStockItem.Update()
                End If
            End If
            Return oStockItem
        Catch ex As Exception
            Throw New DTSException(dtsOrder.SupplierReference, dtsOrder.OrderReturnNumber, $"Unexpected error occurred while creating stock item:{vbCrLf}{vbCrLf}{ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Creates a stock item for the active company. The nominal account is matched from the staged
    ''' department and subdepartment, or created when there is none; if creating it fails, only a
    ''' warning is added and the item is saved without a nominal ID.
    ''' </summary>
    Private Function AddStockItem(dtsOrder As Obtaza.Connect.DTS.DTSPurchaseOrder, dtsOrderLine As Obtaza.Connect.DTS.DTSPurchaseOrderLine, ByRef appendConfirmationNewItem As Boolean) As StockItem
        Dim oStockItems As New StockItems
        Dim oStockItem As StockItem = oStockItems.AddNew()
        With oStockItem
            .CompanyID = Component.ActiveCompanyID
            .ItemCode = dtsOrderLine.ItemCode.Trim
            .ItemDescription = dtsOrderLine.ItemDescription.Trim
            .SourceID = 0
            .FCSupplierCode = dtsOrder.SupplierReference
            If NominalUtil.LoadByIntegrationNominal(dtsOrderLine.Department, dtsOrderLine.SubDepartment, String.Empty) Then
                .FCNominalAccountID = NominalUtil(0).FCNominalAccountID
            Else
                Try
                    Dim oNominal As NominalAccount = NominalUtil.AddNew()
                    oNominal.CompanyID = Component.ActiveCompanyId
                    oNominal.LoginName = Component.SecurityToken.Identity.Name
                    oNominal.IntegrationDepartment = dtsOrderLine.Department
                    oNominal.IntegrationSubDepartment = dtsOrderLine.SubDepartment
                    oNominal.Update()

                    .FCNominalAccountID = oNominal.FCNominalAccountID
                Catch ex As Exception
                    AddDTSWarning(dtsOrder, String.Format("Department/SubDepartment combination: [{0}/{1}] was not found, " &
                                                          "an error occurred while trying to add it", dtsOrderLine.Department, dtsOrderLine.SubDepartment))
                End Try
            End If

            ' The staged barcode is passed through ClearBarCode before it is stored.
            .BarCode = Obtaza.Connect.DTS.Component.ClearBarCode(dtsOrderLine.ItemBarcode)
            .BarCodeTypeID = 2
            .LoginName = Component.SecurityToken.Identity.Name
            .Update()
        End With
        ' Set so CreateOrderLines writes a new-item confirmation once the line has an ID.
        appendConfirmationNewItem = True
        Return oStockItem
    End Function

    ''' <summary>
    ''' Keeps one warning per supplier reference and document number. A different message is
    ''' appended to the existing entry, an identical one is dropped, and a new entry is added only
    ''' when no match exists.
    ''' </summary>
    Private Sub AddDTSWarning(dtsOrder As DTSPurchaseOrder, warningMessage As String)
        For Each oWarning As DTSWarning In Me._warnings
            If oWarning.SupplierCode = dtsOrder.SupplierReference And oWarning.DocumentNumber = dtsOrder.OrderReturnNumber Then
                If oWarning.Message <> warningMessage Then
                    oWarning.AppendMessage(warningMessage)
                End If
                Return
            End If
        Next
        _warnings.Add(New DTSWarning(dtsOrder.SupplierReference, dtsOrder.OrderReturnNumber, warningMessage))
    End Sub

#End Region

End Class
