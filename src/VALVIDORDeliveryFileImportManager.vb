' Imports VALVIDOR delivery XML files into purchase documents, one transaction per file.
' ImportFiles drives each file through OpenAndValidateFile, two CreateOrderHeader calls (an
' invoice and a credit note built from the same header data), CreateOrderLines and
' ValidateOrderTotals. It commits on success; on any failure it rolls back, records a DTSException
' and moves to the next file. Each line's product is matched to, or created as, a stock item
' through CreateStockItemObject. Non-fatal problems collect in _warnings, while the XML helpers
' throw when an expected element is absent, which aborts the current file.
Imports Obtaza.Connect.Component
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise.Component
Imports System.Xml
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.DTS.Component
Imports Obtaza.Connect.Franchise.DTS.VALVIDORDeliveryFileImportManager
Public Class VALVIDORDeliveryFileImportManager
    Inherits ManagerBase


#Region "Manager-Specific Objects"

    ''' <summary>
    ''' Reports this manager to the ManagerBase machinery as a supplier delivery import.
    ''' </summary>
    Public Overrides ReadOnly Property ImportType As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.SupplierDelivery
        End Get
    End Property

#End Region

#Region "Accessors: ManagerBase"
    Public Overrides ReadOnly Property ProgressFormDescription As String
        Get
            Return "Importing VALVIDOR Delivery File"
        End Get
    End Property
    Public Overrides ReadOnly Property ProgressFormTitle As String
        Get
            Return "VALVIDOR Delivery File Import"
        End Get
    End Property


#End Region

#Region "Public Interface for Importers"
    ''' <summary>
    ''' Files are processed in array order and independently: a failure in one file is caught inside
    ''' the loop, so later files still import. Only errors outside the per-file block reach the
    ''' outer Catch. It rethrows them after the Finally has raised the process end event.
    ''' </summary>
    Public Sub ImportFiles(fileNames As String())
        Try
            _currentStep = -1
            RaiseProcessStartEvent()
            InitializeImportInternal()

            For Each fileName As String In fileNames
                ' Fallback values for the error record. If the file fails before its header is
                ' built, the DTSException names supplier Unknown and uses the file name in place
                ' of the invoice number.
                Dim supplierCode As String = "Unknown"
                Dim invoiceNumber As String = System.IO.Path.GetFileName(fileName)
                Dim stepArgs As Obtaza.Windows.Forms.StepStartEventArgs = RaiseStepStartEvent(String.Format("Importing VALVIDOR Delivery file [{0}]", System.IO.Path.GetFileName(fileName)))
                Try
                    ' Commit is reached only if every step below succeeds; any exception goes to
                    ' Rollback instead.
                    DataServer.BeginTransaction()
                    Dim xml As XmlDocument = Me.OpenAndValidateFile(fileName)

                    ' Both headers are created and updated before any line exists, so each line
                    ' can copy its header's FCPurchaseOrderID. ValidateOrderTotals later deletes
                    ' whichever header ends up with no lines.
                    Dim order As PurchaseOrder = Me.CreateOrderHeader(xml, fileName, FCDocumentTypeEnum.Invoice)
                    Dim orderReturn As PurchaseOrder = Me.CreateOrderHeader(xml, fileName, FCDocumentTypeEnum.CreditNote)
                    ' Captured only after header creation succeeds, so errors from here on are
                    ' recorded against the mapped supplier code and the XML invoice number.
                    supplierCode = order.FCSupplierCode
                    invoiceNumber = order.DocumentNumber
                    Me.CreateOrderLines(order, orderReturn, xml)
                    Me.ValidateOrderTotals(order, orderReturn, xml)
                    DataServer.Commit()
                    RaiseStepEndEvent(stepArgs)
                Catch ex As Exception
                    DataServer.Rollback()
                    AddDTSException(New DTSException(supplierCode, invoiceNumber, ex.Message))
                    RaiseStepErrorEvent(stepArgs, ex.Message)
                End Try
            Next
        Catch ex As Exception
            Throw
        Finally
            RaiseProcessEndEvent()
        End Try

    End Sub


#End Region

#Region "Workers"
    ''' <summary>
    ''' Runs the checks that come before anything is written. A repeated file name, or a client code
    ''' that matches neither company account, aborts the file. A repeated invoice number only adds a
    ''' warning and lets the import continue.
    ''' </summary>
    Private Function OpenAndValidateFile(fileName As String) As XmlDocument

        'Validate if the invoice has been already imported
        Dim orders As New PurchaseOrders
        Dim fileNameOnly As String = System.IO.Path.GetFileName(fileName)
        If orders.IsVALVIDORDeliveryFileName(fileNameOnly) Then
            Throw New Exception("A file with the same name was already imported!")
        End If

        Dim purchaseInvoiceXML As New XmlDocument
        ' With no resolver, external DTDs or entities referenced by the file are not fetched
        ' during Load.
        purchaseInvoiceXML.XmlResolver = Nothing
        purchaseInvoiceXML.Load(fileName)


        ' Party is read inside InvoiceTo because the same tag also appears under Supplier.
        ' GetElementsByTagName searches all descendants, so the parent element decides which Party
        ' is found.
        Dim xmlInvoiceTo As XmlElement = Me.GetElementByTagName(purchaseInvoiceXML, "InvoiceTo")
        Dim clientCode As String = Me.GetElementTextByTagName(xmlInvoiceTo, "Party")
        ' Case-insensitive match against either account number. The file is rejected only when the
        ' code differs from both, although the message quotes just the primary one.
        If ParameterInfo.ClientAccountNo.ToLower <> clientCode.ToLower _
            And ParameterInfo.AlternativeClientAccountNo.ToLower <> clientCode.ToLower Then

            Throw New Exception(
                String.Format(
                    "Client code in file: '{0}' do not match with current company client code: {1}!",
                    clientCode,
                    ParameterInfo.ClientAccountNo)
                )
        End If

        Dim xmlInvoiceReferences As XmlElement = Me.GetElementByTagName(purchaseInvoiceXML, "InvoiceReferences")
        Dim invoiceNumber As String = Me.GetElementTextByTagName(xmlInvoiceReferences, "SuppliersInvoiceNumber")

        If Not orders.IsDocumentNumberUnique(invoiceNumber) Then
            Dim xmlSupplierNode As XmlElement = Me.GetElementByTagName(purchaseInvoiceXML, "Supplier")
            Dim xmlSupplierText As String = Me.GetElementTextByTagName(xmlSupplierNode, "Party")
            _warnings.Add(New DTSWarning(xmlSupplierText, invoiceNumber, "Delivery has been already imported"))
        End If

        Return purchaseInvoiceXML
    End Function

    ''' <summary>
    ''' Builds and saves one header from the document-level XML. It is called twice per file, so the
    ''' invoice and the credit note share supplier, dates and numbers and differ only in
    ''' DocumentType. Dates go through Convert.ToDateTime, which parses with the current culture. A
    ''' missing element or an unmapped supplier throws before Update is called.
    ''' </summary>
    Private Function CreateOrderHeader(xml As XmlDocument,
                                       fileName As String,
                                       type As FCDocumentTypeEnum) As PurchaseOrder

        Dim RetVal As PurchaseOrder = New PurchaseOrders().AddNew
        With RetVal
            .CompanyID = ActiveCompanyId
            .ReconciledDocumentID = 0
            .DocumentType = type

            Dim xmlSupplierNode As XmlElement = Me.GetElementByTagName(xml, "Supplier")

            ' The VALVIDOR party code is translated to the Connect supplier code;
            ' GetSupplierMapping throws when no mapping exists.
            Dim valvidorSupplierCode As Object = Me.GetElementTextByTagName(xmlSupplierNode, "Party")
            Dim supplierMap As Supplier = Me.GetSupplierMapping(valvidorSupplierCode)

            .FCSupplierCode = supplierMap.FCSupplierCode

            Dim xmlDate As String = Me.GetElementTextByTagName(xml.DocumentElement, "InvoiceDate")
            .DocumentDate = System.Convert.ToDateTime(xmlDate)

            Dim xmlInvoiceReferences As XmlElement = Me.GetElementByTagName(xml, "InvoiceReferences")
            .DocumentNumber = Me.GetElementTextByTagName(xmlInvoiceReferences, "SuppliersInvoiceNumber")

            Dim xmlDelivery As XmlElement = Me.GetElementByTagName(xml, "Delivery")
            .DeliveryDocumentDate = System.Convert.ToDateTime(Me.GetElementTextByTagName(xmlDelivery, "PreferredDate"))
            ' The delivery number comes from ContractOrderReference under InvoiceReferences, not
            ' from the Delivery element.
            .DeliveryDocumentNumber = Me.GetElementTextByTagName(xmlInvoiceReferences, "ContractOrderReference")

            .ImportedBy = SecurityToken.Identity.Name
            .ImportedDate = Date.Now
            .ModifiedBy = SecurityToken.Identity.Name
            .ModifiedDate = Date.Now
            .LoginName = SecurityToken.Identity.Name
            .SysNotes = System.IO.Path.GetFileName(fileName)
            .Update()

        End With
        Return RetVal

    End Function
    ''' <summary>
    ''' Walks every InvoiceLine in document order and writes one line per element. The sign of
    ''' Quantity/Amount picks the target header: e.g. -2 goes to the credit note, while 0 or 3 go to
    ''' the invoice. Values are copied as read, so a return line keeps its negative quantity.
    ''' </summary>
    Private Sub CreateOrderLines(order As PurchaseOrder, orderReturn As PurchaseOrder, xml As XmlDocument)

        Dim xmlProduct As XmlElement
        Dim xmlPrice As XmlElement
        Dim xmlLineTax As XmlElement
        Dim xmlQuantity As XmlElement
        Dim qty As Double
        Dim newItem As Boolean

        Dim xmlNodes As XmlNodeList = xml.GetElementsByTagName("InvoiceLine")
        For Each xmlLine As XmlElement In xmlNodes

            xmlQuantity = Me.GetElementByTagName(xmlLine, "Quantity")
            qty = Me.GetElementNumberByTagName(xmlQuantity, "Amount")

            Dim orderLine As PurchaseOrderLine
            If (qty < 0) Then
                orderLine = orderReturn.Lines.AddNew
                orderLine.FCPurchaseOrderID = orderReturn.FCPurchaseOrderID
            Else
                orderLine = order.Lines.AddNew
                orderLine.FCPurchaseOrderID = order.FCPurchaseOrderID
            End If

            ' LineNumber must be integer text; Convert.ToInt32 throws on anything else, which
            ' aborts the file.
            orderLine.LineNumber = System.Convert.ToInt32(Me.GetElementTextByTagName(xmlLine, "LineNumber"))
            orderLine.UnitIdentifier = FCDocumentLineUnitIdentifier.Case

            xmlProduct = Me.GetElementByTagName(xmlLine, "Product")

            orderLine.ItemCode = Me.GetElementTextByTagName(xmlProduct, "SuppliersProductCode")

            orderLine.ItemDescription = Me.GetElementTextByTagName(xmlProduct, "Description")
            orderLine.ItemBarcode = Me.GetElementTextByTagName(xmlProduct, "TradedUnitCode")

            xmlPrice = Me.GetElementByTagName(xmlLine, "Price")
            ' CaseQuantity is read from the Units element under Price, not from the Quantity
            ' element used for LineQuantity.
            orderLine.CaseQuantity = Me.GetElementNumberByTagName(xmlPrice, "Units")
            orderLine.ItemUnitPrice = Me.GetElementNumberByTagName(xmlPrice, "UnitPrice")

            'Line Quantity
            orderLine.LineQuantity = qty

            xmlLineTax = Me.GetElementByTagName(xmlLine, "LineTax")
            orderLine.LineTaxValue = Me.GetElementNumberByTagName(xmlLineTax, "TaxValue")
            orderLine.LineNetValue = Me.GetElementNumberByTagName(xmlLine, "LineTotal")
            orderLine.TaxRate = Me.GetElementNumberByTagName(xmlLineTax, "TaxRate")

            'Add stock item info
            orderLine.FCStockItemID = 0
            ' Reset for every line; only AddStockItem sets it True, through the ByRef chain, when
            ' it creates a new stock item.
            newItem = False
            ' Stock lookups use the invoice header's mapped supplier code and document number,
            ' even for credit-note lines. When no item is found or created, the line is saved with
            ' FCStockItemID 0 and no integration codes.
            Dim stock As StockItem = Me.CreateStockItemObject(xmlProduct, orderLine.LineNumber, order.FCSupplierCode, order.DocumentNumber, newItem)
            If stock IsNot Nothing Then
                orderLine.FCStockItemID = stock.FCStockItemID
                If stock.NominalInfo IsNot Nothing Then
                    orderLine.IntegrationDepartment = stock.NominalInfo.IntegrationDepartment
                    orderLine.IntegrationSubDepartment = stock.NominalInfo.IntegrationSubDepartment
                    orderLine.IntegrationCostCentre = stock.NominalInfo.IntegrationCostCentre
                End If
            End If

            orderLine.ModifiedBy = SecurityToken.Identity.Name
            orderLine.ModifiedDate = Date.Now
            orderLine.LoginName = SecurityToken.Identity.Name

            orderLine.Update()

            ' The confirmation is recorded after the line's Update and receives its
            ' FCPurchaseOrderLineID, tying the new item to the line that caused it.
            If newItem Then
                Me.AddStockItemConfirmationNewItem(
                                FCStockItemConfirmationSourceEnum.PurchaseInvoiceLine,
                                FCStockItemConfirmationActionEnum.Add,
                                stock,
                                String.Empty,
                                String.Empty,
                                orderLine.FCPurchaseOrderLineID)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds each header's line values onto its totals, then checks the combined invoice and
    ''' credit-note figures against InvoiceTotal. All mismatches are gathered into one exception,
    ''' which ImportFiles turns into a rollback. Only when the checks pass are empty headers deleted
    ''' and the others saved.
    ''' </summary>
    Private Sub ValidateOrderTotals(order As PurchaseOrder, orderReturn As PurchaseOrder, xml As XmlDocument)

        Dim lineCount As Int32 = 0
        'Aggregate information based on lines:
        For Each orderLine As PurchaseOrderLine In order.Lines
            order.TotalNetValue += orderLine.LineNetValue
            order.TotalTaxValue += orderLine.LineTaxValue
            order.TotalLineDiscountValue += orderLine.LineDiscountValue
            ' Lines with zero quantity are stored but not counted, so NumberOfLines in the file
            ' must exclude them. Lines from both headers count toward the same total.
            If orderLine.LineQuantity <> 0 Then
                lineCount += 1
            End If
        Next

        For Each orderLine As PurchaseOrderLine In orderReturn.Lines
            orderReturn.TotalNetValue += orderLine.LineNetValue
            orderReturn.TotalTaxValue += orderLine.LineTaxValue
            orderReturn.TotalLineDiscountValue += orderLine.LineDiscountValue
            If orderLine.LineQuantity <> 0 Then
                lineCount += 1
            End If
        Next

        Dim xmlAmountDiscount As XmlElement = Me.GetElementByTagName(xml, "AmountDiscount")
        ' The discount is stored negated and only on the invoice header, e.g. Amount 5.00 becomes
        ' -5.00. It takes no part in the net value comparison below.
        order.DocumentDiscount = -Me.GetElementNumberByTagName(xmlAmountDiscount, "Amount")

        'Validate Order Level Totals:
        Dim calculatedNetValue As Double = order.TotalNetValue + orderReturn.TotalNetValue
        Dim calculatedTaxValue As Double = order.TotalTaxValue + orderReturn.TotalTaxValue
        Dim invoiceTotal As XmlElement = Me.GetElementByTagName(xml, "InvoiceTotal")

        Dim invoiceLines As Int32 = Me.GetElementNumberByTagName(invoiceTotal, "NumberOfLines")
        Dim invoiceNetValue As Double = Me.GetElementNumberByTagName(invoiceTotal, "LineValueTotal")
        Dim invoiceTaxValue As Double = Me.GetElementNumberByTagName(invoiceTotal, "TaxTotal")

        Dim errorMsg As New System.Text.StringBuilder

        If lineCount <> invoiceLines Then
            errorMsg.AppendLine(Me.ValidateOrderTotals_BuildErrorMsg("Line Count", invoiceLines, lineCount))
        End If
        ' Values are compared with a tolerance of 0.5. A calculated 100.30 against 100.70 differs
        ' by 0.40 and passes; against 101.00 it differs by 0.70 and fails. Line counts must match
        ' exactly.
        If Math.Abs(calculatedNetValue - invoiceNetValue) > 0.5 Then
            errorMsg.AppendLine(Me.ValidateOrderTotals_BuildErrorMsg("Total Net Value", invoiceNetValue, calculatedNetValue))
        End If
        If Math.Abs(calculatedTaxValue - invoiceTaxValue) > 0.5 Then
            errorMsg.AppendLine(Me.ValidateOrderTotals_BuildErrorMsg("Total Tax Value", invoiceTaxValue, calculatedTaxValue))
        End If
        If errorMsg.Length > 0 Then
            Throw New Exception(errorMsg.ToString)

        End If

        ' A file whose lines are all negative leaves the invoice header empty, so that header is
        ' deleted and only the credit note remains. The reverse applies when no line is negative.
        Dim orders As New PurchaseOrders
        If order.Lines.Count = 0 Then
            orders.Delete(order.FCPurchaseOrderID)
        Else
            order.Update()
        End If

        If orderReturn.Lines.Count = 0 Then
            orders.Delete(orderReturn.FCPurchaseOrderID)
        Else
            orderReturn.Update()
        End If
    End Sub
    ''' <summary>
    ''' Formats both sides with N2, so a line count of 12 against 11 reads Line Count mismatch, XML
    ''' file: 12.00 - Calculated: 11.00, using the current culture's separators.
    ''' </summary>
    Private Function ValidateOrderTotals_BuildErrorMsg(caption As String, xmlValue As Double, calculatedValue As Double) As Object
        Return String.Format("{0} mismatch, XML file: {1} - Calculated: {2}", caption, xmlValue.ToString("N2"), calculatedValue.ToString("N2"))
    End Function

#End Region

#Region "Protected Methods from Shared Sources"
    ''' <summary>
    ''' Maps the product element onto the general overload: TradedUnitCode becomes the first bar
    ''' code and ConsumerUnitCode the second. All four elements must be present, or
    ''' GetElementTextByTagName throws.
    ''' </summary>
    Protected Function CreateStockItemObject(xmlProduct As XmlElement, lineNo As Integer, supplierCode As String, transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem

        Dim tradedUnitCode As Object = Me.GetElementTextByTagName(xmlProduct, "TradedUnitCode")
        Dim consumerUnitCode As Object = Me.GetElementTextByTagName(xmlProduct, "ConsumerUnitCode")
        Dim productCode As Object = Me.GetElementTextByTagName(xmlProduct, "SuppliersProductCode")
        Dim prodDescription As Object = Me.GetElementTextByTagName(xmlProduct, "Description")

        Return CreateStockItemObject(lineNo, tradedUnitCode, consumerUnitCode, productCode, prodDescription,
                              supplierCode, transactionNumber, appendConfirmationNewItem)
    End Function
    ''' <summary>
    ''' Looks up a stock item by the cleaned bar codes, the supplier product code and the supplier
    ''' code, and creates one through AddStockItem if none is found. A found or created item has its
    ''' supplier code and description overwritten with non-empty values from the file, then is
    ''' saved. Returns Nothing, with a warning, when all identifiers are blank or creation is not
    ''' allowed. Any exception is rethrown as SuppInvoiceMangerException carrying the line and
    ''' supplier details.
    ''' </summary>
    Protected Function CreateStockItemObject(lineNo As Integer,
                                        supplierBarCode As String, supplierBarCode2 As String, supplierProductCode As String, supplierProductDescription As String,
                                        supplierCode As String, transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem

        Try

            ' Both bar codes are normalized before the emptiness check and the lookup, so a code
            ' that reduces to nothing counts as blank.
            supplierBarCode = DropLeadingZeroes(ClearBarCode(supplierBarCode))
            supplierBarCode2 = DropLeadingZeroes(ClearBarCode(supplierBarCode2))

            If String.IsNullOrEmpty(supplierBarCode.Trim) And String.IsNullOrEmpty(supplierBarCode2.Trim) And String.IsNullOrEmpty(supplierProductCode) Then
                Me.AppendSuppInvoiceWarning(lineNo, supplierCode, transactionNumber,
                    String.Format("Line: {0} - Item: {1} cannot be added because the Supplier Item Code and both bar codes are empty!", lineNo.ToString, supplierProductDescription))
                Return Nothing
            Else

                'Try locating item by Bar Code and Supplier Product Code:
                Dim RetVal As StockItem = FindStockItem(
                    FCStockItemSourceEnum.Delivery, supplierBarCode.Trim, supplierBarCode2.Trim, supplierProductCode.Trim, supplierCode.Trim)

                If RetVal Is Nothing Then
                    RetVal = AddStockItem(lineNo, supplierBarCode, supplierBarCode2, supplierProductCode, supplierProductDescription, supplierCode, transactionNumber, appendConfirmationNewItem)
                End If

                If RetVal IsNot Nothing Then
                    If Not String.IsNullOrEmpty(supplierProductCode) Then
                        RetVal.SupplierItemCode = supplierProductCode
                    End If
                    If Not String.IsNullOrEmpty(supplierProductDescription) Then
                        RetVal.SupplierItemDescription = supplierProductDescription
                    End If

                    RetVal.Update()
                End If

                Return RetVal

            End If
        Catch ex As Exception
            ' The original message follows a blank line, because {0} inserts vbCrLf twice.
            Throw New SuppInvoiceMangerException(lineNo, supplierCode, transactionNumber,
                        String.Format("Unexpected error while creating item:{0}{0}{1}", vbCrLf, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Creates a stock item only when ParameterInfo.AllowStockItemFromSupplier is set; otherwise it
    ''' records a warning and returns Nothing. The new item's bar code is the first bar code when
    ''' present, else the second. appendConfirmationNewItem is set True only after the item's
    ''' Update.
    ''' </summary>
    Private Function AddStockItem(lineNo As Integer,
                                  supplierBarCode As String, supplierBarCode2 As String, supplierProductCode As String, supplierProductDescription As String,
                                  supplierCode As String, transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem

        If ParameterInfo.AllowStockItemFromSupplier Then
            'Create Item based on Supplier Bar Code and Name if permitted:
            supplierBarCode = ClearBarCode(supplierBarCode)
            supplierBarCode2 = ClearBarCode(supplierBarCode2)
            If String.IsNullOrEmpty(supplierBarCode) And String.IsNullOrEmpty(supplierBarCode2) And String.IsNullOrEmpty(supplierProductCode) Then
                Me.AppendSuppInvoiceWarning(lineNo, supplierCode, transactionNumber,
                    String.Format("Line: {0} - Item: {1} cannot be added because the Supplier Item Code, BarCode 1 and 2 are all empty!", lineNo.ToString, supplierProductDescription))
                Return Nothing
            Else
                Dim SupplierInfo As New Suppliers
                ' If the code matches a VALVIDOR supplier code, the first match's FCSupplierCode is
                ' used. Otherwise the code passed in is kept.
                If SupplierInfo.LoadByVALVIDORSupplierCode(supplierCode) Then
                    supplierCode = SupplierInfo.Item(0).FCSupplierCode
                End If

                Dim RetVal As StockItem = New StockItems().AddNew

                With RetVal
                    .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                    .SupplierItemCode = supplierProductCode
                    .SupplierItemDescription = supplierProductDescription.Trim
                    .SourceID = Obtaza.Connect.Franchise.PersistentObjects.FCStockItemSourceEnum.Delivery
                    .FCSupplierCode = supplierCode
                    .FCNominalAccountID = 0
                    'Add Bar Codes
                    If Not String.IsNullOrEmpty(supplierBarCode) Then
                        .BarCode = supplierBarCode
                    Else
                        .BarCode = supplierBarCode2
                    End If
                    .BarCodeTypeID = BarCodeTypeEnum.User
                    .LoginName = SecurityToken.Identity.Name
                    .Update()
                    appendConfirmationNewItem = True
                End With
                Return RetVal
            End If
        Else
            'If Not allowed just add a warning message:
            Me.AppendSuppInvoiceWarning(lineNo, supplierCode, transactionNumber,
                String.Format("Line: {0} - Item: [{1} / {2}] could not be found and settings do not allow to acquire data from Wholesaler.", lineNo.ToString, supplierProductCode, supplierProductDescription))
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Keeps at most one SuppInvoiceMangerWarning per supplier and document. A matching warning
    ''' gets the new text appended unless its Message already equals it, and a new warning is added
    ''' only when no match exists. Matching compares the trimmed arguments against the stored codes.
    ''' </summary>
    Protected Sub AppendSuppInvoiceWarning(lineNo As Integer, supplierCode As String, tranNumber As String, warningMessage As String)
        For Each warning As SuppInvoiceMangerWarning In Me._warnings
            If warning.SupplierCode = supplierCode.Trim And warning.DocumentNumber = tranNumber.Trim Then
                If warning.Message <> warningMessage Then
                    warning.AppendMessage(warningMessage)
                End If
                Return
            End If
        Next
        _warnings.Add(New SuppInvoiceMangerWarning(lineNo, supplierCode, tranNumber, warningMessage))
    End Sub

    ''' <summary>
    ''' Returns the first descendant with the tag name, in document order, and throws when there is
    ''' none, which aborts the current file. The XmlElement overload below works the same way but
    ''' searches only under the given element.
    ''' </summary>
    Private Function GetElementByTagName(xml As XmlDocument, tagName As String) As XmlElement

        Dim xmlnodes As XmlNodeList = xml.GetElementsByTagName(tagName)
        If xmlnodes.Count = 0 Then
            Throw New Exception(String.Format("XML Element [{0}] not found in document!", tagName))
        Else
            Return xmlnodes(0)
        End If
    End Function
    Private Function GetElementByTagName(xml As XmlElement, tagName As String) As XmlElement

        Dim xmlnodes As XmlNodeList = xml.GetElementsByTagName(tagName)
        If xmlnodes.Count = 0 Then
            Throw New Exception(String.Format("XML Element [{0}] not found in document!", tagName))
        Else
            Return xmlnodes(0)
        End If
    End Function
    Private Function GetElementTextByTagName(xml As XmlElement, tagName As String) As String
        Dim xmlnodes As XmlNodeList = xml.GetElementsByTagName(tagName)
        If xmlnodes.Count = 0 Then
            Throw New Exception(String.Format("XML Element [{0}] not found in document!", tagName))
        Else
            Return xmlnodes(0).InnerText
        End If
    End Function
    Private Function GetElementNumberByTagName(xml As XmlElement, tagName As String) As Double
        Dim xmlnodes As XmlNodeList = xml.GetElementsByTagName(tagName)
        If xmlnodes.Count = 0 Then
            Throw New Exception(String.Format("XML Element [{0}] not found in document!", tagName))
        Else
            If String.IsNullOrEmpty(xmlnodes(0).InnerText.Trim) Then
                Return 0
            Else
                Return System.Convert.ToDouble(xmlnodes(0).InnerText)
            End If

        End If
    End Function

    ''' <summary>
    ''' Uses the first supplier whose VALVIDOR delivery party code matches. If none is found it
    ''' throws, which stops the import of that file.
    ''' </summary>
    Private Function GetSupplierMapping(valvidorDeliveryPartyCode As String) As Supplier
        Dim oSupplier As New Suppliers
        If Not oSupplier.LoadByVALVIDORDeliveryPartyCode(valvidorDeliveryPartyCode) Then
            Throw New Exception(
                String.Format("Supplier not found on Connect database for VALVIDOR Delivery Party Reference: {0}!", valvidorDeliveryPartyCode))
        Else
            Return oSupplier.Item(0)
        End If

    End Function
#End Region

End Class
