Imports System.Text
Imports Obtaza.Connect
Imports Obtaza.Connect.Franchise
Imports Obtaza.Connect.Franchise.Component
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms


''' <summary>
'''  Musgrave file import
''' </summary>
Public Class MusgravesImportManager
    Inherits SupplierInvoiceManagerBase

    ''' <summary>
    ''' Header and line records use different layouts, so several names share one field: F19 is the
    ''' supplier code on a header row but a deposit quantity on a line row, and F1 is the document
    ''' number on a header but the barcode on a line.
    ''' </summary>
    Private Const FIELD_KEY As String = "KEY"
    Private Const FIELD_LINE_TYPE As String = "F0"
    Private Const FIELD_H_CLIENT_CODE As String = "F12"
    Private Const FIELD_SUPPLIER_CODE As String = "F19"
    Private Const FIELD_SUPPLIER_NAME As String = "F19"
    Private Const FIELD_DOC_TYPE As String = "F27"
    Private Const FIELD_DOC_NUMBER As String = "F1"
    Private Const FIELD_DOC_DATE As String = "F21"
    Private Const FIELD_DELIVERY_NO As String = "F25"
    Private Const FIELD_ITEM_BARCODE As String = "F1"
    Private Const FIELD_ITEM_CODE As String = "F2"
    Private Const FIELD_ITEM_DESCR As String = "F3"
    Private Const FIELD_QUANTITY As String = "F6"
    Private Const FIELD_UNIT_PRICE As String = "F5"
    Private Const FIELD_LINE_NET As String = "F10"
    Private Const FIELD_TAX_RATE As String = "F8"
    Private Const FIELD_LINE_DRS_QTY As String = "F19"
    Private Const FIELD_LINE_DRS_PRICE As String = "F20"

    Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
        Get
            Return ImportTypeEnumX.SupplierInvoice
        End Get
    End Property

    Public Sub New(ediSupplier As EDISupplier)
        MyBase.New(ediSupplier)

        ' The column count comes from the supplier's EDI settings and is 0 when no COL_COUNT
        ' expression is set.
        Me._sourceFileColumnCount = ediSupplier.GetExpressionAsInt("COL_COUNT", 0)

    End Sub

    Protected Overrides Function PopulateCollection() As Boolean

        Dim args As StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")

        Try
            ' Every document, line and new stock item saved during this import shares this one
            ' transaction, so a rollback also discards stock items created on the way.
            DataServer.BeginTransaction()

            '-- Create an extra column in the DTS table to store the key value of the respective rows
            '-- Header rows and their respective line rows will have the same key value
            _dataSource.Columns.Add(FIELD_KEY)
            ' Rows are grouped by their position in the file: each H row starts a new key and the
            ' L rows after it inherit that key. For example, H,L,L,H,L gives keys 1,1,1,2,2. Rows
            ' before the first H get key 0 and never match a header.
            Dim key As Integer = 0
            For Each row As DataRow In _dataSource.Rows
                If row(FIELD_LINE_TYPE).ToString() = "H" Then
                    key += 1
                End If
                row(FIELD_KEY) = key
            Next

            '-- Get only the header lines
            Dim headerView As DataView = New DataView(_dataSource)
            headerView.RowFilter = "F0='H'"

            '-- Create VALVIDORInvoice objects and set them into _VALVIDOR_Invoice object
            CreateVALVIDORInvoiceObject(headerView(0).Row(FIELD_H_CLIENT_CODE), GetWeekNumber(_invoiceDate))

            '-- Loop through the Header lines of the text file
            For headerIndex As Integer = 0 To headerView.Count - 1
                Dim headerRow As DataRowView = headerView.Item(headerIndex)
                Try
                    Dim clientCode = CType(headerRow.Row(FIELD_H_CLIENT_CODE), String)

                    ' The client code is compared case-insensitively against both the main and the
                    ' alternative account number. A header matching neither is skipped without
                    ' being reported.
                    If (((ParameterInfo.ClientAccountNo.ToLower() <> clientCode.ToLower()) And _
                        (ParameterInfo.AlternativeClientAccountNo.ToLower() <> clientCode.ToLower()))) Then

                        Continue For    '-- This line is not for the current system
                    End If


                    Dim lineView As DataView = New DataView(_dataSource)
                    ' The key column was added without a type, so it holds strings and the filter
                    ' compares it as quoted text.
                    lineView.RowFilter = String.Format("F0='L' and Key='{0}'", headerRow.Row(FIELD_KEY))

                    Dim invoiceCredit As InvoiceCredit = CreateInvoiceCreditHeader(headerRow.Row)
                    ' Nothing assigned to a Decimal is 0, so the total starts at zero.
                    Dim drsTotalValue As Decimal = Nothing
                    
                    '-- Loop through the Line lines of the text file
                    For Each lineRow As DataRowView In lineView
                        '-- Write invoice line
                        AppendInvoiceLineItem(invoiceCredit, lineRow.Row)

                        '-- GET THE DATA FOR THE DRS DOCUMENT IF ANY
                        If (lineRow.Row.Table.Columns.Contains(FIELD_SUPPLIER_CODE)) Then
                            Dim drsQty As Decimal = ValueToDecimal(lineRow.Row(FIELD_QUANTITY))
                            Dim drsPrice As Decimal = ValueToDecimal(lineRow.Row(FIELD_SUPPLIER_CODE))
                            Dim drsRate As Decimal = ValueToDecimal(lineRow.Row(FIELD_LINE_DRS_PRICE))
                            ' Each line adds the product of three parsed values. For example, 6 ×
                            ' 0.15 × 1 adds 0.90, and a blank field adds nothing because it parses
                            ' as 0.
                            drsTotalValue = drsTotalValue + drsQty * drsPrice * drsRate
                        End If
                    Next

                    '-- Create the DRS invoice credit object if we have any DRS line
                    If ((lineView.Count > 0) And (drsTotalValue <> 0)) Then
                        ' One deposit line is added per document, carrying the summed value. The
                        ' first line row supplies its remaining data.
                        AddDRSDocumentLine(invoiceCredit, lineView.Item(0).Row, drsTotalValue, invoiceCredit.DocumentNumber)
                    End If
                    '-- END DRS
                    invoiceCredit.RecalculateTotals()
                    invoiceCredit.Update() '-- save the document

                    '-- Sum all documents into the supplier invoice for easier invoice/document reconcilliation later
                    _supplierInvoice.TotalNetValue += invoiceCredit.TotalNetValue
                    _supplierInvoice.TotalTaxValue += invoiceCredit.TotalTaxValue

                Catch siE As SuppInvoiceMangerWarning
                    ' A duplicate document is only a warning, so it is left out while the rest of
                    ' the file can still be committed.
                    _warnings.Add(siE)
                Catch siex As SuppInvoiceMangerException
                    ' Other failures are recorded and the loop moves on to the next header, so one
                    ' file can report many bad documents. The commit decision comes after the
                    ' loop.
                    AppendSuppInvoiceException(siex)
                Catch ex As Exception
                    AppendSuppInvoiceException(New SuppInvoiceMangerException(headerRow.Row.Table.Rows.IndexOf(headerRow.Row), _
                        headerRow.Row(FIELD_SUPPLIER_CODE), _
                        headerRow.Row(FIELD_DOC_NUMBER), _
                        ex))
                End Try

                ' Progress counts every header row, including those skipped for another client.
                RaiseStepProcessEvent(args, headerIndex + 1, headerView.Count)

            Next

            RaiseStepEndEvent(args)

            If _supplierInvoice.Documents.Count = 0 Then
                DataServer.Rollback()
                AddDTSException(New DTSException("FILE", System.IO.Path.GetFileName(_sourceFileName), New Exception("No documents were imported from this file!")))
            End If

            ' The import is all-or-nothing: one recorded error rolls back every document in the
            ' file.
            If Not HasErrors Then
                _supplierInvoice.Update()
                DataServer.Commit()
            Else
                DataServer.Rollback()
            End If

            PopulateCollection = Not HasErrors

        Catch ex As Exception

            ' Any error outside the per-document handling undoes the whole batch before it is
            ' rethrown.
            DataServer.Rollback()

            RaiseStepErrorEvent(args, ex.Message)

            Throw ex
        End Try

    End Function

    Private Function ConvertDate(sDate As String) As Date
        Try
            ' The date uses fixed positions: characters 0-1 are the day, 3-4 the month and 6-9 the
            ' year. The separator characters are never checked. A short or non-numeric string is
            ' rethrown with the input text in the message.
            Dim iDay As Integer = Convert.ToInt32(sDate.Substring(0, 2))
            Dim iMonth As Integer = Convert.ToInt32(sDate.Substring(3, 2))
            Dim iYear As Integer = Convert.ToInt32(sDate.Substring(6, 4))

            Return New Date(iYear, iMonth, iDay)
        Catch ex As Exception
            Throw New Exception(String.Format("Cannot convert string [{0}] to date, error: {1}", sDate, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Creates a InvoiceCredit object and makes necessary validations
    ''' </summary>
    ''' <param name="row">DataRow with the data</param>
    ''' <returns>A new created InvoiceCredit object</returns>
    Private Function CreateInvoiceCreditHeader(ByVal row As DataRow) As InvoiceCredit

        Dim supplier As Supplier = Nothing
        Dim suppliers As New Suppliers
        If Not suppliers.LoadByVALVIDORSupplierCode(row(FIELD_SUPPLIER_CODE)) Then
            '-- throw an exception
            ThrowSuppInvoiceError(row, row(FIELD_SUPPLIER_CODE), row(FIELD_DOC_NUMBER), String.Format("{0} Supplier Code: '{1}' [{2}] was not found in Connect database!", Component.IntegratedSupplierSystemName, row(FIELD_SUPPLIER_CODE), row(FIELD_SUPPLIER_CODE)))
        End If
        ' The first supplier loaded for this code is used.
        supplier = suppliers.Item(0)

        Dim invoiceCredits As New InvoiceCredits
        '-- check if the document number already exist (its a duplciate)
        If Not invoiceCredits.IsDocumentNumberUnique(row(FIELD_DOC_NUMBER).ToString()) Then

            '-- throw document warning
            Throw New SuppInvoiceMangerWarning(row.Table.Rows.IndexOf(row) + 1, _
                                                    supplier.FCSupplierCode, _
                                                    row(FIELD_DOC_NUMBER).ToString(), _
                                                    "Document was already imported")

        End If

        Try

            '-- Create a InvoiceCredit
            Dim invoiceCredit As InvoiceCredit = _supplierInvoice.Documents.AddNew()

            With invoiceCredit

                .FCSupplierInvoiceID = _supplierInvoice.FCSupplierInvoiceID
                ' Only type "380" becomes an invoice; any other value is imported as a credit.
                .DocumentType = CType(IIf(row(FIELD_DOC_TYPE) = "380", FCDocumentTypeEnum.Invoice, FCDocumentTypeEnum.Credit), FCDocumentTypeEnum)
                .FCSupplierCode = supplier.FCSupplierCode
                .CompanyID = ActiveCompanyId
                .DocumentNumber = row(FIELD_DOC_NUMBER).ToString().Trim().ToUpper()
                .DocumentDate = ConvertDate(row(FIELD_DOC_DATE)).Date
                .WeekNumber = GetWeekNumber(.DocumentDate)

                If String.IsNullOrEmpty(row(FIELD_DELIVERY_NO)) Then
                    ' When the delivery number is blank, the document number is used in its place.
                    .DeliveryDocumentNumber = row(FIELD_DOC_NUMBER).ToString().Trim().ToUpper()
                Else
                    .DeliveryDocumentNumber = row(FIELD_DELIVERY_NO).ToString().Trim().ToUpper()
                End If

                .DeliveryDocumentDate = .DocumentDate
                ' This overrides the earlier assignment: a negative supplier invoice ID, meaning
                ' not yet saved, is stored as 0.
                .FCSupplierInvoiceID = IIf(_supplierInvoice.FCSupplierInvoiceID < 0, 0, _supplierInvoice.FCSupplierInvoiceID)
                .TotalNetValue = 0
                .TotalTaxValue = 0
                .TotalLineDiscountValue = 0
                .DocumentDiscount = 0

                .LoginName = SecurityToken.Identity.Name
                .ReferencedInvoiceCreditID = 0
                .ReconciledDocumentID = 0
                .SageURN = 0
                .SysNotes = System.IO.Path.GetFileName(_sourceFileName)

                ' The header is saved before any lines so its FCInvoiceCreditID exists when lines
                ' reference it.
                .Update()

            End With

            '-- Return a new InvoiceCredit object
            CreateInvoiceCreditHeader = invoiceCredit


        Catch ex As Exception
            '-- throw an exception
            ThrowSuppInvoiceError(row, supplier.FCSupplierCode, row(FIELD_DOC_NUMBER), ex.Message)
            CreateInvoiceCreditHeader = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Loops thru the DataRow of invoice lines and appends it to the InvoiceCredit
    ''' object
    ''' </summary>
    ''' <param name="oInvoice">The invoiceCredit object to be appended</param>
    ''' <param name="row">DataRow with the data to be inserted</param>
    Private Sub AppendInvoiceLineItem(ByVal oInvoice As InvoiceCredit, ByVal row As DataRow)

        Try
            Dim invLine As InvoiceCreditLine = oInvoice.Lines.AddNew()

            invLine.FCInvoiceCreditID = oInvoice.FCInvoiceCreditID

            Dim stockItem As StockItem = GetStockItem(oInvoice.FCSupplierCode, row)
            invLine.FCStockItemID = stockItem.FCStockItemID
            invLine.ItemBarcode = row(FIELD_ITEM_BARCODE)
            ' The count is read after AddNew, so line numbers start at 1.
            invLine.LineNumber = oInvoice.Lines.Count
            invLine.ItemCode = row(FIELD_ITEM_CODE)
            invLine.ItemDescription = row(FIELD_ITEM_DESCR)
            ' Quantities are treated as single units, never cases.
            invLine.CaseQuantity = 1
            invLine.LineQuantity = ValueToDecimal(row(FIELD_QUANTITY))
            invLine.ItemUnitPrice = ValueToDecimal(row(FIELD_UNIT_PRICE))
            invLine.LineNetValue = ValueToDecimal(row(FIELD_LINE_NET))
            invLine.TaxRate = ValueToDecimal(row(FIELD_TAX_RATE))
            ' Tax is worked out from net and rate, not read from the file: 10.00 at 23 gives 2.30.
            ' Math.Round defaults to banker's rounding, so 0.125 becomes 0.12.
            invLine.LineTaxValue = Math.Round(invLine.LineNetValue * invLine.TaxRate / 100, 2)
            invLine.Update()

        Catch ex As Exception
            '-- throw an exception
            ThrowSuppInvoiceError(row, oInvoice.FCSupplierCode, oInvoice.DocumentNumber, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Helper function for retreiving the StockItem object
    ''' It searches the Stock Item in the following order
    ''' 1. Tries to find stock item by barcode with suup code
    ''' 2. Tries to find stock item by item code with suup code
    ''' 3. Tries to find stock item by supplier item code with suup code
    ''' 4. Tries to find stock item by barcode without suup code
    ''' 5. Tries to find stock item by item code without suup code
    ''' 6. Tries to find stock item by supplier item code without suup code
    ''' 7. If noting found than tries to Add a new Stock item
    ''' </summary>
    ''' <param name="supplierCode">Supplier Code</param>
    ''' <param name="row">Datarow</param>
    ''' <returns>StockItem object</returns>
    Private Function GetStockItem(ByVal supplierCode As String, ByVal row As DataRow) As StockItem

        ' Matches for this supplier are tried before any supplier's items, and a new item is
        ' created only after all six lookups fail. The item code is checked against both ItemCode
        ' and SupplierItemCode.
        Dim stockItem As StockItem = FindStockItem(row(FIELD_ITEM_BARCODE), supplierCode) '-- find by barcode and supp code
        If stockItem Is Nothing Then
            stockItem = FindStockItemByCode(row(FIELD_ITEM_CODE), supplierCode) '-- find by item code and supp code
        End If
        If stockItem Is Nothing Then
            stockItem = FindStockItemBySupplierCode(row(FIELD_ITEM_CODE), supplierCode) '-- find by sup item code and supp code
        End If

        If stockItem Is Nothing Then
            stockItem = FindStockItem(row(FIELD_ITEM_BARCODE)) '-- find by barcode
        End If

        If stockItem Is Nothing Then
            stockItem = FindStockItemByCode(row(FIELD_ITEM_CODE)) '-- find by item code
        End If

        If stockItem Is Nothing Then
            stockItem = FindStockItemBySupplierCode(row(FIELD_ITEM_CODE)) '-- find by sup item code
        End If

        If stockItem Is Nothing Then
            stockItem = AddStockItem(row(FIELD_ITEM_BARCODE), _
                                     row(FIELD_ITEM_CODE), _
                                     row(FIELD_ITEM_DESCR), _
                                     supplierCode)
        End If

        Return stockItem
    End Function

    Private Function FindStockItem(ByVal itemBarCode As String, Optional ByVal supplierCode As String = "")

        Dim sSql As New StringBuilder
        sSql.AppendLine("select    *")
        sSql.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
        sSql.AppendLine(String.Format("where     {0} = {1}", "CompanyID", ActiveCompany.CompanyID))
        sSql.AppendLine(String.Format("and       {0} = '{1}'", "BarCode", SqlText(itemBarCode)))
        ' An empty supplier code drops this filter; that is how the supplier-independent lookups
        ' work.
        If (Not String.IsNullOrEmpty(supplierCode)) Then
            sSql.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", SqlText(supplierCode)))
        End If

        Dim stockItems As New StockItems()
        ' When several items match, the first one loaded is used. The query has no ORDER BY, so
        ' which one is not fixed.
        If (stockItems.LoadBySQL(sSql.ToString())) Then
            Return stockItems.Item(0)
        End If

        Return Nothing
    End Function

    Private Function FindStockItemByCode(ByVal itemCode As String, Optional ByVal supplierCode As String = "")

        Dim sSql As New StringBuilder
        sSql.AppendLine("select    *")
        sSql.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
        sSql.AppendLine(String.Format("where     {0} = {1}", "CompanyID", ActiveCompany.CompanyID))
        sSql.AppendLine(String.Format("and       {0} = '{1}'", "ItemCode", SqlText(itemCode)))
        If (Not String.IsNullOrEmpty(supplierCode)) Then
            sSql.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", SqlText(supplierCode)))
        End If

        Dim stockItems As New StockItems()
        If (stockItems.LoadBySQL(sSql.ToString())) Then
            Return stockItems.Item(0)
        End If

        Return Nothing
    End Function


    Private Function FindStockItemBySupplierCode(ByVal itemCode As String, Optional ByVal supplierCode As String = "")

        Dim sSql As New StringBuilder
        sSql.AppendLine("select    *")
        sSql.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
        sSql.AppendLine(String.Format("where     {0} = {1}", "CompanyID", ActiveCompany.CompanyID))
        sSql.AppendLine(String.Format("and       {0} = '{1}'", "SupplierItemCode", SqlText(itemCode)))
        If (Not String.IsNullOrEmpty(supplierCode)) Then
            sSql.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", SqlText(supplierCode)))
        End If

        Dim stockItems As New StockItems()
        If (stockItems.LoadBySQL(sSql.ToString())) Then
            Return stockItems.Item(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Single quotes are doubled so the value stays inside its SQL string literal. Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function


    Private Function AddStockItem(ByVal barCode As String, ByVal itemCode As String, ByVal itemDescription As String, ByVal supplierCode As String)
        '-- Create new stock item with the given paramaters

        Dim newStockItem As StockItem = New StockItems().AddNew()

        newStockItem.CompanyID = ActiveCompany.CompanyID
        newStockItem.Source = FCStockItemSourceEnum.Foodmarket_Shrinkwrap
        newStockItem.FCSupplierCode = supplierCode
        newStockItem.BarCode = barCode
        ' The file's item code is stored as SupplierItemCode, so the supplier item code lookup
        ' finds this item on later imports.
        newStockItem.SupplierItemCode = itemCode
        newStockItem.SupplierItemDescription = itemDescription
        newStockItem.FCNominalAccountID = 0
        newStockItem.Update()

        '-- Register the new item in the confirmation table
        AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.DTS, _
                                        FCStockItemConfirmationActionEnum.CreatedByFMDTS, _
                                        newStockItem, _
                                        String.Empty, _
                                        String.Empty, _
                                        0)

        Return newStockItem
    End Function

    ''' <summary>
    ''' Null, blank or unparseable values become 0 instead of failing, so a bad quantity or price
    ''' silently gives a zero line. Parsing uses the current culture.
    ''' </summary>
    Protected Function ValueToDecimal(ByVal val As Object) As Decimal
        Dim d As Decimal = 0D
        Dim s As Object = String.Empty

        If Not (val Is Nothing) Then
            s = val.ToString()
        End If

        Decimal.TryParse(s, d)

        ValueToDecimal = d
    End Function

End Class
