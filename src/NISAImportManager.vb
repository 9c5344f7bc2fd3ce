' Imports one supplier's comma-separated invoice file and turns it into invoice and credit
' documents under a single supplier-invoice batch. LoadFile reads the file into _dataSource,
' renames its columns F0, F1 and so on, and, when the first line has 20 columns, inserts an "H"
' row before each run of rows for the same shop, document type and document number.
' PopulateCollection then walks the "H" rows, builds one document per header with
' CreateInvoiceCreditHeader, and adds each matching "D" row through AppendInvoiceLineItem. Each
' line resolves or creates its stock item and nominal account. Each document is saved in its own
' database transaction, so a failing document is rolled back without stopping the others.
Imports System.IO
Imports System.Text

Imports Obtaza.Common.Constants
Imports Obtaza.Connect.Core
Imports Obtaza.Connect.Core.Component
Imports Obtaza.Connect.DTS
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Windows.Forms

Public Class NISAImportManager
	Inherits SupplierInvoiceManagerBase

#Region " Declarations "

	''' <summary>
	''' Zero-based column positions in each row, used both as DataRow indexes and, through the
	''' F-prefixed names, in RowFilter text. Document date and delivery date share column 5, and
	''' barcode and VME code share column 7.
	''' </summary>
	Private FIELD_NISA_CODE As Integer = 0
	Private FIELD_DOC_TYPE As Integer = 1
	Private FIELD_LINE_TYPE As Integer = 2
	Private FIELD_SHOP_CODE As Integer = 3
	Private FIELD_DOC_NUMBER As Integer = 4
	Private FIELD_DOC_DATE As Integer = 5
	Private FIELD_DELIVERY_DATE As Integer = 5
	Private FIELD_DELIVERY_NO As Integer = 6
	Private FIELD_ITEM_VMECODE As Integer = 7
	Private FIELD_ITEM_BARCODE As Integer = 7
	Private FIELD_ITEM_CODE As Integer = 8
	Private FIELD_ITEM_DESCR As Integer = 9
	Private FIELD_QUANTITY As Integer = 10
	Private FIELD_CASE_SIZE As Integer = 11
	Private FIELD_UNIT_PRICE As Integer = 12
	Private FIELD_TAX_CODE As Integer = 13
	Private FIELD_TAX_RATE As Integer = 14
	Private FIELD_LINE_NET_DISC As Integer = 15
	Private FIELD_LINE_GROSS_DISC As Integer = 16
	Private FIELD_LINE_NET As Integer = 17
	Private FIELD_LINE_TAX As Integer = 18
	Private FIELD_LINE_GROSS As Integer = 19
	Private FIELD_DEPARTMENT As Integer = 20
	Private FIELD_SUB_DEPARTMENT As Integer = 21

#End Region

#Region "Constructor"

	Public Sub New(ediSupplier As EDISupplier)
		MyBase.New(ediSupplier)

		'set file layout properties 
		_sourceFileColumnCount = 0
	End Sub


#End Region

	''' <summary>
	''' Tells the base manager to treat this import as a supplier invoice.
	''' </summary>
	Public Overrides ReadOnly Property ImportType() As ManagerBase.ImportTypeEnumX
		Get
			Return ImportTypeEnumX.SupplierInvoice
		End Get
	End Property

	Protected Overrides Function LoadFile() As Boolean
		Dim e As StepStartEventArgs = RaiseStepStartEvent(String.Format("Loading {0} Source file", Connect.Component.IntegratedSupplierSystemName))

		Try
			'if the first line in the file has 20 columns then there are column names in it
			Dim lines() As String = IO.File.ReadAllLines(_sourceFileName)
			' A file with a single line is rejected as well as an empty one.
			If lines.Length < 2 Then
				Throw New Exception("File is empty!")
			End If

			Dim containsHeader As Boolean = False

			If lines(0).Split(","c).Length = 20 Then
				containsHeader = True
			End If

			'create text reader and read the data source
			Dim reader As New CSVFileReader(_sourceFileColumnCount)
			_dataSource = reader.ReadFile(_sourceFileName, , , containsHeader)
			If _dataSource.Rows.Count = 0 Then
				Throw New Exception("File is empty!")
			End If

			'renumber datasource columns (F0, F1, ...)
			For Each dc As DataColumn In _dataSource.Columns
				' The F names are what the "F2='H'" and "F2='D'" filters in PopulateCollection
				' depend on.
				dc.ColumnName = String.Format("F{0}", _dataSource.Columns.IndexOf(dc))
			Next

			If containsHeader Then
				'change all header lines to just a single line.. we add this here because nisa just issue us a list of item lines with the heading line
				'		getting replicated on each line. That means we cant filter on "H" lines to spot the header rows and split the files into new invoices.
				Dim currentHeaderIdentifier As String = String.Empty

				' Consecutive rows with the same shop code, document type and document number
				' form one run. A copy of the first row of each run, with "H" in its line type,
				' goes in before it as the run's header. For keys A, A, B, A, rows 1, 3 and 4
				' get one.
				For Each dr As DataRow In _dataSource.Select()
					' Concatenating the three values without a separator means two different key
					' sets can join into the same text and be treated as one run.
					Dim refHeader As String = $"{dr(Me.FIELD_SHOP_CODE)}{dr(Me.FIELD_DOC_TYPE)}{dr(Me.FIELD_DOC_NUMBER)}"

					If currentHeaderIdentifier = refHeader Then Continue For

					currentHeaderIdentifier = refHeader
					Dim headerRow As DataRow = _dataSource.NewRow()
					headerRow.ItemArray = dr.ItemArray
					headerRow(Me.FIELD_LINE_TYPE) = "H"
					' Select() returns an array, so rows inserted here do not disturb the loop.
					' Inserting at dr's current index puts the copy directly above dr and moves dr
					' down one place.
					_dataSource.Rows.InsertAt(headerRow, _dataSource.Rows.IndexOf(dr))
				Next
			End If
			RaiseStepEndEvent(e)
			Return True
		Catch ex As Exception
			RaiseStepErrorEvent(e, ex.Message)
			' The error is reported to the step listeners first and then passed on, so the caller
			' still sees the failure.
			Throw ex
		End Try
	End Function

	Protected Overrides Function PopulateCollection() As Boolean
		Dim e As StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")

		Try
			' Creates the batch header that every document's totals are added to below.
			CreateVALVIDORInvoiceObject(ParameterInfo.ClientAccountNo, GetWeekNumber(_invoiceDate), True)
			Dim headerView As New DataView(_dataSource)

			' Only the synthetic "H" rows from LoadFile drive the loop. Without them, the file
			' must already carry its own "H" rows.
			headerView.RowFilter = "F2='H'"
			For i As Integer = 0 To headerView.Count - 1
				Dim headerRow As DataRowView = headerView(i)

				Try
					DataServer.BeginTransaction()

					' F1, F3 and F4 are the document type, shop code and document number columns,
					' the same key LoadFile used to group rows.
					Dim lineView As New DataView(_dataSource)
					' Lines are matched on document type, shop code and document number.
					lineView.RowFilter = String.Format("F2='D' and F1='{0}' and F3='{1}' and F4='{2}'", EscapeSqlValue(headerRow.Row(FIELD_DOC_TYPE).ToString), EscapeSqlValue(headerRow.Row(FIELD_SHOP_CODE).ToString), EscapeSqlValue(headerRow.Row(FIELD_DOC_NUMBER).ToString))
					Dim supplierCode As String = headerRow.Row.Item(FIELD_NISA_CODE).ToString.Trim()

					' Adds each matching line to the new document in file order.
					Dim oInvoice As InvoiceCredit = CreateInvoiceCreditHeader(supplierCode, headerRow.Row)
					For Each lineRow As DataRowView In lineView
						AppendInvoiceLineItem(oInvoice, lineRow.Row)
					Next

					' The header totals seeded from the first line are recalculated once every
					' line has been added.
					oInvoice.RecalculateTotals()
					oInvoice.Update()
					oInvoice.RefreshDrillDowns()

					'update the header with the current invoice totals
					_supplierInvoice.TotalNetValue += oInvoice.TotalNetValue
					' The batch totals grow only for documents that reach this point, so a
					' rolled-back document adds nothing.
					_supplierInvoice.TotalTaxValue += oInvoice.TotalTaxValue

					DataServer.Commit()
				Catch ex As SuppInvoiceMangerWarning
					' A warning, such as an already imported document, commits the transaction and
					' is collected instead of being treated as an error.
					DataServer.Commit()
					_warnings.Add(ex)
				Catch ex As SuppInvoiceMangerException
					DataServer.Rollback()
					AppendSuppInvoiceException(ex)
				Catch ex As Exception
					DataServer.Rollback()
					' The row index passed here is zero-based, while CreateInvoiceCreditHeader
					' passes index + 1 for its warning.
					AppendSuppInvoiceException(New SuppInvoiceMangerException(headerRow.Row.Table.Rows.IndexOf(headerRow.Row), CStr(headerRow.Row.Item(FIELD_NISA_CODE)), CStr(headerRow.Row.Item(FIELD_DOC_NUMBER)), ex))
				End Try

				' Progress is reported whether the document succeeded or failed.
				RaiseStepProcessEvent(e, i + 1, headerView.Count)
			Next

			RaiseStepEndEvent(e)

			' Even a file that loaded successfully produces a file-level exception when every
			' document was skipped or failed.
			If _supplierInvoice.Documents.Count = 0 Then
				'add a new dts exception
				AddDTSException(New DTSException("FILE", IO.Path.GetFileName(_sourceFileName), New Exception("No documents were imported from this file!")))
			End If

			' True only when no errors were recorded, whatever the count of warnings.
			Return Not HasErrors
		Catch ex As Exception
			RaiseStepErrorEvent(e, ex.Message)
			Throw ex
		End Try
	End Function

	''' <summary>
	''' Reads the day from characters 0–1, the month from 3–4 and the year from 6–9. The separators
	''' at positions 2 and 5 are not checked. "-1", or any unreadable value when ignoreError is set,
	''' becomes 1901-01-01, which callers compare against.
	''' </summary>
	Private Function ConvertNISADate(sDate As String, Optional ignoreError As Boolean = False) As Date
		Dim vDate As Date

		Try
			If sDate = "-1" Then
				Return New Date(1901, 1, 1)
			End If

			Dim dd As Integer = Convert.ToInt32(sDate.Substring(0, 2))
			Dim mm As Integer = Convert.ToInt32(sDate.Substring(3, 2))
			Dim yy As Integer = Convert.ToInt32(sDate.Substring(6, 4))

			vDate = New Date(yy, mm, dd)
		Catch ex As Exception
			If ignoreError Then
				Return New Date(1901, 1, 1)
			End If

			Throw New Exception(String.Format("Cannot convert string [{0}] to date, error: {1}", sDate, ex.Message))
		End Try

		Return vDate
	End Function

	Private Function CreateInvoiceCreditHeader(supplierCode As String, row As DataRow) As InvoiceCredit
		Dim oSupplier As Supplier = Nothing

		'check supplier code
		If String.IsNullOrEmpty(supplierCode) Then
			Throw New Exception("Supplier code is empty!")
		End If

		'look up the supplier code in the connect database
		Dim oSuppliers As New Suppliers()
		' AndAlso tries the VALVIDOR code only when the FC code finds nothing.
		If Not oSuppliers.LoadByFCSupplierCode(supplierCode) AndAlso Not oSuppliers.LoadByVALVIDORSupplierCode(supplierCode) Then
			ThrowSuppInvoiceError(row, supplierCode, CStr(row.Item(FIELD_DOC_NUMBER)),
														String.Format("{0} Supplier Code: '{1}' [{2}] was not found in Connect database!",
																	  Connect.Component.IntegratedSupplierSystemName,
																	  supplierCode,
																	  "no supplier name in file"))
		End If
		' The first match is taken from whichever lookup succeeded.
		oSupplier = oSuppliers(0)

		'check if the document was already imported
		Dim oInvoices As New InvoiceCredits()
		' Uniqueness is checked by document number alone, so it does not depend on supplier or
		' document type.
		If Not oInvoices.IsDocumentNumberUnique(row.Item(FIELD_DOC_NUMBER).ToString) Then
			Throw New SuppInvoiceMangerWarning(row.Table.Rows.IndexOf(row) + 1, oSupplier.FCSupplierCode, row(FIELD_DOC_NUMBER).ToString, "Document was already imported")
		End If

		'create the invoice
		Try
			Dim oInvoice As InvoiceCredit = _supplierInvoice.Documents.AddNew

			With oInvoice
				' "IN" and "IV" become invoices, and every other type code becomes a credit.
				.DocumentType = CType(IIf(row.Item(FIELD_DOC_TYPE) = "IN" Or
									row.Item(FIELD_DOC_TYPE) = "IV",
									FCDocumentTypeEnum.Invoice,
									FCDocumentTypeEnum.Credit), FCDocumentTypeEnum)
				.FCSupplierCode = oSupplier.FCSupplierCode
				.CompanyID = Connect.Component.ActiveCompanyId
				.DocumentNumber = row.Item(FIELD_DOC_NUMBER).ToString().Trim().ToUpper()
				.DocumentDate = ConvertNISADate(row.Item(FIELD_DOC_DATE)).Date
				.WeekNumber = GetWeekNumber(.DocumentDate)
				.DeliveryDocumentNumber = row.Item(FIELD_DELIVERY_NO).ToString.Trim.ToUpper
				.DeliveryDocumentDate = ConvertNISADate(row.Item(FIELD_DELIVERY_DATE), True).Date
				' A missing or unreadable delivery date falls back to the document date.
				If .DeliveryDocumentDate = New Date(1901, 1, 1) Then
					.DeliveryDocumentDate = .DocumentDate
				End If
				' A negative batch ID, such as one not yet saved, is stored as 0.
				.FCSupplierInvoiceID = IIf(_supplierInvoice.FCSupplierInvoiceID < 0, 0, _supplierInvoice.FCSupplierInvoiceID)
				' The totals are seeded from the header row, which is a copy of the document's
				' first line.
				.TotalNetValue = ValueToDecimal(row.Item(FIELD_LINE_NET))
				.TotalTaxValue = ValueToDecimal(row.Item(FIELD_LINE_TAX))
				.TotalLineDiscountValue = 0
				.DocumentDiscount = 0
				' Maps the file's shop code to the company's VME shop.
				.VMEShopCode = Connect.Franchise.Component.ActiveCompany.GetVMEShopByNISACode(CStr(row.Item(Me.FIELD_SHOP_CODE)), True)
				.LoginName = SecurityToken.Identity.Name
				.ReferencedInvoiceCreditID = 0
				.ReconciledDocumentID = 0
				.SageURN = 0
				.SysNotes = IO.Path.GetFileName(_sourceFileName)
				.Update()
			End With

			ImportCustomFields(oInvoice, row)

			Return oInvoice
		Catch ex As Exception
			ThrowSuppInvoiceError(row, oSupplier.FCSupplierCode, CStr(row.Item(FIELD_DOC_NUMBER)), ex.Message)
		End Try

		Return Nothing
	End Function

	Private Sub AppendInvoiceLineItem(oInvoice As InvoiceCredit, row As DataRow)
		Try
			Dim line As InvoiceCreditLine = oInvoice.Lines.AddNew()

			' Links the line to its document's database ID.
			line.FCInvoiceCreditID = oInvoice.FCInvoiceCreditID
			Dim stockItem As StockItem = GetStockItem(oInvoice.FCSupplierCode, row)
			If stockItem IsNot Nothing Then
				line.FCStockItemID = stockItem.FCStockItemID
			Else
				line.FCStockItemID = 0
			End If
			' The line number is the collection count taken after AddNew.
			line.LineNumber = oInvoice.Lines.Count
			line.ItemCode = CStr(row.Item(FIELD_ITEM_CODE))
			line.ItemBarcode = CStr(row.Item(FIELD_ITEM_BARCODE))
			line.ItemDescription = CStr(row.Item(FIELD_ITEM_DESCR))
			line.CaseQuantity = ValueToDecimal(row.Item(FIELD_CASE_SIZE))
			line.LineQuantity = ValueToDecimal(row.Item(FIELD_QUANTITY))
			line.ItemUnitPrice = ValueToDecimal(row.Item(FIELD_UNIT_PRICE))
			line.LineNetValue = ValueToDecimal(row.Item(FIELD_LINE_NET))
			' Discount is gross discount minus net discount, so gross 1.20 and net 1.00 give 0.20.
			line.LineDiscountValue = ValueToDecimal(row.Item(FIELD_LINE_GROSS_DISC)) - ValueToDecimal(row.Item(FIELD_LINE_NET_DISC))
			line.LineTaxValue = ValueToDecimal(row.Item(FIELD_LINE_TAX))
			line.TaxRate = ValueToDecimal(row.Item(FIELD_TAX_RATE))

			line.IntegrationDepartment = CStr(row.Item(FIELD_DEPARTMENT))
			line.IntegrationSubDepartment = CStr(row.Item(FIELD_SUB_DEPARTMENT))

			line.Update()

			ImportCustomFields(line, row)
		Catch ex As Exception
			' Any failure on a line is raised again as a supplier-invoice error, so
			' PopulateCollection rolls back the whole document.
			ThrowSuppInvoiceError(row, oInvoice.FCSupplierCode, oInvoice.DocumentNumber, ex.Message)
		End Try
	End Sub

	Private Function GetStockItem(supplierCode As String, row As DataRow) As StockItem
		Dim stockItem As StockItem = Nothing

		' A row with a barcode is matched on barcode alone. Without one, four lookups run in
		' order: item code for this supplier, supplier item code for this supplier, item code for
		' any supplier, then supplier item code for any supplier.
		If String.IsNullOrEmpty(row.Item(FIELD_ITEM_BARCODE).ToString.Trim) Then
			' ************* NISA File item has no barcode. ***********************
			If stockItem Is Nothing Then
				stockItem = CType(FindStockItem(CStr(row.Item(FIELD_ITEM_CODE)), supplierCode), StockItem)
			End If

			If stockItem Is Nothing Then
				stockItem = CType(FindStockItemBySupplierCode(CStr(row.Item(FIELD_ITEM_CODE)), supplierCode), StockItem)
			End If

			If stockItem Is Nothing Then
				stockItem = CType(FindStockItem(CStr(row.Item(FIELD_ITEM_CODE))), StockItem)
			End If

			If stockItem Is Nothing Then
				stockItem = CType(FindStockItemBySupplierCode(CStr(row.Item(FIELD_ITEM_CODE))), StockItem)
			End If

		Else
			' ************* NISA File item has a barcode. ***********************
			stockItem = CType(FindStockItemByBarCode(row.Item(FIELD_ITEM_BARCODE).ToString.Trim), StockItem)

		End If

		If stockItem Is Nothing Then
			' Any item that no lookup finds is created from the row.
			stockItem = CType(AddStockItem(supplierCode, row), StockItem)
		Else
			If String.IsNullOrEmpty(stockItem.BarCode) Then
				' The raw barcode from the row is stored here, while AddStockItem stores the
				' cleaned form.
				stockItem.BarCode = CStr(row.Item(FIELD_ITEM_BARCODE))
				stockItem.Update()
			End If

			Dim nominal As NominalAccount = GetNominalMapping(CStr(row.Item(FIELD_DEPARTMENT)), CStr(row.Item(FIELD_SUB_DEPARTMENT)))
			' An item with no nominal account takes the department mapping, which also makes the
			' comparison below equal.
			If stockItem.FCNominalAccountID = 0 Then
				stockItem.FCNominalAccountID = nominal.FCNominalAccountID
				stockItem.Update()
			End If

			' If the existing FC Stock Item has a different nominal account then we reflect this in the "StockItemConfirmation" table.
			If stockItem.FCNominalAccountID <> nominal.FCNominalAccountID Then
				' A confirmation entry is recorded only when an existing nominal account differs
				' from the file's department mapping.
				AddStockItemConfirmationChangedItem(FCStockItemConfirmationSourceEnum.IntegrationFile, FCStockItemConfirmationActionEnum.StockItemChanged, nominal, stockItem, row.Table.Rows.IndexOf(row) + 1)
			End If
		End If

		Return stockItem
	End Function

	Private Function FindStockItemByBarCode(itemBarcode As String) As Object
		' The barcode is normalised the same way AddStockItem stores it, so items created by this
		' import can be found again.
		itemBarcode = Connect.DTS.Component.DropLeadingZeroes(Connect.DTS.Component.ClearBarCode(itemBarcode))

		Dim sqlBuilder As New StringBuilder()
		sqlBuilder.AppendLine("select    *")
		sqlBuilder.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
		sqlBuilder.AppendLine(String.Format("where     {0} = {1}", "CompanyID", Connect.Franchise.Component.ActiveCompany.CompanyID))
		sqlBuilder.AppendLine(String.Format("and       {0} = '{1}'", "BarCode", EscapeSqlValue(itemBarcode)))

		Dim oItems As New StockItems()
		' Only the first match is used when several stock items of the active company share the
		' barcode.
		If (oItems.LoadBySQL(sqlBuilder.ToString())) Then
			Return oItems(0)
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Matches on the ItemCode column. With an empty supplierCode, the supplier filter is left out
	''' and any supplier's item can match.
	''' </summary>
	Private Function FindStockItem(itemCode As String, Optional supplierCode As String = "") As Object
		Dim sqlBuilder As New StringBuilder()
		sqlBuilder.AppendLine("select    *")
		sqlBuilder.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
		sqlBuilder.AppendLine(String.Format("where     {0} = {1}", "CompanyID", Connect.Franchise.Component.ActiveCompany.CompanyID))
		sqlBuilder.AppendLine(String.Format("and       {0} = '{1}'", "ItemCode", EscapeSqlValue(itemCode)))

		If String.IsNullOrEmpty(supplierCode) = False Then sqlBuilder.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", EscapeSqlValue(supplierCode)))

		Dim oItems As New StockItems()
		If (oItems.LoadBySQL(sqlBuilder.ToString())) Then
			Return oItems(0)
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Same query as FindStockItem, but on SupplierItemCode, which is the column AddStockItem fills
	''' from the file's item code.
	''' </summary>
	Private Function FindStockItemBySupplierCode(itemCode As String, Optional supplierCode As String = "") As Object
		Dim sqlBuilder As New StringBuilder()
		sqlBuilder.AppendLine("select    *")
		sqlBuilder.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
		sqlBuilder.AppendLine(String.Format("where     {0} = {1}", "CompanyID", Connect.Franchise.Component.ActiveCompany.CompanyID))
		sqlBuilder.AppendLine(String.Format("and       {0} = '{1}'", "SupplierItemCode", EscapeSqlValue(itemCode)))

		If String.IsNullOrEmpty(supplierCode) = False Then sqlBuilder.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", EscapeSqlValue(supplierCode)))


		Dim oItems As New StockItems()

		If (oItems.LoadBySQL(sqlBuilder.ToString())) Then
			Return oItems(0)
		End If

		Return Nothing
	End Function

	Private Function AddStockItem(supplierCode As String, dataRow As DataRow) As Object
		Dim stock As StockItem = New StockItems().AddNew()

		stock.CompanyID = Connect.Franchise.Component.ActiveCompany.CompanyID
		stock.Source = FCStockItemSourceEnum.NISAImportFile
		stock.FCSupplierCode = supplierCode
		stock.SupplierItemCode = CStr(dataRow.Item(FIELD_ITEM_CODE))
		stock.SupplierItemDescription = CStr(dataRow.Item(FIELD_ITEM_DESCR))
		' Stored in cleaned form so FindStockItemByBarCode can match it later.
		stock.BarCode = (Connect.DTS.Component.DropLeadingZeroes(Connect.DTS.Component.ClearBarCode(CStr(dataRow.Item(FIELD_ITEM_BARCODE)))))
		stock.FCNominalAccountID = GetNominalMapping(CStr(dataRow.Item(FIELD_DEPARTMENT)), CStr(dataRow.Item(FIELD_SUB_DEPARTMENT))).FCNominalAccountID

		stock.Update()

		' Each created item is recorded for confirmation with row number 0.
		AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.IntegrationFile, FCStockItemConfirmationActionEnum.StockItemChanged, stock, String.Empty, String.Empty, 0)

		Return stock
	End Function

	Protected Function GetNominalMapping(department As String, subDepartment As String) As NominalAccount
		' If the nominal account doesn't exists then let's add it.
		Dim nominal As NominalAccount = NominalAccounts.Fetch(department, subDepartment, String.Empty)

		If nominal Is Nothing Then
			nominal = New NominalAccounts().AddNew()

			nominal.CompanyID = Connect.Franchise.Component.ActiveCompany.CompanyID
			nominal.IntegrationDepartment = department
			nominal.IntegrationSubDepartment = subDepartment
			nominal.LoginName = Environment.UserName
			nominal.RecordTimeStamp = New Date()
			nominal.Update()
		End If

		Return nominal
	End Function

	''' <summary>
	''' Returns 0 for Nothing or for text the current culture cannot parse, so "12.50" gives 12.5
	''' and "abc" gives 0.
	''' </summary>
	Protected Function ValueToDecimal(val As Object) As Decimal
		Dim retVal As Decimal = 0

		Dim text As Object = String.Empty

		If val IsNot Nothing Then
			text = val.ToString()
		End If

		Decimal.TryParse(text, retVal)

		Return retVal
	End Function

	''' <summary>
	''' Doubles each single quote so values can sit inside quoted literals in both RowFilter
	''' expressions and SQL text, turning it's into it''s. Nothing is returned unchanged.
	''' </summary>
	Private Shared Function EscapeSqlValue(value As String) As String
		If value Is Nothing Then
			Return value
		End If

		Return value.Replace("'", "''")
	End Function
End Class
