' Imports a fixed-column warehouse file into one supplier invoice inside a single database
' transaction. Rows are read in order: an H row creates and saves an invoice or credit document, D
' rows add stock-linked lines to the most recent document, and a T row saves that document,
' renumbers its lines and adds its totals to the supplier invoice. Per-row warnings and
' supplier-invoice exceptions are collected so that the loop keeps going. Any other exception
' rolls back and rethrows. If any errors were collected, everything is rolled back. Otherwise the
' supplier invoice is saved and committed.
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Collections.ObjectModel


''' <summary>
''' This specific importer is used for importing a specific file for Belritix management company
''' </summary>
Public Class BelritixWarehouseImportManager
    Inherits SupplierInvoiceManagerBase
    'header columns
    Public Const Belritix_LineIdentifier As Integer = 0
    ''' <summary>
    ''' Zero-based column positions; column 0, the line identifier, is read on every row, and the
    ''' header and detail positions overlap because a row's identifier decides which set applies.
    ''' </summary>
    Public Const Belritix_HClientCode As Integer = 1
    Public Const Belritix_HDeliveryDate As Integer = 3
    Public Const Belritix_HDeliveryNumber As Integer = 4
    Public Const Belritix_HDocumentNumber As Integer = 6
    Public Const Belritix_HDocumentDate As Integer = 7
    Public Const Belritix_HDocumentType As Integer = 8


    'detail columns
    Public Const Belritix_DLineNumber As Integer = 1
    ''' <summary>
    ''' The quantity (10) sits after the case quantity (6) in the file, so the declaration order
    ''' here is not column order.
    ''' </summary>
    Public Const Belritix_DProductCode As Integer = 2
    Public Const Belritix_RetailBarcode As Integer = 3
    Public Const Belritix_DProductDescription As Integer = 4
    Public Const Belritix_DQuantity As Integer = 10
    Public Const Belritix_DCaseQuantity As Integer = 6
    Public Const Belritix_DUnitPrice As Integer = 11
    Public Const Belritix_DNetPrice As Integer = 12
    Public Const Belritix_DVATRate As Integer = 13
    Public Const Belritix_DBarcode As Integer = 17


    ''' <summary>
    ''' Copied from the parameters after validation at the start of PopulateCollection, then used as
    ''' the supplier code on every header and in every stock item lookup.
    ''' </summary>
    Private _warehouseSupplierCode As String

    Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
        Get
            'specify the default value as supplier invoice here
            Return ManagerBase.ImportTypeEnumX.SupplierInvoice
        End Get
    End Property

    Public Sub New(ByVal ediSupplier As EDISupplier)
        MyBase.New(ediSupplier)
        ' The expected number of columns per source row; the highest index read here is 17 (detail
        ' barcode).
        _sourceFileColumnCount = 19
    End Sub

    Protected Overrides Function PopulateCollection() As Boolean
        Dim stepEventArgs As Obtaza.Windows.Forms.StepStartEventArgs = Nothing

        stepEventArgs = Me.RaiseStepStartEvent("Populating Document Collection")
        Try
            ' The transaction opens before validation, so a missing or unknown warehouse supplier
            ' is also handled by the outer Catch, which rolls back.
            Component.DataServer.BeginTransaction()
            'validate that the warehouse supplier code has been set up
            ValidateWarehouseSupplier()
            ' This is read only after ValidateWarehouseSupplier has passed, so it is non-empty and
            ' matches a supplier record.
            _warehouseSupplierCode = Component.ParameterInfo.WarehouseSupplierCode
            Dim document As InvoiceCredit = Nothing
            Dim rowCount As Integer = _dataSource.Rows.Count
            Dim currentRow As DataRow = Nothing
            For rowIndex As Integer = 0 To rowCount - 1
                Try
                    currentRow = _dataSource.Rows(rowIndex)
                    'just set the company right at the start of the file processing
                    If rowIndex = 0 Then
                        ' This runs only on the first row, whatever its type, and reads column 1
                        ' as the client code; on a detail row that column would be the line
                        ' number.
                        CreateVALVIDORInvoiceObject(currentRow.Item(Belritix_HClientCode).ToString, GetWeekNumber(_invoiceDate))
                    End If

                    ' The identifier is trimmed and upper-cased, so " h" is accepted as a header.
                    Select Case currentRow.Item(Belritix_LineIdentifier).ToString.Trim.ToUpper
                        Case "H"
                            document = CreateInvoiceCreditHeader(currentRow)
                        Case "D"
                            ' Detail and trailer rows attach to the document from the last
                            ' successful H row.
                            If document Is Nothing Then Throw New Exception("File format error: Detail line encountered before header line!")
                            AppendInvoiceLineItem(document, currentRow)
                        Case "T"
                            If document Is Nothing Then Throw New Exception("File format error: Trailer line encountered before header line!")
                            ValidateAndUpdate(document, currentRow)
                        Case Else
                            ' Any other identifier, including a blank one, is a plain Exception,
                            ' so it ends the whole import through the outer Catch rather than
                            ' being collected.
                            Throw New Exception(String.Format("Invalid Line Identifier expected 'S', 'D' or 'T', found: {0}", currentRow.Item(Belritix_LineIdentifier).ToString.Trim.ToUpper))
                    End Select
                Catch siWarning As SuppInvoiceMangerWarning
                    ' The warning is recorded and processing moves on to the next row.
                    _warnings.Add(siWarning)
                Catch siException As SuppInvoiceMangerException
                    ' The error is recorded and the loop continues, so every bad row is reported
                    ' in one pass; HasErrors then forces a rollback.
                    AppendSuppInvoiceException(siException)
                Catch excp As Exception
                    ' Anything else goes to the outer Catch, which rolls back and raises a step
                    ' error.
                    Throw excp
                End Try
                ' Progress is reported as rows done out of the total, e.g. 3 of 40 after the third
                ' row.
                Me.RaiseStepProcessEvent(stepEventArgs, rowIndex + 1, rowCount)
            Next
            Me.RaiseStepEndEvent(stepEventArgs)

            'check if there are any errors before submitting any confirmations and committing the object
            If Me.HasErrors Then
                Component.DataServer.Rollback()
                Return False
            End If

            ' This saves the totals accumulated by ValidateAndUpdate before the commit.
            _supplierInvoice.Update()
            Component.DataServer.Commit()
            Return True
        Catch ex As Exception
            Component.DataServer.Rollback()
            Me.RaiseStepErrorEvent(stepEventArgs, ex.Message)
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds and saves one document from a header row. Column 8 must be "I" or "C" in either case.
    ''' All totals start at zero and are added to by AppendInvoiceLineItem.
    ''' </summary>
    Private Function CreateInvoiceCreditHeader(ByVal row As DataRow) As InvoiceCredit
        Try
            Dim retVal As InvoiceCredit = _supplierInvoice.Documents.AddNew()
            With retVal
                If row.Item(Belritix_HDocumentType).ToString.ToLower.Trim = "i" Then
                    .DocumentType = FCDocumentTypeEnum.Invoice
                ElseIf row.Item(Belritix_HDocumentType).ToString.ToLower.Trim = "c" Then
                    .DocumentType = FCDocumentTypeEnum.Credit
                Else
                    Throw New Exception(String.Format("Invalid Document Type: [{0}] (only C or I are expected!)", row.Item(Belritix_HDocumentType).ToString))
                End If
                .FCSupplierCode = _warehouseSupplierCode
                .CompanyID = Component.ActiveCompanyId
                .DocumentNumber = row.Item(Belritix_HDocumentNumber).ToString.Trim.ToUpper
                ' The dates go through ConvertDateTime, so each one is expected as six characters.
                .DocumentDate = ConvertDateTime(row.Item(Belritix_HDocumentDate))

                .DeliveryDocumentNumber = row.Item(Belritix_HDeliveryNumber).ToString.Trim.ToUpper
                .DeliveryDocumentDate = ConvertDateTime(row.Item(Belritix_HDeliveryDate))
                .FCSupplierInvoiceID = _supplierInvoice.FCSupplierInvoiceID
                ' The week number comes from the document's own date, not from the invoice date
                ' used on the first row.
                .WeekNumber = GetWeekNumber(.DocumentDate)
                .TotalNetValue = 0.0
                .TotalTaxValue = 0.0
                .TotalLineDiscountValue = 0.0
                .DocumentDiscount = 0.0
                .ReferencedInvoiceCreditID = 0
                .ReconciledDocumentID = 0
                .SageURN = 0
                .Tag = 0D
                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
                ' It is saved here so that FCInvoiceCreditID exists before any detail line
                ' references it.
                .Update()
            End With
            Return retVal
        Catch ex As Exception
            ' Any failure is rethrown through ThrowSuppInvoiceError with the row and document
            ' number.
            ThrowSuppInvoiceError(row, _warehouseSupplierCode, CStr(row.Item(Belritix_HDocumentNumber)), ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one detail line to the document, links or creates its stock item, derives the price,
    ''' tax and tax code, checks the sign against the document type, adds to the document totals and
    ''' queues a confirmation when a stock item was newly created.
    ''' </summary>
    Private Sub AppendInvoiceLineItem(ByVal oInvoice As InvoiceCredit, ByVal row As DataRow)
        Try
            Dim newItemCreated As Boolean = False

            With oInvoice.Lines.AddNew()
                .FCInvoiceCreditID = oInvoice.FCInvoiceCreditID

                'reject barcodes in scientific notation
                If row(Belritix_DBarcode).ToString.Trim.Contains("+") Then
                    Throw New Exception(String.Format("Invalid Barcode: {0}", row(Belritix_DBarcode).ToString))
                End If

                If row(Belritix_RetailBarcode).ToString.Trim.Contains("+") Then
                    Throw New Exception(String.Format("Invalid Barcode: {0}", row(Belritix_RetailBarcode).ToString))
                End If

                ' Only one leading zero is removed, and it is written back into the row, so the
                ' stock lookup and ItemBarcode see the shortened value. For example,
                ' "05012345678900" becomes "5012345678900", and "005..." becomes "05...".
                If row(Belritix_DBarcode).ToString.Trim.StartsWith("0") = True Then
                    row(Belritix_DBarcode) = row(Belritix_DBarcode).ToString.Substring(1)
                End If

                If row(Belritix_RetailBarcode).ToString.Trim.StartsWith("0") = True Then
                    row(Belritix_RetailBarcode) = row(Belritix_RetailBarcode).ToString.Substring(1)
                End If

                ' newItemCreated is read after this call to decide whether a confirmation is
                ' needed.
                Dim stockItem As StockItem = CreateStockItemObject(row, row(Belritix_DBarcode), row(Belritix_RetailBarcode), row(Belritix_DProductCode), row(Belritix_DProductDescription), _warehouseSupplierCode, oInvoice.DocumentNumber, newItemCreated)

                If Not stockItem Is Nothing Then
                    .FCStockItemID = stockItem.FCStockItemID

                    If Not stockItem.NominalInfo Is Nothing Then
                        .NominalCode = stockItem.NominalInfo.NominalCode
                        .CostCentre = stockItem.NominalInfo.CostCentre
                        .Department = stockItem.NominalInfo.Department
                        .NominalDescription = stockItem.NominalInfo.NominalDescription
                    End If
                Else
                    ' Without a stock item the line is still saved, with ID 0 and no nominal
                    ' details.
                    .FCStockItemID = 0
                End If

                .ItemCode = row(Belritix_DProductCode).ToString.Trim
                .ItemDescription = row(Belritix_DProductDescription).ToString.Trim
                .LineNumber = CInt(row(Belritix_DLineNumber))
                .ItemBarcode = row(Belritix_DBarcode).ToString.Trim
                .LineQuantity = CDec(row(Belritix_DQuantity))
                .CaseQuantity = CDec(row(Belritix_DCaseQuantity))
                .ItemUnitPrice = CDec(row(Belritix_DUnitPrice))
                ' The file holds unit prices scaled by 1000, e.g. 12500 becomes 12.5.
                .ItemUnitPrice /= 1000
                .TaxRate = CDec(row(Belritix_DVATRate))
                ' The file holds the rate scaled by 100, e.g. 2000 becomes 20, which is a
                ' percentage.
                .TaxRate /= 100

                Dim lineNetValue As Decimal = Convert.ToDecimal(row(Belritix_DNetPrice))
                ' The file holds net value in hundredths, e.g. 1234 becomes 12.34.
                lineNetValue = lineNetValue / 100

                .LineNetValue = lineNetValue
                .LineDiscountValue = 0
                .LineDiscountPercent = 0
                ' The rate is a percentage, so it is divided by 100 again: 12.34 at 20 gives a tax
                ' of 2.468.
                .LineTaxValue = ((.LineNetValue - .LineDiscountValue) * (.TaxRate / 100))

                .TaxCode = String.Empty
                Dim taxRateList As New TaxRates
                ' The percentage rate is looked up and the first match is used; with no match the
                ' tax code stays empty and the tax name is not set.
                If taxRateList.LoadByRate(.TaxRate) Then
                    .TaxCode = taxRateList(0).TaxCode
                    .TaxName = taxRateList(0).IntegrationTaxName
                End If

                ' The gross value is read back from the line after net and tax are set. An invoice
                ' line must not be negative and a credit line must not be positive; zero passes
                ' both checks.
                If (.LineGrossValue < 0 And oInvoice.DocumentType = Connect.Database.FCDocumentTypeEnum.Invoice) Then
                    Throw New Exception(String.Format("Calculated line gross value is negative for an Invoice, item code: {0}", .ItemCode))
                ElseIf (.LineGrossValue > 0 And oInvoice.DocumentType = Connect.Database.FCDocumentTypeEnum.Credit) Then
                    Throw New Exception(String.Format("Calculated line gross value is positive for a Credit note, item code: {0}", .ItemCode))
                End If

                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
                .Update()

                ' These totals build up on the in-memory document and are saved only when its
                ' trailer row calls ValidateAndUpdate.
                oInvoice.TotalNetValue += .LineNetValue
                oInvoice.TotalTaxValue += .LineTaxValue
                oInvoice.TotalLineDiscountValue += .LineDiscountValue

                'determine if we need to send out a confirmation on this item
                If newItemCreated Then
                    ' The line ID used here exists because the line was saved above.
                    Me.AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.SupplierInvoice, FCStockItemConfirmationActionEnum.PurchaseOrder, stockItem, String.Empty, String.Empty, .FCInvoiceCreditLineID)
                End If
            End With
        Catch ex As Exception
            ' The error is rethrown with this document's supplier and number, so
            ' PopulateCollection collects it per row.
            ThrowSuppInvoiceError(row, oInvoice.FCSupplierCode, oInvoice.DocumentNumber, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a trailer row, whose columns are not read. It saves the accumulated document totals,
    ''' reloads the lines and renumbers them 1 to n in collection order, replacing the file's line
    ''' numbers. It then adds the document's net, discount and tax totals to the supplier invoice.
    ''' </summary>
    Private Sub ValidateAndUpdate(ByVal document As InvoiceCredit, ByVal row As DataRow)
        With document
            .Update()
            .RefreshLines()
            Dim lineNumber As Integer = 1
            For Each lineItem As InvoiceCreditLine In .Lines
                lineItem.LineNumber = lineNumber
                lineItem.Update()
                lineNumber += 1
            Next

            With _supplierInvoice
                .TotalNetValue += document.TotalNetValue
                .TotalAllowance += document.TotalDiscountValue
                .TotalTaxValue += document.TotalTaxValue
            End With
        End With
    End Sub

    ''' <summary>
    ''' Rearranges a six-character value into pairs: "240315" becomes "15/03/24". That string is
    ''' parsed with Convert.ToDateTime under the current culture, so day and month order depends on
    ''' that culture. A shorter value makes Substring throw.
    ''' </summary>
    Private Function ConvertDateTime(ByVal value As String) As Date

        Return Convert.ToDateTime(String.Format("{0}/{1}/{2}", value.Substring(4, 2), value.Substring(2, 2), value.Substring(0, 2))).Date

    End Function

    Private Sub ValidateWarehouseSupplier()
        ' Both checks throw plain exceptions inside PopulateCollection's Try, so the import stops
        ' and rolls back before any row is read.
        If String.IsNullOrEmpty(Component.ParameterInfo.WarehouseSupplierCode) Then
            Throw New Exception("Warehouse supplier code has not been specified on Parameters, please open your Shop Setting and specify a valid Warehouse supplier code!")
        End If

        ' The code must also match an existing supplier record.
        If Not New Suppliers().LoadByFCSupplierCode(Component.ParameterInfo.WarehouseSupplierCode) Then
            Throw New Exception("The Warehouse supplier code specified on Parameters is not valid, please open your Shop Setting and specify a valid Warehouse supplier code!")
        End If
    End Sub

End Class
