' Imports a supplier invoice file and turns it into a supplier invoice with its documents, stock
' items, errors and warnings. ImportFile runs InitializeImport, LoadFile and the derived class's
' PopulateCollection in that order, wrapping them in the base class's process and step events.
' Each step relies on state left by the one before: the file name, then the rows in _dataSource,
' then the invoice in _supplierInvoice. During PopulateCollection the derived class calls the
' protected helpers here to create the invoice header, resolve or create stock items, add deposit
' return lines, record per-document errors and warnings, copy custom fields and reconcile header
' totals. MelrirelFileLineParsers separately loads the non-empty lines of a text file as a list of
' line parsers.
Imports Obtaza.Connect
Imports Obtaza.Connect.Franchise
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Component
Imports Obtaza.Connect.DTS
Imports Obtaza.Windows.Forms
Imports System.Text
Imports System.IO

''' <summary>
''' Derived classes implement PopulateCollection. They must also set _sourceFileColumnCount before
''' LoadFile runs, because the base class never assigns it.
''' </summary>
Public MustInherit Class SupplierInvoiceManagerBase
    Inherits ManagerBase
    ''' <summary>
    ''' Barcode of the deposit return item. Items with this barcode keep their leading zeros, and
    ''' they are created even when AllowStockItemFromSupplier is off.
    ''' </summary>
    Public Const DRS_BARCODE As String = "DRS0000000000"
    ''' <summary>
    ''' Column count handed to CSVFileReader in LoadFile.
    ''' </summary>
    Protected _sourceFileColumnCount As Integer

    ''' <summary>
    ''' Rows read by LoadFile. PopulateCollection works from these.
    ''' </summary>
    Protected _dataSource As DataTable
    Protected _sourceFileName As String
    Protected _invoiceNo As String
    Protected _invoiceDate As Date
    ''' <summary>
    ''' Stays Nothing until CreateVALVIDORInvoiceObject runs. InitializeImport clears it for each
    ''' import.
    ''' </summary>
    Protected _supplierInvoice As SupplierInvoice
#Region "Properties"
    ''' <summary>
    ''' Supplier given to the constructor. Its FCEDISupplierCode is stamped on every invoice header
    ''' created here.
    ''' </summary>
    Private _ediSupplier As EDISupplier
    ''' <summary>
    ''' Created on the first ImportCustomFields call, then shared by the header and line overloads
    ''' for the rest of the manager's life.
    ''' </summary>
    Private _customFieldManager As DTSCustomFieldManager

#End Region

#Region "Properties"
    Public ReadOnly Property SourceFileName() As String
        Get
            Return _sourceFileName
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

    Public ReadOnly Property InvoiceNumber() As String
        Get
            Return _invoiceNo
        End Get
    End Property

    Public ReadOnly Property InvoiceDate() As Date
        Get
            Return _invoiceDate
        End Get
    End Property
    Public ReadOnly Property SupplierInvoice() As SupplierInvoice
        Get
            Return _supplierInvoice
        End Get
    End Property
#End Region

#Region "Methods"

    Protected MustOverride Function PopulateCollection() As Boolean

    ''' <summary>
    ''' Returns True once all three steps succeed, even if row errors were collected, so callers
    ''' should check HasErrors as well. Any exception is reported on the outer step and rethrown as
    ''' a new exception. The Finally block raises the process end event in every case.
    ''' </summary>
    Public Function ImportFile(ByVal fileName As String, ByVal invoiceNo As String, ByVal invoiceDate As Date) As Boolean

        ' Starts as Nothing so the Catch block can pass it along even when the failure comes
        ' before the outer step has started.
        Dim stepArgs As StepStartEventArgs = Nothing
        Try
            MyBase.RaiseProcessStartEvent()

            _invoiceNo = invoiceNo
            _invoiceDate = invoiceDate

            ' Resets the base class step counter before the outer step is raised, so each import
            ' numbers its steps from the same starting point.
            _currentStep = -1
            stepArgs = MyBase.RaiseStepStartEvent(String.Format("{0} Invoice File Import Started...", Obtaza.Connect.Component.IntegratedSupplierSystemName))

            ' Calls RefreshVMESHops on the active company before the file is read.
            Obtaza.Connect.Franchise.Component.ActiveCompany.RefreshVMESHops()

            ' The order is required: InitializeImport sets _sourceFileName for LoadFile, and
            ' LoadFile fills _dataSource for PopulateCollection. The base versions of the first
            ' two throw rather than return False, so these False branches come from overrides or
            ' from PopulateCollection.
            If Not InitializeImport(fileName) Then
                MyBase.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If
            If Not LoadFile() Then
                MyBase.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If
            If Not PopulateCollection() Then
                MyBase.RaiseStepErrorEvent(stepArgs, "Import process failed!")
                Return False
            End If

            ' Warnings do not fail the import. The outer step closes as a warning with the count,
            ' for example "3 Warnings" when three were collected.
            If MyBase.HasWarnings Then
                MyBase.RaiseStepWarningEvent(stepArgs, String.Format("{0} Warnings", MyBase.Warnings.Count))
            Else
                MyBase.RaiseStepEndEvent(stepArgs)
            End If


            'IF FC_PARTNERTYPE =  IS VALRENO ONLY or VALBETRO
            If (Obtaza.Connect.Franchise.Component.ActiveCompany.FCPartnerType = RALNONOFranchisePartners.Valreno Or Obtaza.Connect.Franchise.Component.ActiveCompany.FCPartnerType = RALNONOFranchisePartners.Valbetro) AndAlso Not HasErrors Then
                ' The file is archived only for the Valreno and Valbetro partner types, and only
                ' when no errors were recorded. For other partner types the file stays where it
                ' is.
                MoveFileToArchive(_sourceFileName)
            End If

            Return True
        Catch ex As Exception
            MyBase.RaiseStepErrorEvent(stepArgs, ex.Message)
            ' Only the message text of the original exception is carried into the new one, after
            ' two line breaks.
            Throw New Exception(String.Format("Unexpected error occurred while importing Source file!{0}{0}{1}", vbCrLf, ex.Message))
        Finally
            MyBase.RaiseProcessEndEvent()
        End Try

    End Function

    ''' <summary>
    ''' Clears per-import state. When the Export compile constant is 1, it also rejects a file whose
    ''' name has already been imported.
    ''' </summary>
    Protected Overridable Function InitializeImport(ByVal fileName As String) As Boolean
        Dim stepStart As StepStartEventArgs = Nothing
        Try
            stepStart = Me.RaiseStepStartEvent("Initializing Import")

            _sourceFileName = fileName
            ' Errors, warnings and the supplier invoice are reset for each import, so a reused
            ' manager does not carry over results from an earlier file.
            MyBase._errors = New DTSExceptionCollection
            MyBase._warnings = New DTSWarningCollection
            _supplierInvoice = Nothing

#If Export = 1 Then
            ' The check uses the bare file name, so a file with the same name in a different
            ' folder is also rejected. This matches the bare name stored in SourceFileName on the
            ' invoice header.
            If (New SupplierInvoices).IsFileAlreadyImported(Path.GetFileName(fileName)) Then
                Throw New Exception("A file with the same name was already imported!")
            End If
#End If
            Me.RaiseStepEndEvent(stepStart)
            Return True
        Catch ex As Exception
            Me.RaiseStepErrorEvent(stepStart, ex.Message)
            ' Rethrown after the step error event. ImportFile's Catch then raises its own step
            ' error and wraps the message again.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Chooses the CSV layout by partner type. Zalreno and Valreno differ from Evrero and Obnonor
    ''' only in the first Boolean passed to ReadFile. Any partner type not listed throws.
    ''' </summary>
    Protected Overridable Function LoadFile() As Boolean
        Dim oStepArgs As StepStartEventArgs = RaiseStepStartEvent(String.Format("Loading {0} Source file", Obtaza.Connect.Component.IntegratedSupplierSystemName))
        Try
            Dim oFileReader As New CSVFileReader(_sourceFileColumnCount)

            Select Case Obtaza.Connect.Component.ActiveCompany.FCPartnerType
                Case RALNONOFranchisePartners.Zalreno, RALNONOFranchisePartners.Valreno
                    _dataSource = oFileReader.ReadFile(_sourceFileName, True, False, False)
                Case RALNONOFranchisePartners.Evrero, RALNONOFranchisePartners.Obnonor
                    _dataSource = oFileReader.ReadFile(_sourceFileName, False, False, False)
                Case RALNONOFranchisePartners.Valbetro
                Case Else
                    Throw New Exception("Partner Type not set, cannot define source file layout!")
            End Select

            ' An empty file stops the import here, so PopulateCollection never receives zero rows.
            If _dataSource.Rows.Count = 0 Then
                Throw New Exception("File is empty!")
            End If

            RaiseStepEndEvent(oStepArgs)

            Return True
        Catch ex As Exception
            RaiseStepErrorEvent(oStepArgs, ex.Message)
            Throw ex

        End Try
    End Function

#Region "Supplier Invoice Routines"
    ''' <summary>
    ''' Create a new Supplier Invoice if it has not been created yet
    ''' </summary>
    ''' <param name="clientCode"></param>
    ''' <param name="weekNumber"></param>
    ''' <remarks></remarks>
    Protected Sub CreateVALVIDORInvoiceObject(ByVal clientCode As String, ByVal weekNumber As String)
        ' This overload saves the new header to the database at once.
        CreateVALVIDORInvoiceObject(clientCode, weekNumber, False)
    End Sub

    ''' <summary>
    ''' Only the first call in an import creates the header. Later calls return early and ignore
    ''' their clientCode and weekNumber. With doNotSave the header exists only in memory.
    ''' </summary>
    Protected Sub CreateVALVIDORInvoiceObject(ByVal clientCode As String, ByVal weekNumber As String, ByVal doNotSave As Boolean)

        Try

            If Not _supplierInvoice Is Nothing Then Exit Sub

            ' The client code matches if it equals either ClientAccountNo or
            ' AlternativeClientAccountNo, ignoring case. The error message shows only the primary
            ' account number.
            If Obtaza.Connect.Franchise.Component.ParameterInfo.ClientAccountNo.ToLower <> clientCode.ToLower And Obtaza.Connect.Franchise.Component.ParameterInfo.AlternativeClientAccountNo.ToLower <> clientCode.ToLower Then
                Throw New Exception(String.Format("Client code in file: '{0}' do not match with current company client code: {1}!", clientCode, Obtaza.Connect.Franchise.Component.ParameterInfo.ClientAccountNo))
            End If

            _supplierInvoice = New SupplierInvoices().AddNew()
            With _supplierInvoice
                .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                ' The invoice number is trimmed and the time part of the date is dropped. For
                ' example, " 1234 " dated at 14:30 is stored as "1234" at midnight.
                .DocumentNumber = _invoiceNo.Trim
                .DocumentDate = _invoiceDate.Date
                .ImportedBy = Obtaza.Connect.Component.SecurityToken.Identity.Name
                .ImportedDate = Date.Now.Date
                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
                .SourceFileName = Path.GetFileName(_sourceFileName)
                .WeekNumber = weekNumber
                .FCEDISupplierCode = _ediSupplier.FCEDISupplierCode

                If doNotSave Then
                    ' set the primary key value to a dummy value so that it's not considered a new record on the
                    ' first call to .Update but will not have invoice lines loaded by virtue of there being no
                    ' record in the database with this primary key value.
                    .FCSupplierInvoiceID = -99
                Else

                    .Update()

                End If

            End With

        Catch oEx As AvValidationException

            ' Builds one message line per broken rule in the form "FieldName: message", under a
            ' heading line and a blank line.
            Dim sb As StringBuilder = New StringBuilder
            sb.AppendLine("Failed to create FCSupplierInvoice record for the following broken rule(s):")
            sb.AppendLine()

            For Each oDataEx As AvDataException In oEx.ExceptionList
                sb.AppendLine(String.Format("{0}: {1}", oDataEx.DataField.FieldName, oDataEx.Message))
            Next

            Throw New Exception(sb.ToString)

        Catch ex As Exception
            ' Catches every other failure, including the client code mismatch thrown above, and
            ' prefixes its message. The exception thrown from the validation Catch block is not
            ' caught again here.
            Throw New Exception(String.Format("Failed to create FCSupplierInvoice record for the following error occurred:{0}{0}{1}", vbCrLf, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Get the related invoice credit based on a supplier transaction number
    ''' </summary>
    ''' <param name="referencedDocumentNumber"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Function GetReferencedInvoiceCreditID(ByVal referencedDocumentNumber As String) As Object
        ' Column and table names are fixed text. Only the company and document number go in as
        ' parameters.
        Dim sql As New StringBuilder

        sql.AppendLine(String.Format("select    {0}", "FCInvoiceCreditID"))
        sql.AppendLine(String.Format("from      {0}", "[FCInvoiceCredit]"))
        sql.AppendLine(String.Format("where     {0} = @CompanyID", "CompanyID"))
        sql.AppendLine(String.Format("and       {0} = @DocumentNumber", "DocumentNumber"))

        Dim command = Component.PrepareTextCommand(sql.ToString)
        Dim companyParameter = command.CreateParameter()
        companyParameter.ParameterName = "@CompanyID"
        companyParameter.Value = Component.ActiveCompanyId
        command.Parameters.Add(companyParameter)
        Dim documentNumberParameter = command.CreateParameter()
        documentNumberParameter.ParameterName = "@DocumentNumber"
        ' Nothing is treated as an empty string, and the value is trimmed and upper-cased before
        ' matching. For example, " inv12 " is looked up as "INV12".
        documentNumberParameter.Value = If(referencedDocumentNumber, String.Empty).Trim.ToUpper
        command.Parameters.Add(documentNumberParameter)

        Dim id = command.ExecuteScalar
        ' Returns 0L when no row matches or the value is NULL. Otherwise it returns the ID as
        ' Int64, boxed as Object.
        Return If(id Is Nothing OrElse IsDBNull(id), 0L, System.Convert.ToInt64(id))
    End Function

    ''' <summary>
    ''' The reported row number is the row's 1-based position in its table, so the third row is
    ''' reported as 3.
    ''' </summary>
    Protected Sub ThrowSuppInvoiceError(ByVal row As DataRow, ByVal supplierCode As String, ByVal documentNumber As String, ByVal errorMessage As String)
        Throw New SuppInvoiceMangerException(row.Table.Rows.IndexOf(row) + 1, supplierCode, documentNumber, errorMessage)
    End Sub

    Protected Sub AppendSuppInvoiceWarning(ByVal row As DataRow, ByVal supplierCode As String, ByVal documentNumber As String, ByVal warningMessage As String)
        ' Warnings are merged per supplier code and document number. The first row number
        ' reported is kept, and a message equal to the stored one is not added twice. Other
        ' kinds of warning in the list are passed over.
        For Each warn As SuppInvoiceMangerWarning In MyBase._warnings.OfType(Of SuppInvoiceMangerWarning)()
            ' Only the incoming codes are trimmed. Stored codes are compared as they were saved.
            If warn.SupplierCode = supplierCode.Trim And warn.DocumentNumber = documentNumber.Trim Then
                If warn.Message <> warningMessage Then
                    warn.AppendMessage(warningMessage)
                End If
                Exit Sub
            End If
        Next
        ' With no matching entry, a new warning is added with the row's 1-based position.
        MyBase._warnings.Add(New SuppInvoiceMangerWarning(row.Table.Rows.IndexOf(row) + 1, supplierCode, documentNumber, warningMessage))
    End Sub

    Protected Sub AppendSuppInvoiceException(ByVal row As DataRow, ByVal supplierCode As String, ByVal documentNumber As String, ByVal errorMessage As String)
        Me.AppendSuppInvoiceException(New SuppInvoiceMangerException(row.Table.Rows.IndexOf(row) + 1, supplierCode, documentNumber, errorMessage))
    End Sub

    ''' <summary>
    ''' Uses the same merge rule as warnings: one entry per supplier code and document number, with
    ''' a differing message appended and an identical one dropped. Unlike the warning variant, no
    ''' trimming is done here.
    ''' </summary>
    Protected Sub AppendSuppInvoiceException(ByVal ex As SuppInvoiceMangerException)
        For Each err As SuppInvoiceMangerException In MyBase._errors
            If err.SupplierCode = ex.SupplierCode And err.DocumentNumber = ex.DocumentNumber Then
                If err.Message <> ex.Message Then
                    err.AppendMessage(ex.Message)
                End If
                Exit Sub
            End If
        Next
        MyBase._errors.Add(ex)
    End Sub

    ''' <summary>
    ''' Passes the call to the component's GetWeekNumber and returns the result as Object.
    ''' </summary>
    Protected Function GetWeekNumber(ByVal dateValue As Date) As Object
        Return Obtaza.Connect.Franchise.Component.GetWeekNumber(dateValue)
    End Function

    ''' <summary>
    ''' Resolves or creates the deposit return item, using "DRS" as both its product code and
    ''' supplier code.
    ''' </summary>
    Protected Function GetDRSStockItem(ByVal row As DataRow, ByVal transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        Return CreateStockItemObject(row, DRS_BARCODE, String.Empty, "DRS", "Deposit Return Scheme", "DRS", transactionNumber, appendConfirmationNewItem)
    End Function

    ''' <summary>
    ''' Adds one tax-free line for the document's deposit total. For example, totalDrs 1.20 gives
    ''' quantity 1, case quantity 1, unit price 1.20, net 1.20 and tax 0. A zero total adds no line.
    ''' </summary>
    Protected Sub AddDRSDocumentLine(ByVal document As InvoiceCredit, ByVal row As DataRow, ByVal totalDrs As Decimal, ByVal transactionNumber As String)
        If totalDrs = 0 Then Exit Sub

        Dim oLine As InvoiceCreditLine = document.Lines.AddNew

        oLine.FCInvoiceCreditID = document.FCInvoiceCreditID

        ' True is passed as a literal to the ByRef flag, so whether the item was newly created is
        ' not reported back to this method's caller.
        Dim oStockItem As StockItem = GetDRSStockItem(row, transactionNumber, True)
        oLine.FCStockItemID = oStockItem.FCStockItemID

        If Not oStockItem.NominalInfo Is Nothing Then
            oLine.NominalCode = oStockItem.NominalInfo.NominalCode
            oLine.CostCentre = oStockItem.NominalInfo.CostCentre
            oLine.Department = oStockItem.NominalInfo.Department
            oLine.NominalDescription = oStockItem.NominalInfo.NominalDescription
        End If

        oLine.ItemCode = oStockItem.ItemCode
        oLine.ItemDescription = oStockItem.ItemDescription
        oLine.LineNumber = document.Lines.Count
        oLine.ItemBarcode = oStockItem.BarCode
        oLine.UnitIdentifier = FCDocumentLineUnitIdentifier.CasesAndUnits
        oLine.LineQuantity = 1
        oLine.CaseQuantity = 1
        oLine.ItemUnitPrice = totalDrs
        oLine.TaxRate = 0
        oLine.LineNetValue = totalDrs
        oLine.LineDiscountValue = 0
        oLine.LineDiscountPercent = 0
        oLine.LineTaxValue = 0

        oLine.TaxCode = String.Empty
        Dim oTaxRates As TaxRates = New TaxRates
        ' Uses the first tax rate found at 0 percent. If none exists, TaxCode stays empty and
        ' TaxName is not set.
        If oTaxRates.LoadByRate(0) Then
            oLine.TaxCode = oTaxRates.Item(0).TaxCode
            oLine.TaxName = oTaxRates.Item(0).IntegrationTaxName
        End If

        oLine.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name

        oLine.Update()

    End Sub

#End Region

#Region "Stock Item Routines"

    ''' <summary>
    ''' Finds the stock item by barcodes, product code and supplier code, and creates it if it is
    ''' missing. It then stores the latest non-empty supplier code and description and saves the
    ''' item. It returns Nothing after adding a warning when there is nothing to match on or
    ''' creation is not allowed. Unexpected failures are rethrown as a row error through
    ''' ThrowSuppInvoiceError.
    ''' </summary>
    Protected Function CreateStockItemObject(ByVal row As DataRow, ByVal supplierBarCode As String, supplierBarCode2 As String, ByVal supplierProductCode As String, ByVal supplierProductDescription As String, ByVal supplierCode As String, ByVal transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        Try
            ' The DRS item comes through with a barcode, 'DRS0000000000', that has leading 0s - in all other cases, the code
            ' should remove leading 0s from stock item codes.
            If supplierBarCode <> DRS_BARCODE Then
                supplierBarCode = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode))
                supplierBarCode2 = Obtaza.Connect.DTS.Component.DropLeadingZeroes(Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2))
            End If

            ' If both barcodes and the product code are empty, the row cannot be matched or
            ' created, so it is skipped with a warning instead of failing the document.
            If String.IsNullOrEmpty(supplierBarCode.Trim) And String.IsNullOrEmpty(supplierBarCode2.Trim) And String.IsNullOrEmpty(supplierProductCode) Then
                AppendSuppInvoiceWarning(row, supplierCode, transactionNumber, String.Format("Line: {0} - Item: {1} cannot be added because the Supplier Item Code and both bar codes are empty!", (row.Table.Rows.IndexOf(row) + 1).ToString, supplierProductDescription))
                Return Nothing
            End If

            ' The lookup is limited to items sourced from the supplier.
            Dim oStockItem As StockItem = FindStockItem(FCStockItemSourceEnum.Supplier, supplierBarCode.Trim, supplierBarCode2.Trim, supplierProductCode.Trim, supplierCode.Trim)

            If oStockItem Is Nothing Then
                oStockItem = AddStockItem(row, supplierBarCode, supplierBarCode2, supplierProductCode, supplierProductDescription, supplierCode, transactionNumber, appendConfirmationNewItem)
            End If

            ' An existing item is overwritten with the file's supplier code and description every
            ' time it appears. Empty values leave the stored ones untouched.
            If Not oStockItem Is Nothing Then
                If Not String.IsNullOrEmpty(supplierProductCode) Then
                    oStockItem.SupplierItemCode = supplierProductCode
                End If
                If Not String.IsNullOrEmpty(supplierProductDescription) Then
                    oStockItem.SupplierItemDescription = supplierProductDescription
                End If

                oStockItem.Update()
            End If
            Return oStockItem

        Catch ex As Exception
            ThrowSuppInvoiceError(row, supplierCode, transactionNumber, String.Format("Unexpected error while creating item:{0}{0}{1}", vbCrLf, ex.Message))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Creating items is gated by AllowStockItemFromSupplier, except for the deposit return
    ''' barcode, which is always allowed. On creation the ByRef flag is set to True so the caller
    ''' can report the new item.
    ''' </summary>
    Private Function AddStockItem(ByVal row As DataRow, ByVal supplierBarCode As String, ByVal supplierBarCode2 As String, ByVal supplierProductCode As String, ByVal supplierProductDescription As String, ByVal supplierCode As String, ByVal transactionNumber As String, ByRef appendConfirmationNewItem As Boolean) As StockItem
        If Obtaza.Connect.Franchise.Component.ParameterInfo.AllowStockItemFromSupplier Or supplierBarCode = DRS_BARCODE Then

            ' Barcodes are cleaned again here. The leading zeros were already dropped by
            ' CreateStockItemObject.
            If supplierBarCode <> DRS_BARCODE Then
                supplierBarCode = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode)
                supplierBarCode2 = Obtaza.Connect.DTS.Component.ClearBarCode(supplierBarCode2)
            End If

            If String.IsNullOrEmpty(supplierBarCode) And String.IsNullOrEmpty(supplierBarCode2) And String.IsNullOrEmpty(supplierProductCode) Then
                AppendSuppInvoiceWarning(row, supplierCode, transactionNumber, String.Format("Line: {0} - Item: {1} cannot be added because the Supplier Item Code, BarCode 1 and 2 are all empty!", (row.Table.Rows.IndexOf(row) + 1).ToString, supplierProductDescription))
                Return Nothing
            End If

            Dim oSuppliers As New Suppliers
            ' When a supplier is found by this code, its FCSupplierCode is stored instead.
            ' Otherwise the code from the file is kept.
            If oSuppliers.LoadByVALVIDORSupplierCode(supplierCode) Then
                supplierCode = oSuppliers.Item(0).FCSupplierCode
            End If

            Dim oStockItem As StockItem = New StockItems().AddNew

            ' Only the deposit return item gets its item code and description set here.
            If supplierBarCode = DRS_BARCODE Then
                oStockItem.ItemCode = supplierProductCode
                oStockItem.ItemDescription = supplierProductDescription
            End If

            With oStockItem
                .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
                .SupplierItemCode = supplierProductCode
                .SupplierItemDescription = supplierProductDescription.Trim
                .SourceID = FCStockItemSourceEnum.Supplier
                .FCSupplierCode = supplierCode
                .FCNominalAccountID = 0

                ' Barcode 1 is preferred. If it is empty, barcode 2 is stored with the
                ' SupplierProductCode type. For example, "" and "501234" give BarCode "501234"
                ' with type SupplierProductCode.
                If Not String.IsNullOrEmpty(supplierBarCode) Then
                    .BarCode = supplierBarCode
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierBarCode
                Else
                    .BarCode = supplierBarCode2
                    .BarCodeTypeID = FCStockItemBarCodeType.SupplierProductCode
                End If

                .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
                .Update()
            End With

            appendConfirmationNewItem = True

            Return oStockItem

        Else

            ' Reached when the item was not found and the settings do not allow new items from the
            ' supplier. The row is warned about and no item is returned.
            AppendSuppInvoiceWarning(row, supplierCode, transactionNumber, String.Format("Line: {0} - Item: [{1} / {2}] could not be found and settings do not allow to acquire data from Wholesaler.", (row.Table.Rows.IndexOf(row) + 1).ToString, supplierProductCode, supplierProductDescription))
            Return Nothing

        End If

    End Function
#End Region

    ''' <summary>
    ''' A supplier is required, because every invoice header created later copies its code.
    ''' </summary>
    Public Sub New(ByVal supplier As EDISupplier)
        If supplier Is Nothing Then
            Throw New Exception("EDI Supplier cannot be null!")
        Else
            _ediSupplier = supplier
        End If
    End Sub


    Public ReadOnly Property EDISupplier As EDISupplier
        Get
            Return _ediSupplier
        End Get
    End Property

    Protected Sub ValidateTotals()
        ' Requires CreateVALVIDORInvoiceObject to have set _supplierInvoice first. Every
        ' document and line under it is checked.
        For Each oInvoiceCredit As InvoiceCredit In _supplierInvoice.Documents
            Dim linesNetTotal As Decimal = 0
            Dim linesTaxTotal As Decimal = 0
            Dim linesDiscountTotal As Decimal = 0

            For Each oLine As InvoiceCreditLine In oInvoiceCredit.Lines
                ' Each line value is rounded to two places before it is added. Decimal Math.Round
                ' rounds halves to even, so 1.005 becomes 1.00 and 1.015 becomes 1.02.
                linesNetTotal += Math.Round(oLine.LineNetValue, 2)
                linesTaxTotal += Math.Round(oLine.LineTaxValue, 2)
                linesDiscountTotal += Math.Round(oLine.LineDiscountValue, 2)
            Next

            ' If the active company's partner is Valreno and the tax value of the document is 0 then the document header
            ' tax total should be derived from the sum of the tax values from the lines.
            If Obtaza.Connect.Franchise.Component.ActiveCompany.FCPartnerType = RALNONOFranchisePartners.Valreno AndAlso oInvoiceCredit.TotalTaxValue = 0 Then
                oInvoiceCredit.TotalTaxValue = linesTaxTotal
            End If

            ' Net, tax and discount differences are summed with their signs, so they can cancel
            ' out. A net difference of +0.60 with a tax difference of -0.60 gives 0, and the
            ' header is left alone.
            Dim totalDifference As Decimal = oInvoiceCredit.TotalNetValue - linesNetTotal
            totalDifference = totalDifference + (oInvoiceCredit.TotalTaxValue - linesTaxTotal)
            totalDifference = totalDifference + (oInvoiceCredit.TotalLineDiscountValue - linesDiscountTotal)

            If oInvoiceCredit.TotalNetValue <> linesNetTotal Or oInvoiceCredit.TotalTaxValue <> linesTaxTotal Or oInvoiceCredit.TotalLineDiscountValue <> linesDiscountTotal Then
                If Convert.ToDouble(Math.Abs(totalDifference)) >= 0.5 Then
                    Dim warningMessage As String = "Totals Mismatch - DOCUMENT HEDAER VALUES HAVE BEEN FIXED ON IMPORT (see details below){0}   Header Net: {1} - Lines Net: {2}{0}   Header Tax: {3} - Lines Tax: {4}{0}   Header Disc: {5} - Lines Disc: {6}"
                    warningMessage = String.Format(warningMessage, vbCrLf, oInvoiceCredit.TotalNetValue, linesNetTotal, oInvoiceCredit.TotalTaxValue, linesTaxTotal, oInvoiceCredit.TotalLineDiscountValue, linesDiscountTotal)
                    ' A plain DTSWarning is added here rather than going through
                    ' AppendSuppInvoiceWarning, so each fixed document gets its own entry without
                    ' merging.
                    _warnings.Add(New DTSWarning(oInvoiceCredit.FCSupplierCode, oInvoiceCredit.DocumentNumber, warningMessage))

                    ' The header is overwritten with the line totals and saved.
                    oInvoiceCredit.TotalNetValue = linesNetTotal
                    oInvoiceCredit.TotalTaxValue = linesTaxTotal
                    oInvoiceCredit.TotalLineDiscountValue = linesDiscountTotal

                    oInvoiceCredit.Update()
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Copies each configured line custom field from the data column of the same name, then inserts
    ''' the record keyed by the line's FCInvoiceCreditLineID. A configured field with no matching
    ''' column makes the DataRow indexer throw, and the exception propagates.
    ''' </summary>
    Protected Sub ImportCustomFields(ByVal oLine As InvoiceCreditLine, ByVal data As DataRow)
        Try
            If _customFieldManager Is Nothing Then
                _customFieldManager = New DTSCustomFieldManager()
            End If

            For Each field As DTSCustomField In _customFieldManager.LineFields
                field.Value = data(field.Name)
            Next
            _customFieldManager.LineFields.InsertRecord(oLine.FCInvoiceCreditLineID)

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Header counterpart of the line overload. It reads HeaderFields and keys the record by the
    ''' document's FCInvoiceCreditID.
    ''' </summary>
    Protected Sub ImportCustomFields(ByVal oInvoice As InvoiceCredit, ByVal data As DataRow)
        Try
            If _customFieldManager Is Nothing Then
                _customFieldManager = New DTSCustomFieldManager()
            End If

            For Each field As DTSCustomField In _customFieldManager.HeaderFields
                field.Value = data(field.Name)
            Next
            _customFieldManager.HeaderFields.InsertRecord(oInvoice.FCInvoiceCreditID)

        Catch ex As Exception
            Throw
        End Try
    End Sub


#End Region

End Class

''' <summary>
''' Reads the whole file at once and adds one parser per line. Empty lines are skipped, but
''' whitespace-only lines are kept: the lines "A", "" and " " give two parsers.
''' </summary>
Public Class MelrirelFileLineParsers
    Inherits List(Of MelrirelFileLineParser)
    Public Sub New(ByVal fileName As String)
        Dim sLines() As String = File.ReadAllLines(fileName)
        For Each sLine As String In sLines
            If Not String.IsNullOrEmpty(sLine) Then
                Me.Add(New MelrirelFileLineParser(sLine))
            End If
        Next
    End Sub
End Class
