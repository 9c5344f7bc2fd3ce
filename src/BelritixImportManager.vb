' Imports a supplier file of H, S, D and T rows into invoice or credit documents, all inside one
' database transaction. PopulateCollection reads row 0 as the H header through GetHeaderInfo,
' which sets the document type, date and number that every later document shares. Each S row
' closes the current document through ValidateAndUpdate and opens a new one through
' CreateInvoiceCreditHeader. Each D row becomes a line through AppendInvoiceLineItem, and T rows
' are passed over. Per-row warnings and supplier-invoice errors are collected so the loop keeps
' going, and the transaction commits only when none were collected.
Imports System.ComponentModel
Imports Obtaza.Common.Data
Imports Obtaza.Connect.Component
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Framework.Utility
Imports Obtaza.Connect.Framework
Imports Obtaza.Connect.Common

''' <summary>
''' Relies on inherited state (_dataSource, _supplierInvoice, _warnings, _invoiceDate, _invoiceNo)
''' that the methods below read and write.
''' </summary>
Public Class BelritixImportManager
    Inherits SupplierInvoiceManagerBase

#Region " Structures "
    ''' <summary>
    ''' S and D records reuse the same column positions for different fields, so pick constants
    ''' by the record prefix (H, S or D); Belritix_RetailBarcode is a D record field.
    ''' </summary>
    Public Const Belritix_LineIdentifier As Integer = 0 '#1	1 Bytes	Alphabetic
    Public Const Belritix_HClientCode As Integer = 1 '#2	20 Bytes	Alphanumeric
    Public Const Belritix_HDocumentNumber As Integer = 6
    Public Const Belritix_HDocumentDate As Integer = 7


    ''' <summary>
    ''' GetHeaderInfo accepts only 'I' (invoice) or 'C' (credit note), in either case; any other
    ''' value aborts the whole import.
    ''' </summary>
    Public Const Belritix_HDocumentType As Integer = 8


    Public Const Belritix_SSupplierName As Integer = 1
    Public Const Belritix_SDeliveryDate As Integer = 2
    Public Const Belritix_SDeliveryNo As Integer = 3
    Public Const Belritix_SDocumentDate As Integer = 4
    Public Const Belritix_SDocumentNo As Integer = 5
    Public Const Belritix_SSupplierCode As Integer = 6

    Public Const Belritix_DLineNumber As Integer = 1
    Public Const Belritix_DProductCode As Integer = 2
    Public Const Belritix_RetailBarcode As Integer = 3
    Public Const Belritix_DProductDescription As Integer = 4
    Public Const Belritix_DQuantity As Integer = 10
    Public Const Belritix_DCaseQuantity As Integer = 6
    ''' <summary>
    ''' Raw unit prices are read as thousandths and net prices as hundredths, so
    ''' AppendInvoiceLineItem divides them by 1000 and 100.
    ''' </summary>
    Public Const Belritix_DUnitPrice As Integer = 11
    Public Const Belritix_DNetPrice As Integer = 12
    ''' <summary>
    ''' The raw rate is divided by 100 to give TaxRate and by 100 again when tax is computed, so a
    ''' raw 2000 gives TaxRate 20 and a multiplier of 0.20.
    ''' </summary>
    Public Const Belritix_DVATRate As Integer = 13
    Public Const Belritix_DBarcode As Integer = 17 'GTIN

#End Region ' Structures

#Region " Fields "

    ''' <summary>
    ''' Set once from the H row and copied onto every document; also decides which sign of line
    ''' gross value is rejected.
    ''' </summary>
    Private _documentType As FCDocumentTypeEnum
#End Region

#Region " Properties "

    Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
        Get
            Return ImportTypeEnumX.SupplierInvoice
        End Get
    End Property

#End Region

#Region " Constructor "

    Public Sub New(ByVal ediSupplier As EDISupplier)
        MyBase.New(ediSupplier)
        ' The highest column index read is 17 (the GTIN), which fits within this count of 19.
        MyBase._sourceFileColumnCount = 19
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns True after committing, False after a rollback caused by collected errors, and
    ''' rethrows any other failure after rolling back.
    ''' </summary>
    Protected Overrides Function PopulateCollection() As Boolean
        Dim oEventArgs As Obtaza.Windows.Forms.StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")
        Try
            ' Every path after this point ends in either Commit or Rollback, including a failure
            ' while reading the header.
            Connect.Component.DataServer.BeginTransaction()
            ' Holds the document that receives D lines; it stays Nothing until the first S row.
            Dim oCurrentInvoice As InvoiceCredit = Nothing 'this is a tag to group the lines.
            Dim rowCount As Integer = _dataSource.Rows.Count
            Dim row As DataRow = Nothing

            'read and validate the header then start processing detail lines
            GetHeaderInfo(_dataSource.Rows(0))

            ' Starts at 1 because row 0 was the header; an empty table already failed at Rows(0)
            ' and was rolled back by the outer handler.
            For rowIndex As Integer = 1 To rowCount - 1
                Try
                    row = _dataSource.Rows(rowIndex)
                    ' Trimmed and upper-cased, so a lower-case "s" or "d" is treated the same as
                    ' upper case.
                    Dim lineIdentifier As String = row(Belritix_LineIdentifier).ToString().Trim.ToUpper()

                    If (lineIdentifier = "S") Then 'Supplier Invoice Header
                        ' The previous document must be renumbered and its totals added to the
                        ' parent before the next S row replaces it.
                        If oCurrentInvoice IsNot Nothing Then
                            'before creating a new invoice update the current one
                            ValidateAndUpdate(oCurrentInvoice, row)
                        End If

                        ' A blank supplier code is rejected before the lookup so the error can
                        ' still report the document number, or "Unknown" when that is blank too.
                        If row.IsNull(Belritix_SSupplierCode) Then
                            Dim sDocumentNumber As String = "Unknown"
                            If Not row.IsNull(Belritix_SDocumentNo) Then sDocumentNumber = CStr(row(Belritix_SDocumentNo))
                            ThrowSuppInvoiceError(
                                row,
                                "Unknown",
                                sDocumentNumber,
                                String.Format("{0} Supplier Code is blank on source file!",
                                    Connect.Component.IntegratedSupplierSystemName, row(6), row(1)))
                        End If

                        oCurrentInvoice = CreateInvoiceCreditHeader(row)

                    ElseIf (lineIdentifier = "D") Then 'Supplier Invoice details
                        ' D rows that arrive before any S row are dropped without an error.
                        If oCurrentInvoice IsNot Nothing Then AppendInvoiceLineItem(oCurrentInvoice, row)

                    ElseIf lineIdentifier <> "T" Then  'Supplier Invoice trailer
                        Throw New Exception(String.Format(
                            "Invalid Line Identifier expected 'S', 'D' or 'T', found: {0}", lineIdentifier))
                    End If

                Catch owarn As SuppInvoiceMangerWarning
                    ' Warnings and supplier-invoice exceptions are recorded and the loop moves on
                    ' to the next row; any other exception reaches the outer handler and rolls
                    ' everything back.
                    _warnings.Add(owarn)
                Catch ex As SuppInvoiceMangerException
                    'add the error to the collection
                    AppendSuppInvoiceException(ex)
                Catch ex As Exception
                    Throw ex
                End Try
                ' Progress is rowIndex + 1 of rowCount, so the last row reports rowCount of
                ' rowCount.
                RaiseStepProcessEvent(oEventArgs, rowIndex + 1, rowCount)
            Next

            ' The final document has no following S row to close it, so it is finalized here.
            If oCurrentInvoice IsNot Nothing Then
                ValidateAndUpdate(oCurrentInvoice, row)
            End If
            RaiseStepEndEvent(oEventArgs)

            If HasErrors Then
                Connect.Component.DataServer.Rollback()
                Return False
            End If

            ' The parent is saved only after each document's totals were added to it in
            ' ValidateAndUpdate.
            _supplierInvoice.Update()
            Connect.Component.DataServer.Commit()
            Return True

        Catch ex As Exception
            Obtaza.Connect.Component.DataServer.Rollback()
            RaiseStepErrorEvent(oEventArgs, ex.Message)
            Throw ex
        End Try
    End Function

    'reads the header info , retrieve the Document info extends SupplierInovice Object 
    Private Sub GetHeaderInfo(ByVal row As DataRow)
        ' The header check ignores case and surrounding spaces, and runs before anything is parsed
        ' from the row.
        If row(Belritix_LineIdentifier).ToString.ToLower.Trim <> "h" Then Throw New Exception(String.Format("Invalid Line Identifier for line 1, expected 'H', found: {0}", row(Belritix_LineIdentifier).ToString()))
        ' The week number comes from the header document date, parsed the same way as every other
        ' date.
        Dim weekNumber As String = GetWeekNumber(ConvertDateTime(CType(row(Belritix_HDocumentDate), String)))

        'get the document type from the header
        If row(Belritix_HDocumentType).ToString.ToLower.Trim = "i" Then
            _documentType = FCDocumentTypeEnum.Invoice
        ElseIf row(Belritix_HDocumentType).ToString.ToLower.Trim = "c" Then
            _documentType = FCDocumentTypeEnum.CreditNote
        Else
            Throw New Exception(String.Format("Invalid Document Type: [{0}] (only C or I are expected!)", row(Belritix_HDocumentType).ToString()))
        End If
        _invoiceDate = ConvertDateTime(CType(row(Belritix_HDocumentDate), String))
        _invoiceNo = row(Belritix_HDocumentNumber).ToString.Trim

        ' Called last, so no invoice object is created when the header has a wrong identifier or
        ' document type.
        Me.CreateVALVIDORInvoiceObject(row(Belritix_HClientCode).ToString, weekNumber)
    End Sub

    Private Function CreateInvoiceCreditHeader(ByVal row As DataRow) As InvoiceCredit
        Try
            'validate the supplier.
            Dim oSuppliers As New Suppliers()
            ' The supplier must already exist; the FCSupplierCode of its first match becomes the
            ' document's supplier.
            If Not oSuppliers.LoadByVALVIDORSupplierCode(CType(row(Belritix_SSupplierCode), String)) Then
                Me.ThrowSuppInvoiceError(row, CType(row(Belritix_SSupplierCode), String), CType(row(Belritix_SDocumentNo), String),
                    String.Format("{0} Supplier Code: '{1}' [{2}] was not found in Connect database!",
                    Connect.Component.IntegratedSupplierSystemName, row(Belritix_SSupplierCode), row(Belritix_SSupplierName)))
            End If

            ' The document is added to the parent's Documents collection and saved here, before
            ' any of its lines.
            Dim oNew As InvoiceCredit = _supplierInvoice.Documents.AddNew()
            oNew.DocumentType = _documentType
            oNew.FCSupplierCode = oSuppliers(0).FCSupplierCode
            oNew.CompanyID = Connect.Component.ActiveCompanyId
            oNew.DocumentNumber = row(Belritix_SDocumentNo).ToString.Trim.ToUpper
            oNew.DocumentDate = Me.ConvertDateTime(CType(row(Belritix_SDocumentDate), String))
            oNew.DeliveryDocumentNumber = row(Belritix_SDeliveryNo).ToString.Trim.ToUpper
            oNew.DeliveryDocumentDate = Me.ConvertDateTime(CType(row(Belritix_SDeliveryDate), String))


            oNew.FCSupplierInvoiceID = _supplierInvoice.FCSupplierInvoiceID
            oNew.WeekNumber = _supplierInvoice.WeekNumber.ToUpper.Trim
            ' The totals start at zero and grow as each line is saved in AppendInvoiceLineItem.
            oNew.TotalNetValue = 0 'recalculate this value when line added
            oNew.TotalTaxValue = 0 'recalculate this value when line added
            oNew.TotalLineDiscountValue = 0
            oNew.DocumentDiscount = 0
            oNew.ReferencedInvoiceCreditID = 0
            oNew.ReconciledDocumentID = 0
            oNew.SageURN = 0
            oNew.Tag = 0D
            oNew.LoginName = Connect.Component.SecurityToken.Identity.Name
            oNew.Update()
            Return oNew
        Catch ex As Exception
            ' Any exception raised in the Try, including one from the earlier
            ' ThrowSuppInvoiceError call, is re-reported with its message against this row's
            ' supplier code and document number.
            Me.ThrowSuppInvoiceError(row, row(Belritix_SSupplierCode), row(Belritix_SDocumentNo), ex.Message)
            Return Nothing
        End Try
    End Function

    Private Sub AppendInvoiceLineItem(ByVal oInvoice As InvoiceCredit, ByVal row As DataRow)
        'convert the row to a datarow and add to the supp invoice via the line object.
        Try
            ' Passed to CreateStockItemObject and read after the line is saved to decide whether
            ' to record a new-source-item confirmation.
            Dim newSourceItem As Boolean = False
            'Create the Stock Item, If Necessary
            Dim oNewLine As InvoiceCreditLine = oInvoice.Lines.AddNew
            With oNewLine

                .FCInvoiceCreditID = oInvoice.FCInvoiceCreditID

                'Match Stock Item for this Data (if possible) 
                If row(Belritix_DBarcode).ToString.Trim.Contains("+") Then Throw New Exception(String.Format("Invalid Barcode: {0}", row(Belritix_DBarcode).ToString))
                ' Barcodes containing '+' are rejected before any stock lookup.
                If row(Belritix_RetailBarcode).ToString.Trim.Contains("+") Then Throw New Exception(String.Format("Invalid Barcode: {0}", row(Belritix_RetailBarcode).ToString))

                ' One leading zero is removed and written back into the row, so "0012" becomes
                ' "012" and the stored ItemBarcode gets the shortened value.
                If row(Belritix_DBarcode).ToString.Trim.StartsWith("0") Then row(Belritix_DBarcode) = row(Belritix_DBarcode).ToString().Substring(1)
                If row(Belritix_RetailBarcode).ToString.Trim.StartsWith("0") Then row(Belritix_RetailBarcode) = row(Belritix_RetailBarcode).ToString.Substring(1)
                Dim oStockItem As StockItem = CreateStockItemObject(row, CType(row(Belritix_DBarcode), String), CType(row(Belritix_RetailBarcode), String), CType(row(Belritix_DProductCode), String), CType(row(Belritix_DProductDescription), String), oInvoice.FCSupplierCode, oInvoice.DocumentNumber, newSourceItem)
                ' With no match the line keeps stock ID 0 and leaves its nominal fields unset.
                If oStockItem IsNot Nothing Then
                    .FCStockItemID = oStockItem.FCStockItemID
                    If oStockItem.NominalInfo IsNot Nothing Then .NominalCode = oStockItem.NominalInfo.NominalCode
                    If oStockItem.NominalInfo IsNot Nothing Then .CostCentre = oStockItem.NominalInfo.CostCentre
                    If oStockItem.NominalInfo IsNot Nothing Then .Department = oStockItem.NominalInfo.Department
                    If oStockItem.NominalInfo IsNot Nothing Then .NominalDescription = oStockItem.NominalInfo.NominalDescription
                Else
                    .FCStockItemID = 0
                End If

                .ItemCode = row(Belritix_DProductCode).ToString().Trim
                .ItemDescription = row(Belritix_DProductDescription).ToString.Trim
                .LineNumber = CType(row(Belritix_DLineNumber), Integer)
                .ItemBarcode = row(Belritix_DBarcode).ToString().Trim()
                .LineQuantity = CType(row(Belritix_DQuantity), Decimal)
                .CaseQuantity = CType(row(Belritix_DCaseQuantity), Decimal)
                .ItemUnitPrice = CType(row(Belritix_DUnitPrice), Decimal)
                .ItemUnitPrice = .ItemUnitPrice / 1000
                .TaxRate = CType(row(Belritix_DVATRate), Decimal)
                .TaxRate = .TaxRate / 100

                Dim lineValue As Decimal = Convert.ToDecimal(row(Belritix_DNetPrice))
                lineValue = lineValue / 100
                .LineNetValue = lineValue
                .LineDiscountValue = 0
                .LineDiscountPercent = 0
                ' For example, raw net 1000 gives 10.00, raw rate 2000 gives 20, and the tax is
                ' 10.00 × 0.20 = 2.00.
                .LineTaxValue = (.LineNetValue - .LineDiscountValue) * (.TaxRate / 100)
                .TaxCode = String.Empty
                Dim oTaxRates As New TaxRates
                ' A rate with no matching tax record leaves TaxCode empty and TaxName unset.
                If oTaxRates.LoadByRate(.TaxRate) Then
                    .TaxCode = oTaxRates(0).TaxCode
                    .TaxName = oTaxRates(0).IntegrationTaxName
                End If

                ' An invoice line must not be negative and a credit line must not be positive; a
                ' zero gross value passes both checks.
                If .LineGrossValue < 0 And oInvoice.DocumentType = FCDocumentTypeEnum.Invoice Then
                    Throw New Exception(String.Format("Calculated line gross value is negative for an Invoice, item code: {0}", oNewLine.ItemCode))
                End If
                If .LineGrossValue > 0 And oInvoice.DocumentType = FCDocumentTypeEnum.CreditNote Then
                    Throw New Exception(String.Format("Calculated line gross value is positive for a Credit note, item code: {0}", oNewLine.ItemCode))
                End If
                .LoginName = Connect.Component.SecurityToken.Identity.Name

                .Update()
                ' The document totals are added only after the line saves, so a line that fails
                ' leaves the totals unchanged.
                oInvoice.TotalNetValue += .LineNetValue
                oInvoice.TotalTaxValue += .LineTaxValue
                oInvoice.TotalLineDiscountValue += .LineDiscountValue

                If newSourceItem Then
                    ' Needs the saved line's FCInvoiceCreditLineID, which is why it runs after
                    ' Update.
                    Me.AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.SupplierInvoice, FCStockItemConfirmationActionEnum.NewSourceItem, oStockItem, String.Empty, String.Empty, .FCInvoiceCreditLineID)
                End If

            End With

        Catch ex As Exception
            ' Every failure becomes a supplier-invoice error, so PopulateCollection records it and
            ' continues with the next row.
            ThrowSuppInvoiceError(row, oInvoice.FCSupplierCode, oInvoice.DocumentNumber, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the document, reloads its lines and renumbers them 1..n in collection order, replacing
    ''' the file's line numbers, then adds its net, discount and tax totals to the parent; the row
    ''' argument is not read.
    ''' </summary>
    Private Sub ValidateAndUpdate(ByVal document As InvoiceCredit, ByVal row As DataRow)
        'update the document master record
        document.Update()
        document.RefreshLines()
        'refresh the line numbers.
        Dim iSequence As Integer = 1
        For Each oLine As InvoiceCreditLine In document.Lines
            oLine.LineNumber = iSequence
            oLine.Update()
            iSequence += 1
        Next
        _supplierInvoice.TotalNetValue += document.TotalNetValue
        _supplierInvoice.TotalAllowance += document.TotalDiscountValue
        _supplierInvoice.TotalTaxValue += document.TotalTaxValue
    End Sub

    ''' <summary>
    ''' Expects the text to start with six characters yymmdd and rebuilds it as "dd/mm/yy" for
    ''' Convert.ToDateTime, so the result depends on the current culture's date order; shorter input
    ''' throws, and the time part is dropped.
    ''' </summary>
    Private Function ConvertDateTime(ByVal value As String) As DateTime
        Return Convert.ToDateTime(String.Format("{0}/{1}/{2}", value.Substring(4, 2), value.Substring(2, 2), value.Substring(0, 2))).Date
    End Function

#End Region

End Class
