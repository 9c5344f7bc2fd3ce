' Imports supplier invoices from a pair of text files: a header file and a detail file whose name
' is derived from the header's name. ImportFile parses both files and, for each header record,
' builds one SupplierInvoice holding a single InvoiceCredit document. The document's lines come
' from the detail records that carry the same invoice number. Each invoice is saved in its own
' transaction. A failure is recorded through AddDTSException and the loop moves on to the next
' header; both files are archived only when HasErrors is false at the end. The constructor
' requires an EDISupplier, and _supplierInvoices is shared by every ImportFile call on the same
' instance.
Imports Obtaza.Connect.Base.PersistentObjects
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise
Imports Obtaza.CodeBase
Imports Obtaza.Connect.Base


Public Class MelrirelImportManager
    Inherits ManagerBase

    Public Const FILE_EXT As String = "*"
    ''' <summary>
    ''' ImportFile gets the detail file name by replacing this prefix in the header file name with
    ''' FILE_PREF_D, so "rlinh0042.txt" pairs with "rlind0042.txt".
    ''' </summary>
    Public Const FILE_PREF_H As String = "rlinh"
    Public Const FILE_PREF_D As String = "rlind"

    Private _ediSupplier As EDISupplier

    ''' <summary>
    ''' Kept for the manager's lifetime, so an invoice number saved by an earlier ImportFile call on
    ''' this instance counts as a duplicate in later calls.
    ''' </summary>
    Protected _supplierInvoices As SupplierInvoices

    ''' <summary>
    ''' Set by ImportFile; FileName_Header and FileName_Lines join it with the stored names and are
    ''' meaningful only after ImportFile has run.
    ''' </summary>
    Private _filePath As String

    Private _fileName_Header As String
    Private _fileName_Lines As String

    ''' <summary>
    ''' Parsed records of the header file and of the detail file, replaced on each ImportFile call.
    ''' </summary>
    Private _fileHeaders As MelrirelFileLineParsers
    Private _fileLines As MelrirelFileLineParsers

    ''' <summary>
    ''' Loaded on first use by IsIgnoredCode and then reused for the rest of the instance's life.
    ''' </summary>
    Private _ignoreCodes() As String


#Region "Properties"

    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.SupplierInvoice
        End Get
    End Property


    Public Overrides ReadOnly Property ProgressFormDescription() As String
        Get
            Return "Please wait while the program imports and validates the information from source files"
        End Get
    End Property

    Public Overrides ReadOnly Property ProgressFormTitle() As String
        Get
            Return String.Format("Import {0} File", Obtaza.Connect.Component.IntegratedSupplierSystemName)
        End Get
    End Property

    Public ReadOnly Property EDISupplier() As EDISupplier
        Get
            Return Me._ediSupplier
        End Get
    End Property

    Public ReadOnly Property SupplierInvoices() As SupplierInvoices
        Get
            Return Me._supplierInvoices
        End Get
    End Property

    ''' <summary>
    ''' Get the information about the file in question
    ''' </summary>
    Public ReadOnly Property FileName_Header() As String
        Get
            Return MyFile.Join(_filePath, _fileName_Header)
        End Get
    End Property

    Public ReadOnly Property FileName_Lines() As String
        Get
            Return MyFile.Join(_filePath, _fileName_Lines)
        End Get
    End Property


#End Region

#Region "Constructors"

    ''' <summary>
    ''' A null supplier is rejected before any state is set, because CreateSupplierInvoice later
    ''' reads its FCEDISupplierCode.
    ''' </summary>
    Public Sub New(ByVal ediSupplier As EDISupplier)
        If ediSupplier Is Nothing Then
            Throw New Exception("EDI Supplier cannot be null!")
        End If

        Me._ediSupplier = ediSupplier
        Me._supplierInvoices = New SupplierInvoices

        InitializeImportInternal()
    End Sub

#End Region

#Region "Import file logic"


    ''' <summary>
    ''' Returns True only when HasErrors is false once every header has been tried. The silent flag
    ''' suppresses only the duplicate-invoice warning. Any file name containing ".error" (exact
    ''' case) is refused at once, with nothing recorded.
    ''' </summary>
    Public Function ImportFile(ByVal fileName As String, ByVal silent As Boolean) As Boolean

        If fileName.IndexOf(".error") >= 0 Then
            Return False
        End If

        Me._filePath = IO.Path.GetDirectoryName(fileName)
        Me._fileName_Header = IO.Path.GetFileName(fileName)
        ' Only the file name is changed, not the directory, and every occurrence of the header
        ' prefix in the name is replaced.
        Me._fileName_Lines = Me._fileName_Header.Replace(FILE_PREF_H, FILE_PREF_D)

        Me._fileHeaders = New MelrirelFileLineParsers(Me.FileName_Header)

        ' A missing detail file is reported against the derived name, and the method returns
        ' before any header is processed or any file is archived.
        If Not IO.File.Exists(Me.FileName_Lines) Then
            Me.AddDTSException(New DTSException(Obtaza.Connect.Franchise.Component.ActiveCompany.EDIBWGSupplierCode, Me._fileName_Lines, "File containing line details could not be found!"))

            Return False
        End If
        Me._fileLines = New MelrirelFileLineParsers(Me.FileName_Lines)


        ' Each header is handled in its own Try, so one failed invoice is recorded and does not
        ' stop the headers after it.
        For Each fileHeader As MelrirelFileLineParser In Me._fileHeaders
            Try
                ' A duplicate is only an invoice number already held in _supplierInvoices, either
                ' from earlier in this file or from an earlier call.
                If Me._supplierInvoices.InvoiceNumberExists(fileHeader.H_InvoiceNo) Then
                    If Not silent Then
                        Me.Warnings.Add(New DTSWarning(fileHeader.H_SupplierCode, fileHeader.H_InvoiceNo, "Invoice was already imported!"))
                    End If

                    Continue For
                End If

                Dim suppInvoice As SupplierInvoice = Me.CreateSupplierInvoice(fileHeader)
                Me.PopulateSupplierInvoice(suppInvoice, fileHeader)
                ' A header none of whose lines is imported gives no document, and nothing to save.
                If suppInvoice.Documents.Count = 0 Then
                    Me.SupplierInvoices.Remove(suppInvoice)
                    Continue For
                End If

                ' Reached only when the invoice has a document, which SaveSupplierInvoice's use of
                ' Documents(0) depends on.
                Me.SaveSupplierInvoice(suppInvoice)

            Catch ex As Exception
                ' CreateSupplierInvoice adds the invoice to this collection before it is
                ' populated and saved. When the failure came after that AddNew, the last entry
                ' is the failed invoice, with this header's number, and it is removed here.
                If Me.SupplierInvoices.Count > 0 AndAlso Me.SupplierInvoices(Me.SupplierInvoices.Count - 1).DocumentNumber = fileHeader.H_InvoiceNo Then
                    Me.SupplierInvoices.Remove(Me.SupplierInvoices(Me.SupplierInvoices.Count - 1))
                End If

                Me.AddDTSException(New DTSException(Obtaza.Connect.Franchise.Component.ActiveCompany.EDIBWGSupplierCode, fileHeader.H_InvoiceNo, ex))
            End Try
        Next fileHeader


        ' If no errors, then archive them
        If Not Me.HasErrors Then
            ' Both files move together, so a header file is never archived while its detail file
            ' stays behind.
            Me.MoveFileToArchive(MyFile.Join(_filePath, _fileName_Header))
            Me.MoveFileToArchive(MyFile.Join(_filePath, _fileName_Lines))
        End If

        Return Not Me.HasErrors
    End Function

    ''' <summary>
    ''' Validates the header's client code, then adds a new invoice to _supplierInvoices and fills
    ''' its header fields. The new invoice is in the collection before PopulateSupplierInvoice runs,
    ''' which is why ImportFile's catch looks for it as the last entry.
    ''' </summary>
    Private Function CreateSupplierInvoice(ByVal fileHeader As MelrirelFileLineParser) As SupplierInvoice

        ' The file's client code must equal either the main or the alternative account number,
        ' compared case-insensitively. The check runs before AddNew, so a mismatch leaves the
        ' collection unchanged.
        If Not (Obtaza.Connect.Franchise.Component.ParameterInfo.ClientAccountNo.ToLower = fileHeader.H_ClientCode.ToLower) And
               Not (Obtaza.Connect.Franchise.Component.ParameterInfo.AlternativeClientAccountNo.ToLower = fileHeader.H_ClientCode.ToLower) Then
            Throw New Exception(String.Format("Client code in file: '{0}' do not match with current company client code: {1}!", fileHeader.H_ClientCode, Obtaza.Connect.Franchise.Component.ParameterInfo.ClientAccountNo))
        End If

        Dim suppInvoice As SupplierInvoice

        ' The ID from AddNew is replaced by a random negative number until it is below zero. For
        ' example, Rnd() = 0.123456 gives Ceiling(12345.6) = 12346 and an ID of -12346. If Rnd()
        ' returns 0, the result is 0 and the loop draws again.
        Randomize()
        suppInvoice = Me._supplierInvoices.AddNew
        Do While suppInvoice.FCSupplierInvoiceID >= 0
            suppInvoice.FCSupplierInvoiceID = -CInt(Math.Ceiling(Rnd() * 100000))
        Loop
        suppInvoice.CompanyID = Obtaza.Connect.Component.ActiveCompanyId
        suppInvoice.DocumentNumber = fileHeader.H_InvoiceNo
        suppInvoice.DocumentDate = fileHeader.H_OrderDate
        suppInvoice.ImportedBy = Obtaza.Connect.Component.SecurityToken.Identity.Name
        ' Only the date part is stored, so every invoice imported on the same day gets the same
        ' ImportedDate.
        suppInvoice.ImportedDate = Date.Now.Date
        suppInvoice.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
        suppInvoice.SourceFileName = IO.Path.GetFileName(Me.FileName_Header)
        suppInvoice.WeekNumber = Obtaza.Connect.Franchise.Component.GetWeekNumber(suppInvoice.DocumentDate)
        suppInvoice.FCEDISupplierCode = Me._ediSupplier.FCEDISupplierCode

        Return suppInvoice
    End Function

    ''' <summary>
    ''' Scans every detail record for each header and keeps those whose invoice number matches
    ''' exactly. Errors are caught per record, so every bad line is logged, labelled by invoice
    ''' number and 1-based position in the detail file (for example "INV1-3"). The throw at the end
    ''' then makes ImportFile drop the whole invoice.
    ''' </summary>
    Private Sub PopulateSupplierInvoice(ByVal suppInvoice As SupplierInvoice, ByVal fileHeader As MelrirelFileLineParser)
        Dim errorFound As Boolean

        For Each fileLine As MelrirelFileLineParser In Me._fileLines
            Try
                ' If this line is not belonging to the processed invoice, then continue
                If fileLine.L_InvoiceNo <> suppInvoice.DocumentNumber Then
                    Continue For
                End If

                ' Ignored item codes are skipped before a document is created. If every line of an
                ' invoice is ignored, it ends with no document and ImportFile removes it.
                If Me.IsIgnoredCode(fileLine.L_ItemCode) Then
                    Continue For
                End If

                ' CreateInvoiceCredit acts only on the first accepted line, so
                ' PopulateInvoiceCredit can always add its line to Documents(0).
                Me.CreateInvoiceCredit(suppInvoice, fileHeader)
                Me.PopulateInvoiceCredit(suppInvoice, fileHeader, fileLine)

            Catch ex As Exception
                errorFound = True
                Dim lineNumber = Me._fileLines.IndexOf(fileLine) + 1
                Me.AddDTSException(New DTSException(Obtaza.Connect.Franchise.Component.ActiveCompany.EDIBWGSupplierCode, fileHeader.H_InvoiceNo & "-" & lineNumber, ex))
            End Try
        Next fileLine

        If errorFound Then
            Throw New Exception("One or more lines generated errors")
        End If

    End Sub

#Region "Invoice Header, Credit"

    ''' <summary>
    ''' Creates the invoice's one document on first call and does nothing on later calls. The
    ''' supplier must resolve through LoadByVALVIDORSupplierCode; the first match's FCSupplierCode
    ''' is used, otherwise the method throws and the line fails.
    ''' </summary>
    Private Sub CreateInvoiceCredit(ByVal suppInvoice As SupplierInvoice, ByVal fileHeader As MelrirelFileLineParser)
        ' even if there are multiple lines, we add only one Invoice header object
        If suppInvoice.Documents.Count = 0 Then
            Dim matchingSuppliers As New Suppliers
            If Not matchingSuppliers.LoadByVALVIDORSupplierCode(fileHeader.H_SupplierCode) Then
                Throw New Exception(String.Format("{0} Supplier Code: '{1}' was not found in Connect database!", Obtaza.Connect.Component.IntegratedSupplierSystemName, fileHeader.H_SupplierCode))
            End If

            Dim invoiceCredit As InvoiceCredit
            invoiceCredit = suppInvoice.Documents.AddNew
            invoiceCredit.CompanyID = Obtaza.Connect.Component.ActiveCompanyId

            invoiceCredit.FCSupplierCode = matchingSuppliers(0).FCSupplierCode
            invoiceCredit.WeekNumber = fileHeader.H_WeekNo

            ' An order type whose first character is "I" gives a supplier invoice. Any other first
            ' character gives a credit note.
            invoiceCredit.DocumentType = CType(IIf(fileHeader.H_OrderType(0) = "I", FCDocumentTypeEnum.SupplierInvoice, FCDocumentTypeEnum.SupplierCreditNote), FCDocumentTypeEnum)
            invoiceCredit.DocumentNumber = fileHeader.H_InvoiceNo
            invoiceCredit.DocumentDate = fileHeader.H_OrderDate
            invoiceCredit.DeliveryDocumentNumber = fileHeader.H_DeliveryNo
            ' The file's order date is used as the delivery date as well.
            invoiceCredit.DeliveryDocumentDate = fileHeader.H_OrderDate
            invoiceCredit.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
            invoiceCredit.ReferencedInvoiceCreditID = 0
            invoiceCredit.ReconciledDocumentID = 0
            invoiceCredit.SageURN = 0
        End If
    End Sub

#End Region

#Region "Invoice lines"


    ''' <summary>
    ''' Adds one line to Documents(0) and sets its item, quantity, unit price, tax and nominal
    ''' fields before the final recalculation. The surcharge is spread over the quantity, so the
    ''' unit price absorbs it.
    ''' </summary>
    Private Sub PopulateInvoiceCredit(ByVal suppInvoice As SupplierInvoice, ByVal fileHeader As MelrirelFileLineParser, ByVal fileLine As MelrirelFileLineParser)

        Dim invoiceLine As InvoiceCreditLine = suppInvoice.Documents(0).Lines.AddNew()


        ' CreateStockItemObject returns Nothing on any failure, so a stock lookup problem gives
        ' stock item ID 0 instead of a line error. The True argument is a literal, so the ByRef
        ' flag set by AddStockItem is not seen here.
        Dim stockItemInfo As StockItem = Me.CreateStockItemObject(fileLine.L_ItemBarCode, fileLine.L_ItemBarCode2, fileLine.L_ItemCode, fileLine.L_ItemDescr, fileHeader.H_SupplierCode, fileHeader.H_InvoiceNo, True)

        If Not stockItemInfo Is Nothing Then
            invoiceLine.FCStockItemID = stockItemInfo.FCStockItemID
        Else
            invoiceLine.FCStockItemID = 0
        End If

        invoiceLine.LineNumber = fileLine.L_LineNo
        invoiceLine.ItemCode = fileLine.L_ItemCode
        invoiceLine.ItemDescription = fileLine.L_ItemDescr
        invoiceLine.ItemBarcode = fileLine.L_ItemBarCode
        invoiceLine.CaseQuantity = fileLine.L_PackSize

        invoiceLine.LineQuantity = fileLine.L_DeliveredQty

        ' If this line is not a weighted items
        If fileLine.L_WeightedItem = 0 Then
            invoiceLine.ItemUnitPrice = fileLine.L_CostPrice

            If invoiceLine.LineQuantity = 0 Then
                invoiceLine.ItemUnitPrice += fileLine.L_Surcharge
            Else
                invoiceLine.ItemUnitPrice += (fileLine.L_Surcharge / invoiceLine.LineQuantity)
            End If

        Else  ' weighted items

            ' With a weight, the line is priced per kilogram and its quantity becomes the weight.
            ' For example, cost 5.00, surcharge 1.00 and 2.5 kg give a unit price of 5.40 and a
            ' quantity of 2.5.
            If (fileLine.L_WeightInKilograms > 0) Then
                invoiceLine.ItemUnitPrice = fileLine.L_CostPrice + (fileLine.L_Surcharge / fileLine.L_WeightInKilograms)
                invoiceLine.LineQuantity = fileLine.L_WeightInKilograms
            Else
                ' Without a weight, the unit price is the cost per case plus the surcharge per
                ' case. For example, cost 0.50, pack 10 and surcharge 2.00 give 5.00 + 0.20 =
                ' 5.20.
                invoiceLine.ItemUnitPrice = fileLine.L_CostPrice * invoiceLine.CaseQuantity

                If invoiceLine.CaseQuantity = 0 Then
                    invoiceLine.ItemUnitPrice += fileLine.L_Surcharge
                Else
                    invoiceLine.ItemUnitPrice += (fileLine.L_Surcharge / invoiceLine.CaseQuantity)
                End If
            End If

        End If
        ' The tax code starts empty and takes the first tax rate record matching the file's rate.
        ' When none matches, it stays empty and TaxName is not set.
        invoiceLine.TaxCode = String.Empty
        invoiceLine.TaxRate = fileLine.L_TaxRate
        Dim myTaxRates As New TaxRates
        If myTaxRates.LoadByRate(invoiceLine.TaxRate) Then
            invoiceLine.TaxCode = myTaxRates(0).TaxCode
            invoiceLine.TaxName = myTaxRates(0).IntegrationTaxName
        End If

        invoiceLine.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name


        ' Assign Departments, Nominal information
        If Obtaza.Connect.Franchise.Component.ParameterInfo.InvoiceImportNominalMapSource = FCInvoiceImportNominalMapSource.Wholesaler Then

            invoiceLine.IntegrationDepartment = fileLine.L_CommodityGroup
            Dim wholesalerNominalMap As WholesalerNominalMap = WholesalerNominalMaps.FetchByRef(fileLine.L_CommodityGroup)

            ' A negative allowance is treated as an unconfigured mapping. The line fails, which in
            ' turn fails the whole invoice.
            If wholesalerNominalMap.AllowancePc < 0 Then
                Throw New Exception(String.Format("A new Wholesaler Commodity group [{0}] has been added to the mapping, you need to assign a nominal code and an allowance percentage in order to import the invoice", fileLine.L_CommodityGroup))
            End If

            invoiceLine.IntegrationDepartment = wholesalerNominalMap.WholesalerReference
            invoiceLine.NominalCode = wholesalerNominalMap.NominalCode
            invoiceLine.CostCentre = wholesalerNominalMap.CostCentre
            invoiceLine.Department = wholesalerNominalMap.Department
            ' Falls back to the wholesaler description when the nominal description is empty.
            invoiceLine.NominalDescription = IIf(String.IsNullOrEmpty(wholesalerNominalMap.NominalDescription), wholesalerNominalMap.WholesalerDescription, wholesalerNominalMap.NominalDescription)
            invoiceLine.LineDiscountPercent = wholesalerNominalMap.AllowancePc
        ElseIf stockItemInfo IsNot Nothing AndAlso Not stockItemInfo.NominalInfo Is Nothing Then
            invoiceLine.NominalCode = stockItemInfo.NominalInfo.NominalCode
            invoiceLine.CostCentre = stockItemInfo.NominalInfo.CostCentre
            invoiceLine.Department = stockItemInfo.NominalInfo.Department
            invoiceLine.NominalDescription = stockItemInfo.NominalInfo.NominalDescription
        End If

        ' Runs last so the computed values use the final price, quantity, tax rate and discount.
        invoiceLine.RecalculateLineValuesForce(String.Empty, True)
    End Sub

#End Region


#Region "Save them"


    ''' <summary>
    ''' Writes the invoice, its document and its lines in one transaction opened on the invoice. The
    ''' order matters: the invoice is saved first to get the ID the document needs, and the document
    ''' is saved to get the ID its lines need. Totals are computed and saved afterwards, then copied
    ''' back onto the invoice. Any failure rolls everything back and rethrows, so ImportFile records
    ''' it against the invoice number.
    ''' </summary>
    Private Sub SaveSupplierInvoice(ByVal suppInvoice As SupplierInvoice)
        Try
            suppInvoice.BeginTran()

            suppInvoice.Update()

            suppInvoice.Documents(0).FCSupplierInvoiceID = suppInvoice.FCSupplierInvoiceID

            suppInvoice.Documents(0).Update()

            ' update the invoice credit with supplier invoice id, and add the lines
            For Each invoiceLine As InvoiceCreditLine In suppInvoice.Documents(0).Lines
                invoiceLine.FCInvoiceCreditID = suppInvoice.Documents(0).FCInvoiceCreditID
                invoiceLine.Update()
            Next
            ' Custom analysis and RecalculateTotals are alternatives; the document's totals come
            ' from whichever one runs before the second document Update.
            If Component.ParameterInfo.ApplyCustomAnalysisOnSupplierImport Then
                suppInvoice.Documents(0).UseCustomAnalysis = True
                suppInvoice.Documents(0).PopulateCustomAnalysis()
            Else
                suppInvoice.Documents(0).RecalculateTotals()
            End If
            suppInvoice.Documents(0).Update()

            ' update also the supplier invoice with totals
            suppInvoice.TotalAllowance = suppInvoice.Documents(0).TotalDiscountValue
            suppInvoice.ManualDiscount = suppInvoice.Documents(0).ManualDiscount
            suppInvoice.TotalNetValue = suppInvoice.Documents(0).TotalNetValue
            suppInvoice.TotalTaxValue = suppInvoice.Documents(0).TotalTaxValue
            suppInvoice.Update()

            suppInvoice.CommitTran()
        Catch ex As Exception
            suppInvoice.RollBackTran()
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' The parameter is split on commas with no trimming, and matching is exact and case-sensitive,
    ''' so a setting of "A1, B2" ignores "A1" but not "B2".
    ''' </summary>
    Private Function IsIgnoredCode(ByVal code As String) As Boolean
        If (Me._ignoreCodes Is Nothing) Then
            Me._ignoreCodes = Obtaza.Connect.Component.GetParamRecord("FC.Melrirel.Import.Ignore").Split(","c)
        End If

        Return Array.IndexOf(Me._ignoreCodes, code) >= 0
    End Function

#Region "Stock info Copied from FTP Manager"

    ''' <summary>
    ''' Normalizes both barcodes by clearing them and dropping leading zeros, then looks for an
    ''' existing supplier-sourced stock item. If none is found, it tries to create one. Any item it
    ''' finds or creates gets the supplier's code and description written back and saved. Any
    ''' exception gives Nothing.
    ''' </summary>
    Protected Function CreateStockItemObject(ByVal supplierBarCode As String, ByVal supplierBarCode2 As String, ByVal supplierProductCode As String, ByVal supplierProductDescription As String, ByVal supplierCode As String, ByVal transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        Try
            supplierBarCode = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode))
            supplierBarCode2 = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2))

            ' Returns Nothing only when both barcodes are blank after trimming and the product
            ' code is empty.
            If String.IsNullOrEmpty(supplierBarCode.Trim) And String.IsNullOrEmpty(supplierBarCode2.Trim) And String.IsNullOrEmpty(supplierProductCode) Then
                Return Nothing
            End If

            Dim myStockItem As StockItem = Me.FindStockItem(FCStockItemSourceEnum.Supplier, supplierBarCode.Trim, supplierBarCode2.Trim, supplierProductCode.Trim, supplierCode.Trim)
            If myStockItem Is Nothing Then

                myStockItem = Me.AddStockItem(supplierBarCode, supplierBarCode2, supplierProductCode, supplierProductDescription, supplierCode, transactionNumber, appendConfirmationNewItem)

            End If

            If Not myStockItem Is Nothing Then
                If Not String.IsNullOrEmpty(supplierProductCode) Then
                    myStockItem.SupplierItemCode = supplierProductCode
                End If

                If Not String.IsNullOrEmpty(supplierProductDescription) Then
                    myStockItem.SupplierItemDescription = supplierProductDescription
                End If

                ' Runs for found items too, so every imported line refreshes the stored supplier
                ' code and description.
                myStockItem.Update()
            End If

            Return myStockItem

        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Creates a stock item only when the company parameter allows it, and returns Nothing
    ''' otherwise. The supplier code is translated to its FCSupplierCode when a match exists;
    ''' otherwise the file's code is stored unchanged. The first barcode is preferred; when it is
    ''' empty, the second is stored with the supplier product code type. The ByRef flag is set to
    ''' True after the item is saved.
    ''' </summary>
    Private Function AddStockItem(ByVal supplierBarCode As String, ByVal supplierBarCode2 As String, ByVal supplierProductCode As String, ByVal supplierProductDescription As String, ByVal supplierCode As String, ByVal transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem

        ' Business rule: Add stockitem based on bar code and supplier - Stockit table
        If Obtaza.Connect.Franchise.Component.ParameterInfo.AllowStockItemFromSupplier Then

            supplierBarCode = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode)
            supplierBarCode2 = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2)
            If String.IsNullOrEmpty(supplierBarCode) And String.IsNullOrEmpty(supplierBarCode2) And String.IsNullOrEmpty(supplierProductCode) Then
                Return Nothing
            End If

            Dim matchingSuppliers As New Suppliers
            If matchingSuppliers.LoadByVALVIDORSupplierCode(supplierCode) Then
                supplierCode = matchingSuppliers(0).FCSupplierCode
            End If
            ' Create the new stockitem
            Dim myStockItem As StockItem = New StockItems().AddNew
            With myStockItem
                .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                .SupplierItemCode = supplierProductCode
                .SupplierItemDescription = supplierProductDescription.Trim
                .SourceID = FCStockItemSourceEnum.Supplier
                .FCSupplierCode = supplierCode
                .FCNominalAccountID = 0


                If Not String.IsNullOrEmpty(supplierBarCode) Then
                    .BarCode = supplierBarCode
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierBarCode
                Else
                    .BarCode = supplierBarCode2
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierProductCode
                End If

                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

                .Update()
                appendConfirmationNewItem = True

            End With

            Return myStockItem
        Else
            Return Nothing
        End If
    End Function
#End Region
#End Region
End Class
