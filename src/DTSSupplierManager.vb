' Imports creditor accounts into Supplier records and supplier invoices and credit notes from
' EDIFACT files, and parses EDIFACT segments into fields and components. DTSSupplierManager loads
' the creditor-ledger accounts and turns each one into a new or updated Supplier inside its own
' transaction. EDIFactImportManager builds one InvoiceCredit per EDIFACT message, each in its own
' transaction. It resolves the supplier, shop code and stock items and adds every saved document
' to _supplierInvoice. PopulateCollection reads _ediFile, which LoadFile sets, so LoadFile has to
' run first. The EDIFact classes split a segment on '+' into fields and each field on ':' into
' components, and GetLine returns the first segment that matches a tag and an optional qualifier.
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.DTS

Public Class DTSSupplierManager
  Inherits ManagerBase

#Region "Overrides"

  Public Overrides ReadOnly Property ProgressFormDescription As String
    Get
      Return "Please wait while the program imports and validates the information from source tables"
    End Get
  End Property

  Public Overrides ReadOnly Property ProgressFormTitle() As String
    Get
      Return String.Format("Import {0} Supplier Details", Obtaza.Connect.Component.IntegratedTillSystemName)
    End Get
  End Property

  Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
    Get
      Return ImportTypeEnumX.SupplierAccounts
    End Get
  End Property

#End Region

#Region "Public Methods"
  ''' <summary>
  ''' Raises the process start event, then the initialisation and transfer results. The process end
  ''' event is raised from Finally, so it fires after a success, after a False return and after an
  ''' exception alike. Exceptions are reported on the outer step and then rethrown to the caller.
  ''' </summary>
  Public Function TransferInSupplier() As Boolean

    Dim oStep As Obtaza.Windows.Forms.StepStartEventArgs = Nothing

    Try

      RaiseProcessStartEvent()

      _currentStep = -1
      oStep = RaiseStepStartEvent(String.Format("{0} Supplier Transfer Started...", Obtaza.Connect.Component.IntegratedTillSystemName))

      If Not InitializeImportInternal() Then
        RaiseStepErrorEvent(oStep, "Import process failed!")
        Return False
      End If

      ' import supplier account details 
      If Not Me.TransferInSuppliers() Then
        RaiseStepErrorEvent(oStep, "Import process failed!")
        Return False
      End If

      ' Warnings do not fail the run. The outer step ends with a warning status that shows the
      ' count, for example "3 Warnings", and the method still returns True.
      If Me.HasWarnings Then
        RaiseStepWarningEvent(oStep, String.Format("{0} Warnings", Me.Warnings.Count))
      Else
        RaiseStepEndEvent(oStep)
      End If

      Return True

    Catch ex As Exception
      RaiseStepErrorEvent(oStep, ex.Message)
      Throw ex
    Finally
      RaiseProcessEndEvent()
    End Try

  End Function
#End Region

#Region "Supplier Account Details (Plygrp)"

  ''' <summary>
  ''' Each creditor account is handled in its own transaction, so one failing account is rolled back
  ''' and logged while the loop goes on with the next one. Accounts that succeed are deleted from
  ''' the source table. The result is False when any error has been recorded, even though the
  ''' accounts that succeeded are already committed.
  ''' </summary>
  Private Function TransferInSuppliers() As Boolean

    Dim oStep As Obtaza.Windows.Forms.StepStartEventArgs = RaiseStepStartEvent("Transferring Suppliers")

    Try

      Dim oAccounts As New Obtaza.Connect.DTS.DTSTraderAccounts
      ' The exception thrown for an empty source is caught by the outer handler and rethrown with
      ' the "Error occurred while transferring Suppliers" prefix. An empty source therefore aborts
      ' the run instead of returning False.
      If Not oAccounts.LoadByLedger(Obtaza.Connect.Franchise.Component.ParameterInfo.RetailShopCode, DTSLedgerEnum.Creditors) Then
        Throw New System.Exception("There are no New Suppliers to be transferred!")
      End If

      Dim iStepCount As Integer = 1
      ' Declared outside the loop so that the catch handlers below can name the supplier in the
      ' logged error.
      Dim oSupplier As Supplier = Nothing
      Dim oSuppliers As New Suppliers

      For Each oAccount As DTSTraderAccount In oAccounts

        Try
          Obtaza.Connect.Component.DataServer.BeginTransaction()

          'try to find existing accounts, otherwise create new
          If oSuppliers.LoadByFCSupplierCode(oAccount.AccountReference) Then
            oSupplier = oSuppliers(0)
          Else
            ' Login name, zero balance, company and FC code are set only when the supplier is
            ' created, so an update keeps the stored balance and owner.
            oSupplier = oSuppliers.AddNew
            oSupplier.LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
            oSupplier.AccountBalance = 0
            oSupplier.CompanyID = Obtaza.Connect.Component.ActiveCompanyId
            oSupplier.FCSupplierCode = oAccount.AccountReference.Trim
          End If

          With oSupplier

            'PIR-66391: use Instore Supplier account number, as it can be the same as VALVIDOR Account Number for some clients.
            '           however, not all accounts have an Instore account number as not all suppliers have been extracted to CREDITRS
            If Not String.IsNullOrEmpty(oAccount.VALVIDORAccountNumber.Trim) Then
              ' The check ignores case, so "a#1234" gives ConsolidatedSupplierCode "1234" once the
              ' two-character prefix is removed.
              If oAccount.VALVIDORAccountNumber.ToUpper.StartsWith("A#") Then
                .ConsolidatedSupplierCode = oAccount.VALVIDORAccountNumber.Trim.Substring(2)
              ElseIf String.IsNullOrEmpty(.VALVIDORSupplierCode) AndAlso Obtaza.Connect.Franchise.Component.ActiveCompany.EDIBWGSupplier IsNot Nothing Then
                .VALVIDORSupplierCode = oAccount.VALVIDORAccountNumber.Trim
              End If
            End If

            .SupplierName = oAccount.AccountName.Trim
            If .SupplierName.Length = 0 Then .SupplierName = "UNKNOWN"

            ' The untrimmed name is cut to 8 characters, so "Acme Wholesale" gives "Acme Who".
            ' Shorter names are trimmed. An empty name leaves the short name empty even though
            ' SupplierName becomes "UNKNOWN".
            If oAccount.AccountName.Length > 8 Then
              .SupplierShortName = oAccount.AccountName.Substring(0, 8)
            Else
              .SupplierShortName = oAccount.AccountName.Trim
            End If

            .AddressLine1 = oAccount.AddressLine1.Trim
            .AddressLine2 = oAccount.AddressLine2.Trim
            .AddressLine3 = oAccount.AddressLine3.Trim
            .AddressLine4 = oAccount.AddressLine4.Trim

            .ContactName = oAccount.ContactName.Trim
            .ContactPhoneNo = oAccount.TelephoneNo.Trim
            .ContactEmail = oAccount.MailAddress.Trim

            .SyncPrimaryKey = 0

            .Update()

          End With

          ' The source row is deleted inside the same transaction as the supplier update. A
          ' rollback therefore keeps the account in the source, and it is picked up again on the
          ' next run.
          oAccounts.Delete(oAccount.TraderAccountID)      'item can be deleted only within transaction

          Obtaza.Connect.Component.DataServer.Commit()

        Catch oEx As DTSWarning
          ' A warning still commits the work done for this account before the warning is recorded.
          Obtaza.Connect.Component.DataServer.Commit()
          _warnings.Add(oEx)
        Catch oEx As DTSException
          Obtaza.Connect.Component.DataServer.Rollback()
          _errors.Add(oEx)
        Catch oEx As Obtaza.Data.Core.AvValidationException
          'Simply log exception, continue with next row
          Obtaza.Connect.Component.DataServer.Rollback()

          If oSupplier IsNot Nothing Then
            ' Only the first message in the validation exception list is recorded against the
            ' supplier.
            _errors.Add(New DTSException(oSupplier.FCSupplierCode, oSupplier.SupplierName, oEx.ExceptionList(0).Message))
          End If

        Catch ex As System.Exception
          'Simply log exception, continue with next row
          Obtaza.Connect.Component.DataServer.Rollback()

          If oSupplier IsNot Nothing Then
            _errors.Add(New DTSException(oSupplier.FCSupplierCode, oSupplier.SupplierName, ex.Message))
          End If

        End Try

        ' Progress is reported for failed accounts too, so the third of ten accounts reports 3 of
        ' 10 whatever its outcome.
        RaiseStepProcessEvent(oStep, iStepCount, oAccounts.Count)

        iStepCount += 1

      Next

      RaiseStepEndEvent(oStep)
      Return Not Me.HasErrors

    Catch ex As System.Exception
      Dim sMsg As String = String.Format("Error occurred while transferring Suppliers:{0}{0}{1}", vbCrLf, ex.Message)
      RaiseStepErrorEvent(oStep, sMsg)
      Throw New System.Exception(sMsg)
    End Try

  End Function
#End Region

End Class

''' <summary>
''' Imports one EDIFACT file for the EDISupplier given to the base class, creating one invoice or
''' credit document per message.
''' </summary>
Public Class EDIFactImportManager

  Inherits SupplierInvoiceManagerBase

#Region "Constructors"

  Public Sub New(ediSupplier As EDISupplier)
    MyBase.New(ediSupplier)
  End Sub

#End Region

#Region "Inherited Methods"

  Public Overrides ReadOnly Property ImportType As ImportTypeEnumX
    Get
      Return ImportTypeEnumX.SupplierInvoice
    End Get
  End Property

  Private _ediFile As EDIFactFile

  ''' <summary>
  ''' Built on the first GetTillCode call and reused for the life of this manager, so the shop-map
  ''' parameter is read at most once per instance.
  ''' </summary>
  Private _ediDelPartyToShopMap As Dictionary(Of String, String) = Nothing

#End Region

  ''' <summary>
  ''' Parses the whole source file into _ediFile, which PopulateCollection then walks message by
  ''' message.
  ''' </summary>
  Protected Overrides Function LoadFile() As Boolean
    Dim fileStep As Obtaza.Windows.Forms.StepStartEventArgs = RaiseStepStartEvent(String.Format("Loading {0} Source file", Obtaza.Connect.Component.IntegratedSupplierSystemName))

    Try
      _ediFile = New EDIFactFile(Me.SourceFileName)
      RaiseStepEndEvent(fileStep)
      Return True

    Catch ex As Exception
      RaiseStepErrorEvent(fileStep, ex.Message)
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Creates the VALVIDOR invoice object first, then builds, saves and totals one InvoiceCredit per
  ''' message. The net and tax values of each saved document are added to _supplierInvoice.
  ''' </summary>
  Protected Overrides Function PopulateCollection() As Boolean

    Dim oStepStart As Obtaza.Windows.Forms.StepStartEventArgs = RaiseStepStartEvent("Populating Document Collection")

    Try
      CreateVALVIDORInvoiceObject(Obtaza.Connect.Franchise.Component.ParameterInfo.ClientAccountNo, GetWeekNumber(_invoiceDate), True)

      Dim ediMessageCount As Integer = 0

      For Each oEDIMessage As EDIFactMessage In _ediFile.Messages
        Try
          ' The counter is incremented before anything can fail. It therefore holds the 1-based
          ' message position that the generic error and the progress report use.
          ediMessageCount += 1
          Obtaza.Connect.Component.DataServer.BeginTransaction()

          Dim oInvoiceCredit As InvoiceCredit = CreateInvoiceCreditHeader(oEDIMessage)

          For Each ediLine As EDIFactMessage In oEDIMessage.DocLines
            Try
              AppendInvoiceLineItem(oInvoiceCredit, ediLine)
            Catch ex As Exception
              ' A failure on any line aborts the whole message. The message is rolled back, so the
              ' invoice and its earlier lines are discarded together.
              Throw New SuppInvoiceMangerException(oEDIMessage.Index + 1, oInvoiceCredit.FCSupplierCode, oInvoiceCredit.DocumentNumber, ex)
            End Try
          Next

          oInvoiceCredit.RecalculateTotals()

          oInvoiceCredit.Update()

          _supplierInvoice.Documents.Add(oInvoiceCredit)
          _supplierInvoice.TotalNetValue += oInvoiceCredit.TotalNetValue
          _supplierInvoice.TotalTaxValue += oInvoiceCredit.TotalTaxValue

          Obtaza.Connect.Component.DataServer.Commit()

        Catch oEx As SuppInvoiceMangerWarning
          Obtaza.Connect.Component.DataServer.Commit()
          _warnings.Add(oEx)
        Catch oEx As SuppInvoiceMangerException
          'Simply log exception, continue with next line
          Obtaza.Connect.Component.DataServer.Rollback()
          Me.AppendSuppInvoiceException(oEx)
        Catch oEx As Exception
          Obtaza.Connect.Component.DataServer.Rollback()
          ' Unexpected errors, including a missing mandatory segment thrown by GetLine, are logged
          ' against the EDI supplier code and the file name instead of a document number.
          Me.AppendSuppInvoiceException(
            New SuppInvoiceMangerException(ediMessageCount, EDISupplier.FCEDISupplierCode, _sourceFileName, oEx))
        End Try


        RaiseStepProcessEvent(oStepStart, ediMessageCount, _ediFile.Messages.Count)
      Next

      RaiseStepEndEvent(oStepStart)

      ' A file in which every message failed, or which holds no messages, adds a file-level error,
      ' so Not HasErrors returns False.
      If _supplierInvoice.Documents.Count = 0 Then
        Me.AddDTSException(New DTSException("FILE", System.IO.Path.GetFileName(_sourceFileName), New Exception("No documents were imported from this file!")))
      End If

      Return Not Me.HasErrors

    Catch oEx As Exception
      RaiseStepErrorEvent(oStepStart, oEx.Message)
      Throw oEx
    End Try
  End Function

  ''' <summary>
  ''' Reads BGM field 1 as the message type and field 2 as the document number. It reads the DTM
  ''' segment with qualifier "137" for the date and the NAD "SU" segment for the supplier code.
  ''' GetLine throws if any of these segments is missing.
  ''' </summary>
  Private Function CreateInvoiceCreditHeader(ediMessage As EDIFactMessage) As InvoiceCredit
    Dim oSupplier As Supplier = Nothing

    Dim msgType = ediMessage.Lines.GetLine("BGM").GetValue(1)

    ' Only "380" and "381" are accepted. Further down, "380" is stored as an Invoice and "381" as
    ' a Credit.
    If msgType <> "380" And msgType <> "381" Then
      Throw New Exception(String.Format("Invalid EDI Message Type: {0}", msgType))
    End If

    Dim sDocNo As String = ediMessage.Lines.GetLine("BGM").GetValue(2)
    Dim docDate As DateTime = ConvertNISADate(ediMessage.Lines.GetLine("DTM", "137").GetValue(1, 1))
    Dim sSuppCode As String = ediMessage.Lines.GetLine("NAD", "SU").GetValue(2)

    ' When the code in the file equals the supplier's CheckExpressionID, the configured
    ' FCEDISupplierCode is used in its place.
    If sSuppCode = EDISupplier.CheckExpressionID Then
      sSuppCode = EDISupplier.FCEDISupplierCode
    End If

    If String.IsNullOrEmpty(sSuppCode) Then
      Throw New Exception("Supplier code is empty!")
    End If

    ' find supplier account
    Dim oSuppliers As New Suppliers
    ' The FC code is tried first, then the VALVIDOR code; the first matching supplier is used.
    If Not oSuppliers.LoadByFCSupplierCode(sSuppCode) AndAlso
       Not oSuppliers.LoadByVALVIDORSupplierCode(sSuppCode) Then
      Throw New SuppInvoiceMangerException(ediMessage.Index + 1, sSuppCode, sDocNo, $"{Obtaza.Connect.Component.IntegratedSupplierSystemName} Supplier Code: '{sSuppCode}' was not found in Connect database!")
    End If
    oSupplier = oSuppliers(0)

    Dim oInvoices As New InvoiceCredits

    ' Checked before any record is created, so a message whose document number already exists is
    ' logged as an error and saves nothing.
    If Not oInvoices.IsDocumentNumberUnique(sDocNo) Then
      Throw New SuppInvoiceMangerException(ediMessage.Index + 1, sSuppCode, sDocNo, "Document was already imported")
    End If

    Try
      ' create invoice object
      Dim oInvoiceCredit As InvoiceCredit = oInvoices.AddNew
      With oInvoiceCredit
        .DocumentType = IIf(msgType = "380", FCDocumentTypeEnum.Invoice, FCDocumentTypeEnum.Credit)
        .FCSupplierCode = oSupplier.FCSupplierCode
        .CompanyID = Obtaza.Connect.Component.ActiveCompanyId
        .DocumentNumber = sDocNo
        .DocumentDate = docDate
        .WeekNumber = GetWeekNumber(.DocumentDate)
        .DeliveryDocumentNumber = ediMessage.Lines.GetLine("RFF", "DQ").GetValue(1, 1)
        .DeliveryDocumentDate = .DocumentDate

        ' A negative ID is stored as 0, so -1 becomes 0.
        .FCSupplierInvoiceID = IIf(_supplierInvoice.FCSupplierInvoiceID < 0, 0, _supplierInvoice.FCSupplierInvoiceID)
        .TotalLineDiscountValue = 0
        .DocumentDiscount = 0

        ' Throws when a shop map is configured but does not contain this delivery party, which
        ' fails the whole message.
        .VMEShopCode = GetTillCode(ediMessage.Lines.GetLine("NAD", "DP").GetValue(2))

        .LoginName = Obtaza.Connect.Component.SecurityToken.Identity.Name
        .ReferencedInvoiceCreditID = 0
        .ReconciledDocumentID = 0
        .SageURN = 0

        ' Only the file name is kept, without its folder.
        .SysNotes = System.IO.Path.GetFileName(_sourceFileName)

        .Update()
      End With

      Return oInvoiceCredit
    Catch ex As Exception
      Throw New SuppInvoiceMangerException(ediMessage.Index + 1, sSuppCode, sDocNo, ex)
    End Try

  End Function

  ''' <summary>
  ''' Fills one line from the LIN, IMD, QTY, PRI, MOA and TAX segments of a line message. A missing
  ''' segment or field throws. An empty component makes ValueToDecimal throw. Either way the caller
  ''' wraps the failure and the message is rolled back.
  ''' </summary>
  Private Sub AppendInvoiceLineItem(oInvoice As InvoiceCredit, ediLine As EDIFactMessage)
    Dim oLine As InvoiceCreditLine

    oLine = oInvoice.Lines.AddNew()
    oLine.FCInvoiceCreditID = oInvoice.FCInvoiceCreditID
    oLine.FCStockItemID = 0

    Dim itemCode As String = ediLine.Lines.GetLine("LIN").GetValue(3)
    Dim itemDesc As String = ediLine.Lines.GetLine("IMD").GetValue(3, 3)
    ' The stock item is resolved before the line values are read and may be newly created by this
    ' call.
    Dim oStockItem As StockItem = GetStockItem(oInvoice.FCSupplierCode, itemCode, itemDesc)

    If Not oStockItem Is Nothing Then
      oLine.FCStockItemID = oStockItem.FCStockItemID
    End If

    oLine.LineNumber = ediLine.Lines.GetLine("LIN").GetValue(1)
    oLine.ItemCode = itemCode
    oLine.ItemDescription = itemDesc

    ' The case quantity is fixed at 1, so LineQuantity carries the full quantity from QTY.
    oLine.CaseQuantity = 1
    oLine.LineQuantity = ValueToDecimal(ediLine.Lines.GetLine("QTY", "47").GetValue(1, 1))
    oLine.ItemUnitPrice = ValueToDecimal(ediLine.Lines.GetLine("PRI", "AAB").GetValue(1, 1))
    oLine.LineNetValue = ValueToDecimal(ediLine.Lines.GetLine("MOA", "203").GetValue(1, 1))
    oLine.LineTaxValue = ValueToDecimal(ediLine.Lines.GetLine("MOA", "124").GetValue(1, 1))
    oLine.TaxRate = ValueToDecimal(ediLine.Lines.GetLine("TAX", "7").GetValue(5, 3))

    oLine.Update()
  End Sub

  ''' <summary>
  ''' Tries three lookups in order and stops at the first hit, so a stock item is always returned.
  ''' The second lookup passes an empty supplier code, which drops the supplier condition entirely,
  ''' so it matches an item with this code under any supplier.
  ''' </summary>
  Private Function GetStockItem(supplierCode As String, itemCode As String, itemDescription As String) As StockItem
    Dim oStockItem As StockItem = Nothing

    'first try find a stock item by supplier code 
    If oStockItem Is Nothing Then
      oStockItem = FindStockItemBySupplierCode(itemCode, supplierCode)
    End If

    'then try to link an orphan stock item
    If oStockItem Is Nothing Then
      oStockItem = FindStockItemBySupplierCode(itemCode, "")
    End If

    'if there's no item, create a provisional one
    If oStockItem Is Nothing Then
      oStockItem = AddStockItem(supplierCode, itemCode, itemDescription)
    End If

    Return oStockItem
  End Function

  ''' <summary>
  ''' Searches FCStockItem2 within the active company by SupplierItemCode, adding the supplier
  ''' filter only when a code is given. Single quotes are doubled inside the literals. Returns the
  ''' first loaded row, or Nothing when none loads.
  ''' </summary>
  Private Function FindStockItemBySupplierCode(itemCode As String, Optional supplierCode As String = "")

    Dim oSQL As New System.Text.StringBuilder

    oSQL.AppendLine("select    *")
    oSQL.AppendLine(String.Format("from      {0}", "[FCStockItem2]"))
    oSQL.AppendLine(String.Format("where     {0} = {1}", "CompanyID", Obtaza.Connect.Franchise.Component.ActiveCompany.CompanyID))
    oSQL.AppendLine(String.Format("and       {0} = '{1}'", "SupplierItemCode", Replace(itemCode, "'", "''")))
    If Not String.IsNullOrEmpty(supplierCode) Then
      oSQL.AppendLine(String.Format("and   {0} = '{1}'", "FCSupplierCode", Replace(supplierCode, "'", "''")))
    End If

    Dim oStockItems As New StockItems

    If oStockItems.LoadBySQL(oSQL.ToString) Then
      Return oStockItems(0)
    Else
      Return Nothing
    End If

  End Function

  ''' <summary>
  ''' Creates an item with the EDIImport source and nominal account 0, then records an AddNewItem
  ''' confirmation entry. The CreditNote confirmation source is used whether the document is an
  ''' invoice or a credit.
  ''' </summary>
  Private Function AddStockItem(supplierCode As String, itemCode As String, itemDescription As String)

    Dim oSIs As New StockItems
    Dim oSI As StockItem = oSIs.AddNew()

    oSI.CompanyID = Obtaza.Connect.Franchise.Component.ActiveCompany.CompanyID
    oSI.Source = FCStockItemSourceEnum.EDIImport
    oSI.FCSupplierCode = supplierCode
    oSI.SupplierItemCode = itemCode
    oSI.SupplierItemDescription = itemDescription

    oSI.FCNominalAccountID = 0

    oSI.Update()

    'PIR-06501: - adding for confirmation
    '(New Stock Items could be appended by Credit Note/Invoice Import)

    AddStockItemConfirmationNewItem(FCStockItemConfirmationSourceEnum.CreditNote, _
                                    FCStockItemConfirmationActionEnum.AddNewItem, _
                                    oSI, String.Empty, String.Empty, 0)

    Return oSI
  End Function

  ''' <summary>
  ''' Convert.ToDecimal uses the current culture, so the decimal separator in the file has to match
  ''' it. An empty string throws.
  ''' </summary>
  Protected Function ValueToDecimal(val As String) As Decimal
    Return Convert.ToDecimal(val)
  End Function

  ''' <summary>
  ''' Reads the company-specific "{companyId}_EDIFACT_SHOP_MAP" parameter first and falls back to
  ''' the global one. With "P1=S01;P2=S02", party "P1" maps to "S01". When no map is configured,
  ''' every party maps to an empty shop code. Keys are trimmed but the incoming ID is not, and
  ''' matching is case-sensitive.
  ''' </summary>
  Private Function GetTillCode(ediDeliveryPartyId As String)
    If _ediDelPartyToShopMap Is Nothing Then
      _ediDelPartyToShopMap = New Dictionary(Of String, String)

      Dim shopMapping As String = Obtaza.Connect.Component.GetParamRecord(String.Format("{0}_EDIFACT_SHOP_MAP", Obtaza.Connect.Component.ActiveCompanyId))
      If String.IsNullOrEmpty(shopMapping) Then
        shopMapping = Obtaza.Connect.Component.GetParamRecord("EDIFACT_SHOP_MAP")
      End If

      If Not String.IsNullOrEmpty(shopMapping) Then
        For Each s As String In shopMapping.Split(";")
          If Not String.IsNullOrEmpty(s) Then
            Dim pair() As String = s.Split("=")
            ' The parameter format is "partyId=shopCode;partyId=shopCode". A repeated party ID
            ' makes Add throw, and an entry without "=" fails on pair(1).
            _ediDelPartyToShopMap.Add(pair(0).Trim(), pair(1).Trim())
          End If
        Next
      End If
    End If

    If _ediDelPartyToShopMap.Count = 0 Then
      Return String.Empty
    Else
      If _ediDelPartyToShopMap.ContainsKey(ediDeliveryPartyId) = False Then
        Throw New Exception($"EDIFACT Delivery Party ID [{ediDeliveryPartyId}] Not found in mapping")
      Else
        Return _ediDelPartyToShopMap(ediDeliveryPartyId)
      End If
    End If
  End Function

  ''' <summary>
  ''' Takes the year from characters 0–3, the month from 4–5 and the day from 6–7, and ignores
  ''' anything after the eighth character. Shorter input or an impossible date throws with the input
  ''' in the message.
  ''' </summary>
  Private Function ConvertNISADate(sDate As String) As DateTime
    Try
      Dim iDay As Integer = Convert.ToInt32(sDate.Substring(6, 2))
      Dim iMonth As Integer = Convert.ToInt32(sDate.Substring(4, 2))
      Dim iYear As Integer = Convert.ToInt32(sDate.Substring(0, 4))
      Return New Date(iYear, iMonth, iDay)
    Catch ex As Exception
      Throw New Exception($"Cannot convert string [{sDate}] to date, error: {ex.Message}")
    End Try
  End Function

  ''' <summary>
  ''' Returns the third '+' field of the UNB line, trimmed, or an empty string for no name, an empty
  ''' file or too few fields. "UNB+UNOA:3+ABC:14+XYZ" gives "ABC:14", with the component kept.
  ''' </summary>
  Public Function GetEDISupplierID(fileName As String) As String
    If String.IsNullOrEmpty(fileName) Then
      Return String.Empty
    End If

    ' Reads the whole file although only the first line, or the second after a UNA line, is used.
    Dim lines As String() = System.IO.File.ReadAllLines(fileName)

    If lines.Length = 0 Then
      Return String.Empty
    End If

    ' A UNA line comes before UNB, so the second line is used when the first starts with "UNA" and
    ' a second line exists.
    Dim unbFields As String() = lines(If(lines(0).StartsWith("UNA") AndAlso lines.Length > 1, 1, 0)).Split("+")

    If unbFields.Length < 3 Then
      Return String.Empty
    End If

    Return unbFields(2).Trim()
  End Function
End Class

''' <summary>
''' Holds one field split on ':' into components. "DQ:12345" gives "12345" for Value(1) and an empty
''' string for Value(2).
''' </summary>
Public Class EDIFactField

  Public Sub New(rawValue As String)
    _rawValue = rawValue
    _subValues = _rawValue.Split(":")
  End Sub

  Private _rawValue As String
  Private _subValues As String()

  Public Function [Value](Optional ByVal idx As Integer = 0) As String

    If _subValues.Length < idx + 1 Then
      Return String.Empty
    End If

    Return _subValues(idx)
  End Function
End Class

''' <summary>
''' Splits a segment on every '+', so field 0 is the segment tag and the qualifier or value fields
''' follow it.
''' </summary>
Public Class EDIFactFields
  Inherits List(Of EDIFactField)

  Private _rawValue As String

  Public Sub New(rawValue As String)
    _rawValue = rawValue

    Dim fields As String() = _rawValue.Split("+")

    For Each s As String In fields
      Add(New EDIFactField(s))
    Next
  End Sub

End Class

Public Class EDIFactLine

  Public Sub New(ByVal line As String)
    ' Drops the final character as the segment terminator, so "NAD+SU+123'" is stored as
    ' "NAD+SU+123". An empty line makes Substring throw.
    _rawValue = line.Substring(0, line.Length - 1)
    _ediFields = New EDIFactFields(_rawValue)
  End Sub

  Private _rawValue As String = String.Empty
  Private _ediFields As EDIFactFields

  ''' <summary>
  ''' The tag is component 0 of field 0, so "NAD+SU:9+123" has type "NAD".
  ''' </summary>
  Public ReadOnly Property [Type]() As String
    Get
      If _ediFields.Count = 0 Then
        Return String.Empty
      End If

      Return _ediFields(0).Value(0)
    End Get
  End Property

  ''' <summary>
  ''' An out-of-range field index throws from the list indexer, while an out-of-range component
  ''' index returns an empty string.
  ''' </summary>
  Public Function GetValue(idx As Integer, Optional ByVal subIdx As Integer = 0) As String
    Return _ediFields(idx).Value(subIdx)
  End Function
End Class

Public Class EDIFactLines
  Inherits List(Of EDIFactLine)

  Public Sub New()
  End Sub

  Public Sub New(rawLines As String())
    For Each s As String In rawLines
      Add(New EDIFactLine(s))
    Next
  End Sub

  ''' <summary>
  ''' Returns the first segment whose tag matches and, when a qualifier is given, whose field 1
  ''' starts with it. GetLine("DTM", "137") therefore matches "DTM+137:...". It throws instead of
  ''' returning Nothing, so callers never check for Nothing.
  ''' </summary>
  Public Function GetLine(ByVal type As String, Optional ByVal subType As String = "") As EDIFactLine
    For Each ediLine As EDIFactLine In Me
      If ediLine.Type = type Then
        If String.IsNullOrEmpty(subType) Then
          Return ediLine
        ElseIf ediLine.GetValue(1) = subType Then
          Return ediLine
        End If
      End If
    Next

    Throw New Exception($"Cannot find line [{type}] in EDI Message Lines")
  End Function

End Class
