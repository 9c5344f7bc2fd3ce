' Imports a supplier's invoice and credit file, held as a DataTable in _dataSource, into
' InvoiceCredit headers and lines under one supplier invoice, all inside one database transaction.
' PopulateCollection walks the rows in order. It skips rows for other shops and non-EDI rows,
' finds or creates each row's document header, appends a line, and settles a document's discounts
' when the next document starts. Row problems are collected as warnings or errors instead of
' stopping the loop. Any recorded error rolls the whole import back; otherwise totals are
' validated and the transaction is committed.
Imports System.Collections.ObjectModel
Imports Obtaza.Connect.Franchise.DTS.HubData
Imports System.Data.SqlClient
Imports Obtaza.Connect.InterWind.Branches
Imports Obtaza.Connect.InterWind.Utils
Imports System.ComponentModel
Imports System.IO
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Partner
Imports Obtaza.Windows.Forms

Public Class VALVIDORImportManager

    Inherits SupplierInvoiceManagerBase



#Region "Public Constants"

    ''' <summary>
    ''' Column names of the source DataTable, looked up by name on each row.
    ''' ReferencedTransactionNumber, VATAmount and TotalDRS are checked with Columns.Contains before
    ''' use, so they may be absent; reading any other column that is missing fails for that row.
    ''' </summary>
    Public Const VALVIDOR_ClientCode As String = "ClientCode"
    Public Const VALVIDOR_ClientName As String = "ClientName"
    Public Const VALVIDOR_SupplierCode As String = "SupplierCode"
    Public Const VALVIDOR_SupplierName As String = "SupplierName"
    Public Const VALVIDOR_WeekNumber As String = "WeekNumber"
    Public Const VALVIDOR_DocumentNumber As String = "DocumentNumber"

    Public Const VALVIDOR_Source As String = "Source"
    Public Const VALVIDOR_Type As String = "Type"
    Public Const VALVIDOR_TransactionNumber As String = "TransactionNumber"
    Public Const VALVIDOR_TransactionDate As String = "TransactionDate"
    Public Const VALVIDOR_ReferencedTransactionNumber As String = "ReferencedTransactionNumber"
    Public Const VALVIDOR_ReferencedTransactionDate As String = "ReferencedTransactionDate"
    Public Const VALVIDOR_DocumentDocketNumber As String = "DocumentDocketNumber"
    Public Const VALVIDOR_DocumentDocketDate As String = "DocumentDocketDate"

    Public Const VALVIDOR_TotalGross As String = "TotalGross"
    Public Const VALVIDOR_TotalTax As String = "TotalTax"
    Public Const VALVIDOR_TotalGoods As String = "TotalGoods"
    Public Const VALVIDOR_TotalAllowance As String = "TotalAllowance"

    Public Const VALVIDOR_LineNumber As String = "LineNumber"
    Public Const VALVIDOR_DocketNumber As String = "DocketNumber"
    Public Const VALVIDOR_DocketDate As String = "DocketDate"
    Public Const VALVIDOR_Barcode As String = "Barcode"
    Public Const VALVIDOR_ProductCode As String = "ProductCode"
    Public Const VALVIDOR_UnitCode As String = "UnitCode"
    Public Const VALVIDOR_UnitType As String = "UnitType"
    Public Const VALVIDOR_Description As String = "Description"

    Public Const VALVIDOR_Quantity As String = "Quantity"
    Public Const VALVIDOR_CaseQuantity As String = "CaseQuantity"
    Public Const VALVIDOR_NetPrice As String = "NetPrice"
    Public Const VALVIDOR_UnitPrice As String = "UnitPrice"
    Public Const VALVIDOR_VATRate As String = "VATRate"
    Public Const VALVIDOR_VATAmount As String = "VATAmount"
    Public Const VALVIDOR_DiscountAmount As String = "DiscountAmount"
    Public Const VALVIDOR_DiscountPercent As String = "DiscountPercent"
    Public Const VALVIDOR_TotalDRS As String = "TotalDRS"

    Public Const VALVIDOR_DeptCode As String = "DeptCode"
    Public Const VALVIDOR_DeptDesc As String = "DeptDesc"
    Public Const VALVIDOR_CatCode As String = "Catcode"
    Public Const VALVIDOR_CatDesc As String = "CatDesc"


#End Region


#Region " Private Fields "

    ''' <summary>
    ''' Lowercased client codes of other shops already warned about during this manager's lifetime.
    ''' </summary>
    Private _otherShops As New List(Of String)

#End Region



#Region " Public Properties "

    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            Return ImportTypeEnumX.SupplierInvoice
        End Get
    End Property

#End Region


#Region " Constructors "

    Public Sub New(ByVal ediSupplier As EDISupplier)
        MyBase.New(ediSupplier)
        _sourceFileColumnCount = 33
    End Sub

#End Region


#Region " Protected Methods "

    ''' <summary>
    ''' Runs the whole import in one transaction, turning each accepted row into a header plus a
    ''' line and collecting problems per row so one bad row does not stop the rest. It returns False
    ''' after rolling back if any error was recorded, and throws if there is no supplier invoice to
    ''' save. Otherwise it validates totals, saves the supplier invoice and commits.
    ''' </summary>
    Protected Overrides Function PopulateCollection() As Boolean

        Dim stepInfo As StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")

        Try
            ' Every header and line Update below belongs to this transaction, so a rollback
            ' discards everything written from this file.
            Component.DataServer.BeginTransaction()

            Dim currentInvoice As InvoiceCredit = Nothing
            Dim rowCount As Integer = _dataSource.Rows.Count

            Dim row As DataRow = Nothing
            For i As Integer = 0 To rowCount - 1
                Try
                    row = _dataSource.Rows(i)
                    Dim docType As FCDocumentTypeEnum = GetDocumentType(row)
                    Dim shop As String = row(VALVIDOR_ClientCode).ToString.ToLower

                    ' A row is skipped, creating no document, when its client code matches neither
                    ' the shop's account number nor its alternative one, compared
                    ' case-insensitively.
                    If Component.ParameterInfo.ClientAccountNo.ToLower <> shop And Component.ParameterInfo.AlternativeClientAccountNo.ToLower <> shop Then
                        ' Only the first row for each foreign shop adds a warning, so 20 rows for
                        ' shop 'x' give a single warning; a later run on the same manager does not
                        ' warn again for that shop.
                        If _otherShops.Contains(shop) Then Continue For
                        _otherShops.Add(shop)
                        _warnings.Add(New DTSWarning(row(VALVIDOR_SupplierCode), "One or more", String.Format("This file contains one or more documents for shop: {0}", shop)))
                        Continue For
                    End If

                    'Create Invoice Object
                    CreateVALVIDORInvoiceObject(row(VALVIDOR_ClientCode), row(VALVIDOR_WeekNumber))

                    Dim invoice As InvoiceCredit = GetInvoiceCreditHeader(row, docType)
                    If Not currentInvoice Is Nothing AndAlso invoice IsNot currentInvoice Then ' So every line of one invoice which DocNum is same and we can not get the document discount from any where, So...
                        ' Rows of one document are expected to be adjacent. When the header
                        ' changes, the previous document has all its lines, so its discounts can
                        ' be settled now; the row passed is used only to place an error.
                        ValidateDiscounts(currentInvoice, row)
                    End If

                    currentInvoice = invoice

                    AppendInvoiceLineItem(invoice, row)
                Catch ew As SuppInvoiceMangerWarning
                    ' A warning, such as a non-EDI source, abandons the row but is not an error,
                    ' so it does not cause a rollback.
                    _warnings.Add(ew)
                Catch ee As SuppInvoiceMangerException
                    AppendSuppInvoiceException(ee)
                Catch e As Exception
                    ' Unexpected failures are wrapped using i, the zero-based loop index, as the
                    ' line number.
                    AppendSuppInvoiceException(New SuppInvoiceMangerException(i, row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), e))
                End Try

                RaiseStepProcessEvent(stepInfo, i + 1, rowCount)
            Next

            ' The last document is never followed by a different header, so its discounts are
            ' settled after the loop; row here is the final row read.
            If Not currentInvoice Is Nothing Then
                ValidateDiscounts(currentInvoice, row)
            End If

            RaiseStepEndEvent(stepInfo)

            ' One recorded row error discards the whole file: the rollback undoes every header and
            ' line already saved, and False tells the caller that nothing was imported.
            If HasErrors Then
                Component.DataServer.Rollback()
                Return False
            End If

            ' With no errors but no supplier invoice to save, the import is treated as a failure;
            ' the exception goes to the outer Catch, which rolls back and rethrows.
            If _supplierInvoice Is Nothing Then
                Throw New Exception(String.Format("This {0} File does not contain any electronic invoice for the current shop!", Component.IntegratedSupplierSystemName))
            End If

            ' Totals are checked only after every row has been accepted; an exception from
            ' ValidateTotals or Update reaches the outer Catch and nothing is committed.
            ValidateTotals()
            _supplierInvoice.Update()

            Component.DataServer.Commit()

            Return True

        Catch e As Exception
            ' Any failure outside the per-row handlers undoes the transaction and reports the
            ' message on the step before propagating to the caller.
            Component.DataServer.Rollback()
            RaiseStepErrorEvent(stepInfo, e.Message)
            Throw e
        End Try

    End Function

    ''' <summary>
    ''' Classifies a row by its Source and Type cells. A Source other than 'edi' (trimmed, any case)
    ''' throws a warning, so the row is skipped. Type is matched case-insensitively: 'invoice' or
    ''' 'debit note' gives Invoice, 'credit note', 'creditnote' or 'credit' gives Credit, and
    ''' anything else is an error. Both report the row's one-based position in its table.
    ''' </summary>
    Private Function GetDocumentType(ByVal row As DataRow) As FCDocumentTypeEnum
        If row(VALVIDOR_Source).ToString.Trim.ToLower <> "edi" Then
            Throw New SuppInvoiceMangerWarning(row.Table.Rows.IndexOf(row) + 1, row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), String.Format("Non EDI source: {0}", row(VALVIDOR_Source)))
        End If

        If row(VALVIDOR_Type).ToString.ToLower = "invoice" Or row(VALVIDOR_Type).ToString.ToLower = "debit note" Then
            Return FCDocumentTypeEnum.Invoice

        ElseIf row(VALVIDOR_Type).ToString.ToLower = "credit note" Or row(VALVIDOR_Type).ToString.ToLower = "creditnote" Or row(VALVIDOR_Type).ToString.ToLower = "credit" Then
            Return FCDocumentTypeEnum.Credit

        Else
            Throw New SuppInvoiceMangerException(row.Table.Rows.IndexOf(row) + 1, row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), String.Format("Unknown Transaction Type: {0}", row(VALVIDOR_Type)))
        End If
    End Function


    ''' <summary>
    ''' Returns the header for the row's document, reusing one already in the supplier invoice so
    ''' that later rows of the same document add lines to it. The search is linear over all
    ''' documents created so far.
    ''' </summary>
    Private Function GetInvoiceCreditHeader(ByVal row As DataRow, ByVal documentType As FCDocumentTypeEnum) As InvoiceCredit

        ' Check for already existing document
        For Each invoice As InvoiceCredit In _supplierInvoice.Documents
            ' Documents are matched by trimmed, upper-cased number and by type, so an invoice and a credit
            ' with the same number stay separate documents.
            If invoice.DocumentNumber = row(VALVIDOR_TransactionNumber).ToString.Trim.ToUpper And invoice.DocumentType = documentType Then
                Return invoice
            End If
        Next

        Dim result As InvoiceCredit = CreateInvoiceCreditHeader(row, documentType)

        ' The DRS line is added once, when the header is created, using the first row's TotalDRS.
        ' A blank value gives 0, so no DRS line is added.
        If row.Table.Columns.Contains(VALVIDOR_TotalDRS) Then
            Dim amount As Decimal = ValueToDecimal(row(VALVIDOR_TotalDRS))
            AddDRSDocumentLine(result, row, amount, row(VALVIDOR_TransactionNumber))
        End If


        Return result

    End Function

    ''' <summary>
    ''' Creates and saves a new header from the first row seen for a document, then adds its figures
    ''' to the supplier invoice's running totals. Any failure, including the supplier lookup error
    ''' below, is re-raised through ThrowSuppInvoiceError with the row's supplier code and
    ''' transaction number.
    ''' </summary>
    Private Function CreateInvoiceCreditHeader(ByVal row As DataRow, ByVal documentType As FCDocumentTypeEnum) As InvoiceCredit

        Try

            Dim oSuppliers As New Suppliers
            ' The file's supplier code must map to a supplier in the database; when several match,
            ' the first one supplies FCSupplierCode.
            If Not oSuppliers.LoadByVALVIDORSupplierCode(row(VALVIDOR_SupplierCode)) Then
                ThrowSuppInvoiceError(row, _
                                        row(VALVIDOR_SupplierCode), _
                                        row(VALVIDOR_TransactionNumber), _
                                        String.Format("{0} Supplier Code: '{1}' [{2}] was not found in Connect database!", Component.IntegratedSupplierSystemName, row(VALVIDOR_SupplierCode), row(VALVIDOR_SupplierName)))
            End If

            Dim newDocument As InvoiceCredit = _supplierInvoice.Documents.AddNew

            With newDocument
                .DocumentType = documentType
                .FCSupplierCode = oSuppliers(0).FCSupplierCode
                .CompanyID = Component.ActiveCompanyId
                ' Stored trimmed and upper-cased, the same form that GetInvoiceCreditHeader
                ' compares against, so ' inv01' and 'INV01' end up as one document.
                .DocumentNumber = row(VALVIDOR_TransactionNumber).ToString.Trim.ToUpper
                .DocumentDate = Convert.ToDateTime(row(VALVIDOR_TransactionDate)).Date

                .DeliveryDocumentNumber = row(VALVIDOR_DocketNumber).ToString.Trim.ToUpper
                ' A null or blank DocketDate converts to an empty string, which leaves the
                ' delivery date unset instead of failing the conversion.
                If Not String.IsNullOrEmpty(row(VALVIDOR_DocketDate).ToString) Then
                    .DeliveryDocumentDate = Convert.ToDateTime(row(VALVIDOR_DocketDate))
                End If

                .FCSupplierInvoiceID = _supplierInvoice.FCSupplierInvoiceID ' Major relation!!!!
                .TotalNetValue = ValueToDecimal(row(VALVIDOR_TotalGoods))
                .TotalTaxValue = ValueToDecimal(row(VALVIDOR_TotalTax))
                ' Both discount fields start at 0 and are filled in by ValidateDiscounts once all
                ' lines exist; it uses the raw TotalAllowance kept on Tag as the document's total
                ' discount.
                .TotalLineDiscountValue = 0
                .DocumentDiscount = 0
                .Tag = row(VALVIDOR_TotalAllowance)
                .WeekNumber = row(VALVIDOR_WeekNumber).ToString.Trim

                .ReferencedInvoiceCreditID = 0
                If row.Table.Columns.Contains(VALVIDOR_ReferencedTransactionNumber) Then
                    .ReferencedInvoiceCreditID = GetReferencedInvoiceCreditID(row(VALVIDOR_ReferencedTransactionNumber))
                End If

                .LoginName = Component.SecurityToken.Identity.Name
                .ReconciledDocumentID = 0 'Not Reconciled !!!!
                .SageURN = 0
                .Update()
            End With

            ' These totals grow once per document, because a header is created only once: two
            ' documents with TotalGoods 100 and 50 add 150 to TotalNetValue.
            With _supplierInvoice
                'Add the invoice net and tax value to the audit values at supplier invoice level
                .TotalNetValue += newDocument.TotalNetValue
                .TotalAllowance += ValueToDecimal(row(VALVIDOR_TotalAllowance))
                .TotalTaxValue += newDocument.TotalTaxValue

            End With

            Return newDocument

        Catch ex As Exception
            ThrowSuppInvoiceError(row, row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds and saves one line for the row. It cleans the barcodes, resolves the stock item and
    ''' nominal coding, fills in quantities and values, assigns a tax code from the rate and checks
    ''' the line's sign against the document type. Any failure becomes a row error through
    ''' ThrowSuppInvoiceError.
    ''' </summary>
    Private Sub AppendInvoiceLineItem(ByVal oInvoice As InvoiceCredit, ByVal row As DataRow)

        Try
            Dim needConfirmation As Boolean = False
            Dim oInvoiceLine As InvoiceCreditLine = oInvoice.Lines.AddNew

            With oInvoiceLine

                .FCInvoiceCreditID = oInvoice.FCInvoiceCreditID ' Major Relation !!!!

                If row(VALVIDOR_Barcode).ToString.Trim.Contains("+") Then
                    Throw New Exception(String.Format("Invalid Barcode: {0}", row(VALVIDOR_Barcode).ToString))
                End If

                If row(VALVIDOR_UnitCode).ToString.Trim.Contains("+") Then
                    Throw New Exception(String.Format("Invalid Barcode: {0}", row(VALVIDOR_UnitCode).ToString))
                End If

                ' One leading zero is removed and written back into the row, so later reads of the
                ' cell see the shortened value: '05012345678900' becomes '5012345678900'.
                If row(VALVIDOR_Barcode).ToString.Trim.StartsWith("0") Then
                    row(VALVIDOR_Barcode) = row(VALVIDOR_Barcode).ToString.Substring(1)
                End If

                If row(VALVIDOR_UnitCode).ToString.Trim.StartsWith("0") Then
                    row(VALVIDOR_UnitCode) = row(VALVIDOR_UnitCode).ToString.Substring(1)
                End If

                Dim sUnitBarcode As String = row(VALVIDOR_UnitCode).ToString.Trim()
                Dim sBarcode As String = row(VALVIDOR_Barcode).ToString.Trim
                Dim oStockItem As StockItem = CreateStockItemObject(row, sUnitBarcode, sBarcode, row(VALVIDOR_ProductCode), row(VALVIDOR_Description), row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), needConfirmation)

                If Not oStockItem Is Nothing Then
                    .FCStockItemID = oStockItem.FCStockItemID

                    ' The stock item's nominal coding is the default; the wholesaler mapping below
                    ' overrides it when that parameter is set.
                    If Not oStockItem.NominalInfo Is Nothing Then
                        .NominalCode = oStockItem.NominalInfo.NominalCode
                        .CostCentre = oStockItem.NominalInfo.CostCentre
                        .Department = oStockItem.NominalInfo.Department
                        .NominalDescription = oStockItem.NominalInfo.NominalDescription
                    End If

                Else
                    .FCStockItemID = 0
                End If

                If Component.ParameterInfo.InvoiceImportNominalMapSource = FCInvoiceImportNominalMapSource.WholesalerMapping Then
                    ' The mapping key joins the department and category codes: DeptCode '12' and
                    ' Catcode '345' give '12/345'. The descriptions are joined the same way.
                    Dim supplierBaseRef = String.Format("{0}/{1}", row(VALVIDOR_DeptCode).ToString.Trim, row(VALVIDOR_CatCode).ToString.Trim)
                    Dim supplierBaseDesc = String.Format("{0}/{1}", row(VALVIDOR_DeptDesc).ToString.Trim, row(VALVIDOR_CatDesc).ToString.Trim)

                    Dim nominalMapInfo As WholesalerNominalMap = WholesalerNominalMaps.FetchByRef(supplierBaseRef, supplierBaseDesc)
                    ' A negative AllowancePc is taken to mean a mapping that has no nominal code
                    ' yet. A warning is added, but the line still receives the mapping's values.
                    If nominalMapInfo.AllowancePc < 0 Then
                        Warnings.Add(New DTSWarning(oInvoice.FCSupplierCode, oInvoice.DocumentNumber, String.Format("A new VALVIDOR Specification [{0}] has been added to the wholesaler mapping, you need to assign a nominal code in order to post invoice", supplierBaseRef)))
                    End If

                    .IntegrationDepartment = nominalMapInfo.WholesalerReference
                    .NominalCode = nominalMapInfo.NominalCode
                    .CostCentre = nominalMapInfo.CostCentre
                    .Department = nominalMapInfo.Department
                    .NominalDescription = IIf(String.IsNullOrEmpty(nominalMapInfo.NominalDescription), nominalMapInfo.WholesalerDescription, nominalMapInfo.NominalDescription)
                End If

                .ItemCode = row(VALVIDOR_ProductCode).ToString.Trim
                .ItemDescription = row(VALVIDOR_Description).ToString.Trim
                .LineNumber = ValueToInt(row(VALVIDOR_LineNumber))

                If Not String.IsNullOrEmpty(sUnitBarcode) Then
                    .ItemBarcode = sUnitBarcode
                Else
                    .ItemBarcode = sBarcode
                End If

                ' UnitIdentifier depends only on whether the Barcode cell is empty, not on which
                ' value went into ItemBarcode.
                If String.IsNullOrEmpty(sBarcode) Then
                    .UnitIdentifier = FCDocumentLineUnitIdentifier.UnitBarCodeItemCode
                Else
                    .UnitIdentifier = FCDocumentLineUnitIdentifier.UnitBarCodeBarCode
                End If

                AssignVALVIDORLineValues(oInvoiceLine, row)

                'TaxCode assignment
                .TaxCode = String.Empty
                ' TaxCode stays empty when no tax rate record matches the line's rate; otherwise
                ' the first match supplies the code and name.
                Dim rates As New TaxRates
                If rates.LoadByRate(.TaxRate) Then
                    .TaxCode = rates(0).TaxCode
                    .TaxName = rates(0).IntegrationTaxName
                End If


                ' A zero gross value passes for both document types; only a gross value of the
                ' wrong sign is rejected.
                If .LineGrossValue < 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Invoice Then
                    Throw New Exception(String.Format("Calculated line gross value is negative for an Invoice, item code: {0}", oInvoiceLine.ItemCode))
                End If

                If .LineGrossValue > 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Credit Then
                    Throw New Exception(String.Format("Calculated line gross value is positive for a Credit note, item code: {0}", oInvoiceLine.ItemCode))
                End If

                .LoginName = Component.SecurityToken.Identity.Name
                .Update()

                ' The confirmation needs the line's ID, so it is added only after Update has saved
                ' the line.
                If needConfirmation Then
                    AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.SupplierInvoice, _
                                                  FCStockItemConfirmationActionEnum.NewItem, _
                                                  oStockItem, _
                                                  String.Empty, _
                                                  String.Empty, _
                                                  .FCInvoiceCreditLineID)
                End If

            End With

        Catch ex As Exception
            ThrowSuppInvoiceError(row, row(VALVIDOR_SupplierCode), row(VALVIDOR_TransactionNumber), ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fills in quantities, prices, and the net, discount and tax values from the row. NetPrice is
    ''' treated as the value after discount, so the pre-discount LineNetValue is rebuilt from it.
    ''' With only a percentage, the percentage is divided back out. Otherwise DiscountAmount is
    ''' added back, and it wins even when a percentage is also present; that percentage is still
    ''' stored.
    ''' </summary>
    Private Sub AssignVALVIDORLineValues(ByVal oLine As InvoiceCreditLine, ByVal row As DataRow)

        Dim taxRate As Decimal = ValueToDecimal(row(VALVIDOR_VATRate))
        Dim netPrice As Decimal = ValueToDecimal(row(VALVIDOR_NetPrice))
        Dim discountAmount As Decimal = ValueToDecimal(row(VALVIDOR_DiscountAmount))
        Dim discountPc As Decimal = ValueToDecimal(row(VALVIDOR_DiscountPercent))

        Dim lineDiscountValue, lineNetValue As Decimal
        ' Example: NetPrice 9 and DiscountAmount 1 with no percentage give LineNetValue 10 and
        ' LineDiscountValue 1.
        If discountPc = 0 Then
            lineDiscountValue = discountAmount
            lineNetValue = netPrice + discountAmount
        ElseIf discountAmount = 0 Then
            ' Example: NetPrice 9 at 10% gives 9 / 0.9 = 10.00 and a discount of 1.00. A
            ' DiscountPercent of 100 divides by zero, which surfaces as a row error through
            ' AppendInvoiceLineItem.
            lineNetValue = Math.Round(netPrice / (1 - discountPc / 100), 2)
            lineDiscountValue = lineNetValue - netPrice
        Else
            lineNetValue = netPrice + discountAmount
            lineDiscountValue = discountAmount
        End If

        ' Tax is charged on the discounted value and is always positive: net 10 and discount 1 at
        ' rate 20 give 9 × 0.20 = 1.80. A VATAmount column, when the table has one, replaces this
        ' figure on every row.
        Dim lineTaxValue As Decimal = Math.Abs((lineNetValue - lineDiscountValue) * (taxRate / 100))
        If row.Table.Columns.Contains(VALVIDOR_VATAmount) Then ' Exist in VALVIDOR_type = invoice
            lineTaxValue = ValueToDecimal(row(VALVIDOR_VATAmount))
        End If

        With oLine
            .LineQuantity = ValueToDecimal(row(VALVIDOR_Quantity))
            .CaseQuantity = ValueToDecimal(row(VALVIDOR_CaseQuantity))
            .ItemUnitPrice = ValueToDecimal(row(VALVIDOR_UnitPrice))
            .TaxRate = taxRate

            .LineNetValue = lineNetValue
            .LineDiscountValue = lineDiscountValue
            .LineDiscountPercent = discountPc

            ' Tax is rounded to two places only for the partner type tested here; other partner
            ' types keep full precision.
            If Component.ActiveCompany.FCPartnerType = ACSFranchisePartners.SPAR_Malta Then
                .LineTaxValue = Math.Round(lineTaxValue, 2)
            Else
                .LineTaxValue = lineTaxValue
            End If
        End With

    End Sub

    ''' <summary>
    ''' Runs once a document has all its lines. The rounded TotalAllowance kept on Tag is the
    ''' document's total discount; the line discounts are summed onto the header, and the remainder
    ''' becomes DocumentDiscount. Errors are recorded instead of thrown, so the row loop continues.
    ''' </summary>
    Private Sub ValidateDiscounts(ByVal document As InvoiceCredit, ByVal row As DataRow)
        Try
            Dim documentDiscount As Decimal = Math.Round(ValueToDecimal([document].Tag), 2)
            Dim totalLineDiscountValue As Decimal = 0

            For Each oLine As InvoiceCreditLine In document.Lines
                totalLineDiscountValue += oLine.LineDiscountValue
            Next

            [document].TotalLineDiscountValue = totalLineDiscountValue

            ' Example: an allowance of 5.00 with line discounts of 1.00 and 1.50 gives
            ' TotalLineDiscountValue 2.50 and DocumentDiscount 2.50; equal amounts give 0.
            If documentDiscount <> totalLineDiscountValue Then
                [document].DocumentDiscount = documentDiscount - totalLineDiscountValue
            Else
                [document].DocumentDiscount = 0
            End If

            [document].Update()

            If Component.ParameterInfo.ApplyCustomAnalysisOnSupplierImport Then
                [document].UseCustomAnalysis = True
                [document].PopulateCustomAnalysis()
                [document].Update()
            End If

        Catch ex As Exception
            ' The position is the zero-based index of the row passed in, which is either the first
            ' row of the next document or the last row read.
            AppendSuppInvoiceException(New SuppInvoiceMangerException(_dataSource.Rows.IndexOf(row), [document].VALVIDORSupplierCode, [document].DocumentNumber, ex))
        End Try

    End Sub

#End Region


#Region " Protected Methods "

    ''' <summary>
    ''' Goes through ValueToDecimal, so blanks give 0. Convert.ToInt32 rounds halves to even, so
    ''' '2.5' gives 2 and '3.5' gives 4.
    ''' </summary>
    Protected Function ValueToInt(ByVal val As Object) As Integer
        Return Convert.ToInt32(ValueToDecimal(val))
    End Function

    ''' <summary>
    ''' Null, DBNull, blank or unparsable values give 0, because TryParse leaves result at 0 on
    ''' failure. Parsing follows the current culture, so '12.50' gives 12.5 where '.' is the decimal
    ''' separator.
    ''' </summary>
    Protected Function ValueToDecimal(ByVal val As Object) As Decimal
        Dim result As Decimal = 0
        Dim sVal As Object = String.Empty
        If Not val Is Nothing Then
            sVal = val.ToString
        End If

        Decimal.TryParse(sVal, result)
        Return result
    End Function

#End Region

End Class
