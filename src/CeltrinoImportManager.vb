Imports System.Text
Imports System.Xml
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise.DTS.HubData
Imports Obtaza.Windows.Forms

''' <summary>
''' Imports one XML supplier invoice or credit note. It loads the file into _xmlDoc, reads header
''' values by dotted tag paths and writes a master supplier invoice, one InvoiceCredit header and
''' its lines inside a single data-server transaction. On the way it matches or creates stock items
''' for the lines.
''' </summary>
Public Class CeltrinoImportManager

    Inherits SupplierInvoiceManagerBase

    ''' <summary>
    ''' Holds the loaded document. Every tag lookup in this class reads it, so LoadFile, or one of
    ''' the public Get methods with a file name, must run before any lookup. Each load replaces the
    ''' previous document.
    ''' </summary>
    Private _xmlDoc As XmlDocument
    ''' <summary>
    ''' Stays empty unless the active company has one of the two retail partner types checked in
    ''' PopulateCollection. Its value is copied onto each header created afterwards.
    ''' </summary>
    Private _vmeShopCode As String = String.Empty

    ''' <summary>
    ''' Creates new instance of CeltrinoImportManager for the specified EDI supplier.
    ''' </summary>
    Public Sub New(ediSupplier As EDISupplier)
        MyBase.New(ediSupplier)
        ' Stored for the base class. No code in this class reads it, because the XML is read by
        ' tag names rather than by column position.
        _sourceFileColumnCount = 33
    End Sub

    ''' <summary>
    ''' Tells the base class and callers that this manager produces supplier invoices.
    ''' </summary>
    Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
        Get
            Return ManagerBase.ImportTypeEnumX.SupplierInvoice
        End Get
    End Property

    ''' <summary>
    ''' Loads the whole file into _xmlDoc and wraps the load in step start, end and error events. A
    ''' missing or malformed file raises the error event and rethrows, so no partial document is
    ''' kept for the later steps.
    ''' </summary>
    Protected Overrides Function LoadFile() As Boolean
        Dim stepArgs As StepStartEventArgs = RaiseStepStartEvent(String.Format("Loading {0} Source file", Component.IntegratedSupplierSystemName))

        Try
            _xmlDoc = New XmlDocument()
            _xmlDoc.Load(_sourceFileName)

            RaiseStepEndEvent(stepArgs)
            Return True
        Catch ex As Exception
            RaiseStepErrorEvent(stepArgs, ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Reads the source file and populates the supplier Invoice collection.
    ''' </summary>
    ''' <returns>False in case there's any error.</returns>
    Protected Overrides Function PopulateCollection() As Boolean
        ' Does all its database work inside one transaction, committing only after every line is
        ' written and the totals pass ValidateTotals. It returns False after a rollback when
        ' errors were recorded, or when a SuppInvoiceMangerException is caught; in that case the
        ' catch records the exception and the function ends with its default False. Other
        ' exceptions roll back and are rethrown.
        Dim stepArgs As StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")

        Try

            Component.DataServer.BeginTransaction()

            ' Passing an empty file name reuses the document LoadFile already loaded instead of
            ' reloading it.
            Dim ediCompanyID = GetEDICompanyID(String.Empty)
            Dim invoiceDate = CDate(ParseDate(GetFirstElementTextByTagName("cbc:IssueDate")))
            ' For these partner types, the delivery party ID is first used to look up the VME shop
            ' code. The company ID passed to the master invoice is then replaced with the client
            ' account number from the parameters.
            If Component.ActiveCompany.RCPartnerType = ACSRetailPartners.TheWorks Or Component.ActiveCompany.RCPartnerType = ACSRetailPartners.TheWorksEssentials Then
                ' Get the VME Shop details by NISA Code.
                _vmeShopCode = Component.ActiveCompany.GetVMEShopByNISACode(ediCompanyID, True)
                ediCompanyID = Component.ParameterInfo.ClientAccountNo
            End If

            'Create Master Invoice object.
            CreateVALVIDORInvoiceObject(ediCompanyID, Component.GetWeekNumber(invoiceDate), Not Component.ParameterInfo.EDIImportCreateHeaderForEachFile)

            ' Invoices carry cbc:InvoiceTypeCode and credit notes carry cbc:CreditNoteTypeCode.
            ' When the first tag is missing, the lookup throws, and the catch reads the credit tag
            ' instead. If neither tag exists, the second lookup's exception reaches the outer
            ' handler.
            Dim documentTypeCode As String = String.Empty
            Try
                documentTypeCode = GetFirstElementTextByTagName("cbc:InvoiceTypeCode")
            Catch ex As Exception
                documentTypeCode = GetFirstElementTextByTagName("cbc:CreditNoteTypeCode")
            End Try

            ' Only the code "380" makes an Invoice; any other code, "381" included, makes a
            ' Credit. CreateInvoiceCreditHeader returns Nothing for a duplicate document, and then
            ' no lines are read.
            Dim invoice As InvoiceCredit = CreateInvoiceCreditHeader(IIf(documentTypeCode = "380", FCDocumentTypeEnum.Invoice, FCDocumentTypeEnum.Credit), invoiceDate)
            If Not invoice Is Nothing Then
                Dim lineNodes As XmlNodeList = _xmlDoc.DocumentElement.GetElementsByTagName("cac:InvoiceLine")
                ' Credit notes keep their lines under cac:CreditNoteLine, so the line list is
                ' swapped only for code "381".
                If documentTypeCode = "381" Then
                    lineNodes = _xmlDoc.DocumentElement.GetElementsByTagName("cac:CreditNoteLine")
                End If
                For Each lineItem As XmlNode In lineNodes
                    ' The line number comes from the first cbc:ID inside the line with every "L"
                    ' removed. For example "L12" becomes "12" and then 12 through ValueToInt. Text
                    ' that is still not numeric gives 0.
                    Dim lineNo As Integer = ValueToInt(GetFirstElementByTagName(CType(lineItem, XmlElement), "cbc:ID").InnerText.Replace("L", ""))
                    AppendInvoiceLineItem(invoice, lineNo, lineItem)
                    ' Reports progress as the line number out of the total line count. It relies
                    ' on the line IDs running in order for the progress to be meaningful.
                    RaiseStepProcessEvent(stepArgs, lineNo, lineNodes.Count)
                Next
            End If

            RaiseStepEndEvent(stepArgs)

            'Stop if any error so far at "Populating Document Collection" level.
            If Me.HasErrors Then
                Component.DataServer.Rollback()
                Return False
            End If

            ' Still Nothing here means CreateVALVIDORInvoiceObject did not produce a master
            ' invoice. Throwing sends control to the general catch, which rolls back and rethrows.
            If _supplierInvoice Is Nothing Then
                Throw New Exception(String.Format("This {0} File does not contain any electronic invoice for the current shop!", Component.IntegratedSupplierSystemName))
            End If

            Me.ValidateTotals()

            ' We Update the main document only after processing all the lines. 
            If _supplierInvoice.FCSupplierInvoiceID > 0 Then
                _supplierInvoice.Update()
            End If

            If invoice IsNot Nothing Then
                invoice.RefreshDrillDowns()
            End If
            Component.DataServer.Commit()

            Return True
        Catch ex As SuppInvoiceMangerException
            Component.DataServer.Rollback()
            Me.AppendSuppInvoiceException(ex)
        Catch ex As Exception
            Component.DataServer.Rollback()
            RaiseStepErrorEvent(stepArgs, ex.Message)
            Throw ex
        End Try
    End Function

#Region "Public methods needed for RunImport screen "

    ''' <summary>
    ''' With a file name, it reloads _xmlDoc from that file; with an empty name, it reads the
    ''' document already loaded. The supplier ID is the EndpointID under the accounting supplier
    ''' party.
    ''' </summary>
    Public Function GetEDISupplierID(fileName As String) As String
        If Not String.IsNullOrEmpty(fileName) Then
            _xmlDoc = New XmlDocument()
            _xmlDoc.Load(fileName)
        End If
        Return GetFirstElementTextByTagName("cac:AccountingSupplierParty.cac:Party.cbc:EndpointID")
    End Function

    ''' <summary>
    ''' Reads the delivery party's identification ID. PopulateCollection also uses this ID as the
    ''' company ID or, for the two partner types, as the key for the VME shop lookup.
    ''' </summary>
    Public Function GetEDICompanyID(fileName As String) As String
        If Not String.IsNullOrEmpty(fileName) Then
            _xmlDoc = New XmlDocument()
            _xmlDoc.Load(fileName)
        End If
        Return GetFirstElementTextByTagName("cac:Delivery.cac:DeliveryParty.cac:PartyIdentification.cbc:ID")
    End Function

    ''' <summary>
    ''' Reads the document issue date in the same way and converts it through ParseDate.
    ''' </summary>
    Public Function GetEDIInvoiceDate(fileName As String) As Date
        If Not String.IsNullOrEmpty(fileName) Then
            _xmlDoc = New XmlDocument()
            _xmlDoc.Load(fileName)
        End If
        Return CDate(ParseDate(GetFirstElementTextByTagName("cbc:IssueDate")))
    End Function

#End Region

    ''' <summary>
    ''' Counts existing InvoiceCredit rows for the active company with the same document type,
    ''' supplier code and document number. Company and type are numbers from code, so they are
    ''' formatted into the text. The two strings from the file go in as parameters, with Nothing
    ''' sent as an empty string.
    ''' </summary>
    Private Function CreateInvoiceCreditHeader_CheckDuplicates(documentType As FCDocumentTypeEnum, supplierCode As String, documentNumber As String) As Boolean
        ' ------------------------------------------------------------------------------------------------
        '   Returns True if an invoice already exists.
        ' ------------------------------------------------------------------------------------------------
        Dim sql As New StringBuilder

        sql.AppendLine("select    count(*)")
        sql.AppendLine(String.Format("from      {0}", "[FCInvoiceCredit]"))
        sql.AppendLine(String.Format("where     {0} = {1}", "CompanyID", Component.ActiveCompany.CompanyID))
        sql.AppendLine(String.Format("and       {0} = {1}", "FCDocumentTypeID", CInt(documentType)))
        sql.AppendLine(String.Format("and       {0} = @SupplierCode", "FCSupplierCode"))
        sql.AppendLine(String.Format("and		{0} = @DocumentNumber", "DocumentNumber"))

        Dim command = Component.PrepareTextCommand(sql.ToString)
        Dim supplierCodeParameter = command.CreateParameter()
        supplierCodeParameter.ParameterName = "@SupplierCode"
        supplierCodeParameter.Value = If(supplierCode, String.Empty)
        command.Parameters.Add(supplierCodeParameter)
        Dim documentNumberParameter = command.CreateParameter()
        documentNumberParameter.ParameterName = "@DocumentNumber"
        documentNumberParameter.Value = If(documentNumber, String.Empty)
        command.Parameters.Add(documentNumberParameter)

        ' ExecuteScalar returns the count. Any count above zero means the document was already
        ' imported.
        Return System.Convert.ToInt32(command.ExecuteScalar) > 0
    End Function

    ''' <summary>
    ''' Reads the supplier code, document number, order reference, delivery date and header totals
    ''' from the loaded document. It then saves one header under the master invoice and adds its net
    ''' and tax values to the master. A duplicate returns Nothing with a warning instead of
    ''' throwing, so PopulateCollection can still commit. Every other failure is rethrown as
    ''' SuppInvoiceMangerException with line number 0.
    ''' </summary>
    Private Function CreateInvoiceCreditHeader(documentType As FCDocumentTypeEnum, documentDate As Date) As InvoiceCredit
        Dim supplierCode As String = Me.GetFirstElementTextByTagName("cac:AccountingSupplierParty.cac:Party.cbc:EndpointID")
        Dim supplierIntegrationName As String = Me.GetFirstElementTextByTagName("cac:AccountingSupplierParty.cac:Party.cac:PartyName.cbc:Name")
        Try

            'Check if supplier exists in the Connect database, create a new document and populate tax point date.
            Dim suppliers As New Suppliers()
            ' The file's supplier code is mapped to the Connect supplier. The first match then
            ' supplies FCSupplierCode for the duplicate check, the header and its lines.
            If Not suppliers.LoadByVALVIDORSupplierCode(supplierCode) Then
                Throw New Exception(String.Format("{0} Supplier Code: '{1}' [{2}] was not found in Connect database!",
                                                                                            Component.IntegratedSupplierSystemName,
                                                                                            supplierCode,
                                                                                            supplierIntegrationName))
            End If

            ' Takes the first cbc:ID in document order, not only direct children, as the document
            ' number.
            Dim documentNumber As String = GetFirstElementTextByTagName("cbc:ID")

            ' Check for duplicates.
            If CreateInvoiceCreditHeader_CheckDuplicates(documentType, suppliers(0).FCSupplierCode, documentNumber) Then
                _warnings.Add(New DTSWarning(suppliers(0).FCSupplierCode, documentNumber,
                                             "A document with the same number already exists in Connections"))
                Return Nothing
            End If

            Dim orderReference As String = GetFirstElementTextByTagName("cac:OrderReference.cbc:ID")
            ' The delivery date is optional. A missing cac:Delivery tag throws, but an empty value
            ' only leaves DeliveryDocumentDate unset.
            Dim deliveryDate = GetFirstElementTextByTagName("cac:Delivery.cbc:ActualDeliveryDate")

            ' Add new invoice.
            Dim newInvoice As InvoiceCredit = _supplierInvoice.Documents.AddNew()
            With newInvoice
                .DocumentType = documentType
                .FCSupplierCode = suppliers(0).FCSupplierCode
                .CompanyID = Component.ActiveCompanyId
                .DocumentNumber = documentNumber
                .DocumentDate = documentDate.Date
                ' Without an order reference, the document number is reused as the delivery
                ' document number.
                .DeliveryDocumentNumber = IIf(String.IsNullOrEmpty(orderReference), documentNumber, orderReference)
                If Not String.IsNullOrEmpty(deliveryDate) Then
                    .DeliveryDocumentDate = CDate(ParseDate(deliveryDate))
                End If
                ' A negative master ID is stored as 0 on the header.
                .FCSupplierInvoiceID = IIf(_supplierInvoice.FCSupplierInvoiceID < 0, 0, _supplierInvoice.FCSupplierInvoiceID)
                .TotalNetValue = ValueToDecimal(GetFirstElementTextByTagName("cac:LegalMonetaryTotal.cbc:LineExtensionAmount"))
                .TotalTaxValue = ValueToDecimal(GetFirstElementTextByTagName("cac:TaxTotal.cbc:TaxAmount"))
                .TotalLineDiscountValue = 0
                .DocumentDiscount = 0
                .WeekNumber = _supplierInvoice.WeekNumber
                .ReferencedInvoiceCreditID = 0
                .VMEShopCode = _vmeShopCode
                .LoginName = Component.SecurityToken.Identity.Name
                .ReconciledDocumentID = 0
                .SageURN = 0
                ' Keeps only the source file name on the header, without its folder.
                .RecoNotes = System.IO.Path.GetFileName(_sourceFileName)

                .Update()
            End With

            ' Update total amounts in main invoice.
            _supplierInvoice.TotalNetValue += newInvoice.TotalNetValue
            _supplierInvoice.TotalTaxValue += newInvoice.TotalTaxValue

            ' Return new invoice object.
            Return newInvoice

        Catch ex As Exception
            ' PopulateCollection records this error and rolls back the file.
            Throw New SuppInvoiceMangerException(0, supplierCode, _supplierInvoice.DocumentNumber, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds and saves one line from a line node. It resolves the stock item, copies the nominal
    ''' details, quantities, prices and tax, and checks that the gross value's sign matches the
    ''' document type. Any failure, including a missing tag in the node, is rethrown as
    ''' SuppInvoiceMangerException carrying the line number.
    ''' </summary>
    Private Sub AppendInvoiceLineItem(oInvoice As InvoiceCredit, lineNo As Integer, line As XmlNode)
        Try
            Dim mustAppendNewItemConfirmation As Boolean = False
            Dim invoiceLine As InvoiceCreditLine = oInvoice.Lines.AddNew()
            With invoiceLine
                .FCInvoiceCreditID = oInvoice.FCInvoiceCreditID

                ' The standard, buyer and seller IDs are passed to CreateStockItemObject as the
                ' first barcode, second barcode and product code, in that order. All four tags
                ' must exist in the line, even if they are empty, or the lookup throws.
                Dim standardItemIdentification As String = GetFirstElementByTagName(CType(line, XmlElement), "cac:Item.cac:StandardItemIdentification.cbc:ID").InnerText
                Dim buyersItemIdentification As String = GetFirstElementByTagName(CType(line, XmlElement), "cac:Item.cac:BuyersItemIdentification.cbc:ID").InnerText
                Dim sellersItemIdentification As String = GetFirstElementByTagName(CType(line, XmlElement), "cac:Item.cac:SellersItemIdentification.cbc:ID").InnerText
                Dim description As String = GetFirstElementByTagName(CType(line, XmlElement), "cac:Item.cbc:Description").InnerText

                Dim stkItem As StockItem = CreateStockItemObject(lineNo, CType(line, XmlElement), standardItemIdentification, buyersItemIdentification, sellersItemIdentification, description,
                                                                 oInvoice.FCSupplierCode, oInvoice.DocumentNumber, mustAppendNewItemConfirmation)
                ' Without a matched or created item, the line is still saved with stock item ID 0
                ' and no nominal details.
                If stkItem IsNot Nothing Then
                    .FCStockItemID = stkItem.FCStockItemID

                    If stkItem.NominalInfo IsNot Nothing Then
                        .NominalCode = stkItem.NominalInfo.NominalCode
                        .CostCentre = stkItem.NominalInfo.CostCentre
                        .Department = stkItem.NominalInfo.Department
                        .NominalDescription = stkItem.NominalInfo.NominalDescription
                    End If
                Else
                    .FCStockItemID = 0
                End If
                .ItemCode = GetFirstElementByTagName(CType(line, XmlElement), "cac:Item.cac:BuyersItemIdentification.cbc:ID").InnerText
                .ItemDescription = description
                .LineNumber = lineNo
                ' The barcode falls back from the standard ID to the buyer ID. An empty buyer ID
                ' marks the line as a Case, otherwise it is a Unit.
                .ItemBarcode = IIf(String.IsNullOrEmpty(standardItemIdentification), buyersItemIdentification, standardItemIdentification)
                .UnitIdentifier = IIf(String.IsNullOrEmpty(buyersItemIdentification), FCDocumentLineUnitIdentifier.[Case], FCDocumentLineUnitIdentifier.Unit)
                .TaxCode = String.Empty
                ' Credit lines read cbc:CreditedQuantity and invoice lines read
                ' cbc:InvoicedQuantity. The same quantity is then used as the case quantity.
                If oInvoice.DocumentType = FCDocumentTypeEnum.Credit Then
                    .LineQuantity = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cbc:CreditedQuantity").InnerText)
                Else
                    .LineQuantity = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cbc:InvoicedQuantity").InnerText)
                End If
                .CaseQuantity = .LineQuantity
                .ItemUnitPrice = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cac:Price.cbc:PriceAmount").InnerText)
                .TaxRate = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cac:TaxTotal.cac:TaxSubtotal.cac:TaxCategory.cbc:Percent").InnerText)
                .LineNetValue = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cbc:LineExtensionAmount").InnerText)
                .LineDiscountValue = 0
                .LineDiscountPercent = 0
                .LineTaxValue = ValueToDecimal(GetFirstElementByTagName(CType(line, XmlElement), "cac:TaxTotal.cbc:TaxAmount").InnerText)

                'Get Tax code info.
                Dim rates As TaxRates = New TaxRates()
                ' The first tax rate matching the line's percent supplies the tax code and name.
                ' With no match, the tax code stays empty and the tax name is left unset.
                If rates.LoadByRate(.TaxRate) Then
                    .TaxCode = rates(0).TaxCode
                    .TaxName = rates(0).IntegrationTaxName
                End If

                ' Checks the sign of LineGrossValue once net and tax are set. A negative gross
                ' fails an invoice and a positive gross fails a credit note. A zero gross passes
                ' both checks.
                If .LineGrossValue < 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Invoice Then
                    Throw New Exception(String.Format("Calculated line gross value is negative for an Invoice, item code: {0}", invoiceLine.ItemCode))
                End If
                If .LineGrossValue > 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Credit Then
                    Throw New Exception(String.Format("Calculated line gross value is positive for a Credit note, item code: {0}", invoiceLine.ItemCode))
                End If

                .LoginName = Component.SecurityToken.Identity.Name
                .Update()

                ' The confirmation runs only after Update, because it needs the saved
                ' FCInvoiceCreditLineID. The flag is set only when AddStockItem created a new
                ' item.
                If mustAppendNewItemConfirmation Then
                    AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.Invoice, FCStockItemConfirmationActionEnum.NewItem,
                                                    stkItem, String.Empty, String.Empty, .FCInvoiceCreditLineID)
                End If
            End With
        Catch ex As Exception
            ' PopulateCollection records this error and rolls back the file.
            Throw New SuppInvoiceMangerException(lineNo, oInvoice.SupplierCode, _supplierInvoice.DocumentNumber, ex)
        End Try
    End Sub

    ' Extract barcodes and descriptions from the original source data.
    Protected Function CreateStockItemObject(lineNo As Integer, line As XmlElement, supplierBarCode As String, supplierBarCode2 As String, supplierProductCode As String, supplierProductDescription As String,
                                    supplierCode As String, transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        ' Returns Nothing when both cleaned barcodes and the product code are empty. Otherwise it
        ' finds an item by the trimmed values, creates one through AddStockItem if none is found,
        ' and refreshes the supplier's product code and description on whichever item results.
        ' Every error, including one from AddStockItem, is rethrown as SuppInvoiceMangerException
        ' with this line's number.
        Try
            ' Remove left zeros from the imported barcode then remove check digit then remove left zeros (TD-23822).
            supplierBarCode = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode))
            supplierBarCode2 = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2))

            ' The barcodes are tested after trimming, but the product code is not. A product code
            ' made only of spaces therefore still leads to a lookup.
            If String.IsNullOrEmpty(supplierBarCode.Trim) And String.IsNullOrEmpty(supplierBarCode2.Trim) And String.IsNullOrEmpty(supplierProductCode) Then
                Return Nothing
            End If

            Dim stkItem As StockItem = Me.FindStockItem(FCStockItemSourceEnum.Invoicing, supplierBarCode.Trim, supplierBarCode2.Trim, supplierProductCode.Trim, supplierCode.Trim)

            If stkItem Is Nothing Then
                stkItem = AddStockItem(line, supplierBarCode, supplierBarCode2, supplierProductCode, supplierProductDescription, supplierCode, transactionNumber, appendConfirmationNewItem)
            End If

            If stkItem IsNot Nothing Then
                ' Empty values from the file do not overwrite the stored supplier code or
                ' description.
                If Not String.IsNullOrEmpty(supplierProductCode) Then stkItem.SupplierItemCode = supplierProductCode
                If Not String.IsNullOrEmpty(supplierProductDescription) Then stkItem.SupplierItemDescription = supplierProductDescription
                stkItem.Update()
            End If

            Return stkItem

        Catch ex As Exception
            Throw New SuppInvoiceMangerException(lineNo, supplierCode, transactionNumber, String.Format("Unexpected error while creating item:{0}{0}{1}", vbCrLf, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Creates an item only when the parameter allows items from suppliers, and sets
    ''' appendConfirmationNewItem to True so the caller can record a new-item confirmation. It
    ''' returns Nothing when the parameter is off or when no barcode or product code is left.
    ''' </summary>
    Private Function AddStockItem(line As XmlElement, supplierBarCode As String, supplierBarCode2 As String, supplierProductCode As String, supplierProductDescription As String,
                                   supplierCode As String, transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        If Component.ParameterInfo.AllowStockItemFromSupplier Then
            supplierBarCode = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode)
            supplierBarCode2 = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2)
            If String.IsNullOrEmpty(supplierBarCode) And String.IsNullOrEmpty(supplierBarCode2) And String.IsNullOrEmpty(supplierProductCode) Then
                'Can't create item without barcode!
                Return Nothing
            End If

            Dim suppliers As New Suppliers()
            ' The item gets the Connect supplier code when the file's code is found. Otherwise the
            ' code is stored exactly as received.
            If suppliers.LoadByVALVIDORSupplierCode(supplierCode) Then
                supplierCode = suppliers(0).FCSupplierCode
            End If

            Dim newItem As StockItem = New StockItems().AddNew

            With newItem
                .CompanyID = Component.ActiveCompanyId
                .SupplierItemCode = supplierProductCode
                .SupplierItemDescription = supplierProductDescription.Trim
                .SourceID = FCStockItemSourceEnum.Invoicing
                .FCSupplierCode = supplierCode
                .FCNominalAccountID = 0
                'Try to use the External barcode field when possible. The second barcode field was added specifically to keep track of the source barcode.
                If Not String.IsNullOrEmpty(supplierBarCode) Then
                    .BarCode = supplierBarCode
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierBarCode
                Else
                    .BarCode = supplierBarCode2
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierProductCode
                End If
                .LoginName = Component.SecurityToken.Identity.Name
                .Update()

                appendConfirmationNewItem = True
            End With
            Return newItem
        Else
            Return Nothing
        End If
    End Function

    Private Function GetFirstElementByTagName(tagName As String) As XmlNode
        Return GetFirstElementByTagName(_xmlDoc.DocumentElement, tagName, False)
    End Function


    Private Function GetFirstElementByTagName(tagName As String, last As Boolean) As XmlNode
        Return GetFirstElementByTagName(_xmlDoc.DocumentElement, tagName, last)
    End Function

    Private Function GetFirstElementByTagName(node As XmlElement, tagName As String) As XmlNode
        Return GetFirstElementByTagName(node, tagName, False)
    End Function

    ''' <summary>
    ''' Walks a dotted path one tag at a time. Each step searches all descendants of the current
    ''' element by qualified name, in document order. For example, "cac:TaxTotal.cbc:TaxAmount"
    ''' takes the first cac:TaxTotal, then the first cbc:TaxAmount inside it. With last set, the
    ''' last match is taken at every step. A missing step throws with the whole path in the message.
    ''' </summary>
    Private Function GetFirstElementByTagName(node As XmlElement, tagName As String, last As Boolean) As XmlNode
        Dim tags() As String = tagName.Split("."c)
        If tags.Length = 0 Then
            Throw New Exception(String.Format("XML ERROR: invalid tag name: {0}", tagName))
        End If

        Dim cur As XmlElement = node
        For Each tag As String In tags
            Dim list As XmlNodeList = cur.GetElementsByTagName(tag)
            If list.Count = 0 Then
                Throw New Exception(String.Format("XML ERROR: cannot find tag with name: {0}", tagName))
            End If

            If last Then
                cur = DirectCast(list(list.Count - 1), XmlElement)
            Else
                cur = DirectCast(list(0), XmlElement)
            End If
        Next

        Return cur
    End Function

    ''' <summary>
    ''' Returns the text of the element found from the document root. It throws rather than
    ''' returning empty when the path is missing.
    ''' </summary>
    Private Function GetFirstElementTextByTagName(tagName As String) As String
        Return GetFirstElementByTagName(tagName).InnerText
    End Function

    Private Function GetFirstElementTextByTagName(tagName As String, last As Boolean) As String
        Return GetFirstElementByTagName(tagName, last).InnerText
    End Function

    ''' <summary>
    ''' Dashes are removed and the rest is split as four year digits, two month digits and two day
    ''' digits. A value in the form yyyy-MM-dd becomes yyyyMMdd and then a Date. Fewer than eight
    ''' characters after removing dashes makes Substring throw, and an impossible month or day makes
    ''' the Date constructor throw.
    ''' </summary>
    Private Function ParseDate(yyyyMMdd As String) As Object
        yyyyMMdd = yyyyMMdd.Replace("-", "")
        Dim year As String = yyyyMMdd.Substring(0, 4)
        Dim month As String = yyyyMMdd.Substring(4, 2)
        Dim day As String = yyyyMMdd.Substring(6, 2)
        Return New Date(CInt(year), CInt(month), CInt(day))
    End Function


    ''' <summary>
    ''' Converts through ValueToDecimal. Convert.ToInt32 rounds any fraction to the nearest integer,
    ''' taking the even one on a tie, and unparsable text gives 0.
    ''' </summary>
    Protected Function ValueToInt(val As Object) As Integer
        Return System.Convert.ToInt32(ValueToDecimal(val))
    End Function

    ''' <summary>
    ''' Nothing or text that Decimal.TryParse rejects returns 0. Parsing uses the current culture,
    ''' so "12.50" reads as 12.50 only where the period is the decimal separator.
    ''' </summary>
    Protected Function ValueToDecimal(val As Object) As Decimal
        Dim result As Decimal = Nothing
        Dim strVal As Object = String.Empty
        If Not val Is Nothing Then strVal = val.ToString
        Decimal.TryParse(strVal, result)
        Return result
    End Function

End Class
