' Stand-in for the host's persistent objects: supplier invoices, invoices/credits, deliveries (purchase orders) and price history.
Imports Obtaza.Connect.Database
Imports Obtaza.Data.Core

Namespace Obtaza.Connect.Franchise.PersistentObjects

    ''' <summary>A document header with a supplier (invoice/credit or purchase order).</summary>
    Public Interface IFCDocument
        ReadOnly Property SupplierInfo As Supplier
    End Interface

    ''' <summary>A document line (invoice/credit line or purchase order line).</summary>
    Public Interface IFCDocumentLine
        ReadOnly Property ParentDocument As IFCDocument
    End Interface

    ''' <summary>Rules shared by documents and their lines.</summary>
    Friend Module DocumentRules

        ''' <summary>The supplier with that FC code; a blank supplier when there is none, so its code reads "".</summary>
        Function SupplierOf(ByVal fcSupplierCode As String) As Supplier
            Dim list As New Suppliers
            Return If(list.LoadByFCSupplierCode(fcSupplierCode), list(0), New Supplier)
        End Function

        ''' <summary>The stored row of that key as an object of the list's type, or Nothing.</summary>
        Function FetchByKey(Of T As {PersistentObject, New})(ByVal id As Long) As T
            Dim sample As New T
            Dim list As New PersistentCollection(Of T)
            list.LoadBySQL(String.Format("select * from [{0}] where [{1}] = @p0", sample.TableName, sample.KeyName), id)
            Return list.FirstOrDefault()
        End Function

        ''' <summary>
        ''' Document numbers compare trimmed and in any case (importers store some upper-cased and
        ''' check them as read from the file).
        ''' </summary>
        Function DocumentNumberExists(ByVal table As String, ByVal documentNumber As String) As Boolean
            Return CLng(Obtaza.Connect.Component.DataServer.ExecuteScalar(
                String.Format("select count(*) from [{0}] where CompanyID = @p0 and upper(trim(DocumentNumber)) = upper(trim(@p1))", table),
                Obtaza.Connect.Component.ActiveCompanyId, If(documentNumber, String.Empty))) > 0
        End Function

    End Module

#Region "Supplier invoices"

    ''' <summary>Imported wholesaler invoice files (table FCSupplierInvoice).</summary>
    Public Class SupplierInvoices
        Inherits PersistentCollection(Of SupplierInvoice)

        ''' <summary>True when the company already has a supplier invoice with that number.</summary>
        Public Function InvoiceNumberExists(ByVal invoiceNo As String) As Boolean
            Return DocumentNumberExists("FCSupplierInvoice", invoiceNo)
        End Function

        ''' <summary>True when a file of that name (without path, any case) was already imported.</summary>
        Public Function IsFileAlreadyImported(ByVal fileName As String) As Boolean
            Return CLng(DataServer.ExecuteScalar("select count(*) from FCSupplierInvoice where CompanyID = @p0 and lower(SourceFileName) = lower(@p1)",
                                                 Obtaza.Connect.Component.ActiveCompanyId, fileName)) > 0
        End Function

    End Class

    ''' <summary>One imported wholesaler file: the batch of its invoices and credits.</summary>
    Public Class SupplierInvoice
        Inherits PersistentObject

        Private _documents As InvoiceCredits

        Public Sub New()
            MyBase.New("FCSupplierInvoice", "FCSupplierInvoiceID")
        End Sub

        ''' <summary>The identity; a caller may park a negative value here until the first Update inserts the row.</summary>
        Public Property FCSupplierInvoiceID As Long
        Public Property CompanyID As Integer
        Public Property DocumentNumber As String
        Public Property DocumentDate As Date
        Public Property ImportedBy As String
        Public Property ImportedDate As Date
        Public Property LoginName As String
        Public Property SourceFileName As String
        Public Property WeekNumber As String
        Public Property FCEDISupplierCode As String
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property TotalAllowance As Decimal
        Public Property ManualDiscount As Decimal

        ''' <summary>
        ''' The batch's documents: the stored ones of a saved batch (none for an unsaved or dummy
        ''' negative key), plus those added since, saved or not.
        ''' </summary>
        Public ReadOnly Property Documents As InvoiceCredits
            Get
                If _documents Is Nothing Then
                    _documents = New InvoiceCredits
                    If Not IsNew AndAlso FCSupplierInvoiceID > 0 Then
                        _documents.LoadBySQL("select * from FCInvoiceCredit where FCSupplierInvoiceID = @p0 order by FCInvoiceCreditID", FCSupplierInvoiceID)
                    End If
                End If
                Return _documents
            End Get
        End Property

        Public Sub BeginTran()
            DataServer.BeginTransaction()
        End Sub

        Public Sub CommitTran()
            DataServer.Commit()
        End Sub

        Public Sub RollBackTran()
            DataServer.Rollback()
        End Sub

        Protected Overrides Sub Validate(ByVal broken As List(Of AvDataException))
            If DocumentNumber.Trim = String.Empty Then broken.Add(New AvDataException(FieldOf("DocumentNumber"), "The invoice number is required."))
        End Sub

    End Class

#End Region

#Region "Invoices and credits"

    ''' <summary>Supplier invoices and credit notes (table FCInvoiceCredit).</summary>
    Public Class InvoiceCredits
        Inherits PersistentCollection(Of InvoiceCredit)

        ''' <summary>False when the company already has an invoice/credit with that number.</summary>
        Public Function IsDocumentNumberUnique(ByVal documentNumber As String) As Boolean
            Return Not DocumentNumberExists("FCInvoiceCredit", documentNumber)
        End Function

    End Class

    ''' <summary>
    ''' A supplier invoice or credit note. Line values: LineNetValue is before the line discount,
    ''' so a line comes to net - discount + tax; the header's TotalNetValue, TotalTaxValue and
    ''' TotalLineDiscountValue sum its lines, DocumentDiscount comes on top.
    ''' </summary>
    Public Class InvoiceCredit
        Inherits PersistentObject
        Implements IFCDocument

        Private _lines As InvoiceCreditLines

        Public Sub New()
            MyBase.New("FCInvoiceCredit", "FCInvoiceCreditID")
        End Sub

        Public Property FCInvoiceCreditID As Long
        Public Property CompanyID As Integer
        Public Property FCDocumentTypeID As Integer
        Public Property DocumentNumber As String
        Public Property DocumentDate As Date
        Public Property DeliveryDocumentNumber As String
        Public Property DeliveryDocumentDate As Date
        Public Property WeekNumber As String
        Public Property FCSupplierCode As String
        Public Property FCSupplierInvoiceID As Long
        ''' <summary>Surcharge on the document; spread over the custom analysis.</summary>
        Public Property NetValueAdjustment As Decimal
        Public Property DocumentDiscount As Decimal
        Public Property TotalLineDiscountValue As Decimal
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property ManualDiscount As Decimal
        Public Property SysNotes As String
        Public Property RecoNotes As String
        Public Property ReferencedInvoiceCreditID As Long
        Public Property ReconciledDocumentID As Long
        ''' <summary>The accounts posting reference; 0 while the document is not posted (pending).</summary>
        Public Property SageURN As Long
        Public Property LoginName As String
        Public Property MELREZAShopCode As String
        Public Property VMEShopCode As String
        ''' <summary>True when the document is posted by its custom analysis (table FCInvoiceCreditAnalysis).</summary>
        Public Property UseCustomAnalysis As Boolean

        ''' <summary>A scratch value of the importer; not stored.</summary>
        Public Property Tag As Object

        ''' <summary>The enum view of FCDocumentTypeID.</summary>
        Public Property DocumentType As FCDocumentTypeEnum
            Get
                Return CType(FCDocumentTypeID, FCDocumentTypeEnum)
            End Get
            Set(ByVal value As FCDocumentTypeEnum)
                FCDocumentTypeID = CInt(value)
            End Set
        End Property

        Public ReadOnly Property TotalDiscountValue As Decimal
            Get
                Return TotalLineDiscountValue + DocumentDiscount
            End Get
        End Property

        Public ReadOnly Property SupplierCode As String
            Get
                Return FCSupplierCode
            End Get
        End Property

        Public ReadOnly Property VALVIDORSupplierCode As String
            Get
                Return SupplierInfo.VALVIDORSupplierCode
            End Get
        End Property

        Public ReadOnly Property SupplierInfo As Supplier Implements IFCDocument.SupplierInfo
            Get
                Return SupplierOf(FCSupplierCode)
            End Get
        End Property

        ''' <summary>The document's lines: the stored ones (by line number) plus those added since, saved or not.</summary>
        Public ReadOnly Property Lines As InvoiceCreditLines
            Get
                If _lines Is Nothing Then
                    _lines = New InvoiceCreditLines
                    If Not IsNew Then
                        _lines.LoadBySQL("select * from FCInvoiceCreditLine where FCInvoiceCreditID = @p0 order by LineNumber, FCInvoiceCreditLineID", FCInvoiceCreditID)
                    End If
                End If
                Return _lines
            End Get
        End Property

        ''' <summary>Drops the cached lines; the next read of Lines loads the stored ones.</summary>
        Public Sub RefreshLines()
            _lines = Nothing
        End Sub

        ''' <summary>Re-reads the stored lines and, for a custom-analysed document, rebuilds its analysis from them.</summary>
        Public Sub RefreshDrillDowns()
            RefreshLines()
            If UseCustomAnalysis Then WriteAnalysis()
        End Sub

        ''' <summary>Header totals from the lines, each line value rounded to pence as the import's own check does.</summary>
        Public Sub RecalculateTotals()
            TotalNetValue = Lines.Sum(Function(l) Math.Round(l.LineNetValue, 2))
            TotalTaxValue = Lines.Sum(Function(l) Math.Round(l.LineTaxValue, 2))
            TotalLineDiscountValue = Lines.Sum(Function(l) Math.Round(l.LineDiscountValue, 2))
        End Sub

        ''' <summary>
        ''' Totals the lines (as RecalculateTotals) and writes the document's custom analysis: one
        ''' row a nominal (code, cost centre, department) with its net, discount and tax, and the
        ''' document's NetValueAdjustment spread over the rows by net value.
        ''' </summary>
        Public Sub PopulateCustomAnalysis()
            RecalculateTotals()
            WriteAnalysis()
        End Sub

        Private Sub WriteAnalysis()
            DataServer.Execute("delete from FCInvoiceCreditAnalysis where FCInvoiceCreditID = @p0", FCInvoiceCreditID)
            Dim groups = Lines.GroupBy(Function(l) New With {Key l.NominalCode, Key l.CostCentre, Key l.Department}).ToList()
            Dim totalNet As Decimal = groups.Sum(Function(g) g.Sum(Function(l) l.LineNetValue))
            Dim spread As Decimal = 0
            For i As Integer = 0 To groups.Count - 1
                Dim g = groups(i)
                Dim net As Decimal = g.Sum(Function(l) l.LineNetValue)
                Dim adjustment As Decimal
                If i = groups.Count - 1 Then
                    adjustment = NetValueAdjustment - spread
                ElseIf totalNet <> 0 Then
                    adjustment = Math.Round(NetValueAdjustment * net / totalNet, 2)
                Else
                    adjustment = 0
                End If
                spread += adjustment
                DataServer.Execute("insert into FCInvoiceCreditAnalysis (FCInvoiceCreditID, NominalCode, CostCentre, Department, NominalDescription, NetValue, DiscountValue, TaxValue, AdjustmentValue) " &
                                   "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                                   FCInvoiceCreditID, g.Key.NominalCode, g.Key.CostCentre, g.Key.Department, g.First().NominalDescription,
                                   net, g.Sum(Function(l) l.LineDiscountValue), g.Sum(Function(l) l.LineTaxValue), adjustment)
            Next
        End Sub

    End Class

    ''' <summary>Lines of invoices and credits (table FCInvoiceCreditLine).</summary>
    Public Class InvoiceCreditLines
        Inherits PersistentCollection(Of InvoiceCreditLine)

        ''' <summary>Every line that uses the stock item.</summary>
        Public Function LoadByStockItemID(ByVal fcStockItemID As Long) As Boolean
            Return LoadBySQL("select * from FCInvoiceCreditLine where FCStockItemID = @p0 order by FCInvoiceCreditLineID", fcStockItemID)
        End Function

        ''' <summary>The item's lines, newest document first.</summary>
        Public Function LoadLatestByItem(ByVal fcStockItemID As Long) As Boolean
            Return LoadBySQL("select l.* from FCInvoiceCreditLine l join FCInvoiceCredit d on d.FCInvoiceCreditID = l.FCInvoiceCreditID " &
                             "where l.FCStockItemID = @p0 order by d.DocumentDate desc, l.FCInvoiceCreditLineID desc", fcStockItemID)
        End Function

        ''' <summary>
        ''' Lines of the company's pending (not yet posted, SageURN 0) documents whose nominal code,
        ''' cost centre or department differ from those of their stock item's nominal account.
        ''' </summary>
        Public Function LoadIncorrectlyMappedPending() As Boolean
            Return LoadBySQL("select l.* from FCInvoiceCreditLine l " &
                             "join FCInvoiceCredit d on d.FCInvoiceCreditID = l.FCInvoiceCreditID " &
                             "join [FCStockItem2] s on s.FCStockItemID = l.FCStockItemID " &
                             "join FCNominalAccount n on n.FCNominalAccountID = s.FCNominalAccountID " &
                             "where d.CompanyID = @p0 and ifnull(d.SageURN, 0) = 0 and (ifnull(l.NominalCode, '') <> ifnull(n.NominalCode, '') " &
                             "or ifnull(l.CostCentre, '') <> ifnull(n.CostCentre, '') or ifnull(l.Department, '') <> ifnull(n.Department, '')) " &
                             "order by l.FCInvoiceCreditLineID", Obtaza.Connect.Component.ActiveCompanyId)
        End Function

    End Class

    Public Class InvoiceCreditLine
        Inherits PersistentObject
        Implements IFCDocumentLine

        Public Sub New()
            MyBase.New("FCInvoiceCreditLine", "FCInvoiceCreditLineID")
        End Sub

        Public Property FCInvoiceCreditLineID As Long
        Public Property FCInvoiceCreditID As Long
        Public Property FCStockItemID As Long
        Public Property LineNumber As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property ItemBarcode As String
        Public Property UnitIdentifier As FCDocumentLineUnitIdentifier
        Public Property CaseQuantity As Decimal
        Public Property LineQuantity As Decimal
        Public Property ItemUnitPrice As Decimal
        ''' <summary>Quantity × price, before the line discount.</summary>
        Public Property LineNetValue As Decimal
        Public Property LineDiscountValue As Decimal
        Public Property LineDiscountPercent As Decimal
        ''' <summary>A percentage: 20 is 20 %.</summary>
        Public Property TaxRate As Decimal
        Public Property LineTaxValue As Decimal
        Public Property TaxCode As String
        Public Property TaxName As String
        Public Property IntegrationDepartment As String
        Public Property IntegrationSubDepartment As String
        Public Property IntegrationCostCentre As String
        Public Property NominalCode As String
        Public Property CostCentre As String
        Public Property Department As String
        Public Property NominalDescription As String
        Public Property LoginName As String

        ''' <summary>What the line comes to, with its sign: net - discount + tax, from the values as they are now.</summary>
        Public ReadOnly Property LineGrossValue As Decimal
            Get
                Return LineNetValue - LineDiscountValue + LineTaxValue
            End Get
        End Property

        Public ReadOnly Property StockItem As StockItem
            Get
                Dim list As New StockItems
                Return If(list.LoadBySQL("select * from [FCStockItem2] where FCStockItemID = @p0", FCStockItemID), list(0), Nothing)
            End Get
        End Property

        Public ReadOnly Property ParentDocument As IFCDocument Implements IFCDocumentLine.ParentDocument
            Get
                Return FetchByKey(Of InvoiceCredit)(FCInvoiceCreditID)
            End Get
        End Property

        ''' <summary>
        ''' Recalculates the line from quantity, price, discount % and tax rate. Called with True it
        ''' always takes the discount from the percentage; otherwise (the name of a changed field,
        ''' e.g. String.Empty) a discount given as an amount (percentage 0) is kept.
        ''' </summary>
        Public Sub RecalculateLineValues(Optional ByVal arg As Object = Nothing)
            RecalculateLineValuesForce(If(TypeOf arg Is String, CStr(arg), String.Empty), TypeOf arg Is Boolean AndAlso CBool(arg))
        End Sub

        ''' <summary>
        ''' Net = price × quantity, discount = net × discount % (with force, or when a % is set),
        ''' tax = (net - discount) × rate %, each rounded to pence; a 100 % discount makes the line free.
        ''' changedField names the field a user edited; imports pass String.Empty (derive everything).
        ''' </summary>
        Public Sub RecalculateLineValuesForce(ByVal changedField As String, ByVal force As Boolean)
            LineNetValue = Math.Round(ItemUnitPrice * LineQuantity, 2)
            If force OrElse LineDiscountPercent <> 0 Then LineDiscountValue = Math.Round(LineNetValue * LineDiscountPercent / 100, 2)
            LineTaxValue = Math.Round((LineNetValue - LineDiscountValue) * TaxRate / 100, 2)
        End Sub

    End Class

#End Region

#Region "Purchase orders (deliveries)"

    ''' <summary>Deliveries and returns (table FCPurchaseOrder, lines in FCPurchaseOrderLine).</summary>
    Public Class PurchaseOrders
        Inherits PersistentCollection(Of PurchaseOrder)

        ''' <summary>False when the company already has a delivery with that number.</summary>
        Public Function IsDocumentNumberUnique(ByVal documentNumber As String) As Boolean
            Return Not DocumentNumberExists("FCPurchaseOrder", documentNumber)
        End Function

        ''' <summary>True when a delivery was imported from a file of that name (kept in SysNotes; any case).</summary>
        Public Function IsVALVIDORDeliveryFileName(ByVal fileName As String) As Boolean
            Return CLng(DataServer.ExecuteScalar("select count(*) from FCPurchaseOrder where CompanyID = @p0 and lower(SysNotes) = lower(@p1)",
                                                 Obtaza.Connect.Component.ActiveCompanyId, fileName)) > 0
        End Function

        ''' <summary>Deletes the stored order and its lines.</summary>
        Public Shadows Sub Delete(ByVal fcPurchaseOrderID As Long)
            DataServer.Execute("delete from FCPurchaseOrderLine where FCPurchaseOrderID = @p0", fcPurchaseOrderID)
            DataServer.Execute("delete from FCPurchaseOrder where FCPurchaseOrderID = @p0", fcPurchaseOrderID)
        End Sub

    End Class

    Public Class PurchaseOrder
        Inherits PersistentObject
        Implements IFCDocument

        Private _lines As PurchaseOrderLines

        Public Sub New()
            MyBase.New("FCPurchaseOrder", "FCPurchaseOrderID")
        End Sub

        Public Property FCPurchaseOrderID As Long
        Public Property CompanyID As Integer
        Public Property FCDocumentTypeID As Integer
        Public Property DocumentNumber As String
        Public Property DocumentDate As Date
        Public Property DeliveryDocumentNumber As String
        Public Property DeliveryDocumentDate As Date
        Public Property DocumentDiscount As Decimal
        Public Property TotalLineDiscountValue As Decimal
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property FCSupplierCode As String
        Public Property ImportedBy As String
        Public Property ImportedDate As Date
        Public Property ModifiedBy As String
        Public Property ModifiedDate As Date
        Public Property OriginalLineCount As Integer
        Public Property ReconciledDocumentID As Long
        Public Property LoginName As String
        Public Property VMEShopCode As String
        Public Property SysNotes As String

        ''' <summary>The enum view of FCDocumentTypeID.</summary>
        Public Property DocumentType As FCDocumentTypeEnum
            Get
                Return CType(FCDocumentTypeID, FCDocumentTypeEnum)
            End Get
            Set(ByVal value As FCDocumentTypeEnum)
                FCDocumentTypeID = CInt(value)
            End Set
        End Property

        Public ReadOnly Property SupplierInfo As Supplier Implements IFCDocument.SupplierInfo
            Get
                Return SupplierOf(FCSupplierCode)
            End Get
        End Property

        ''' <summary>The order's lines: the stored ones (by line number) plus those added since, saved or not.</summary>
        Public ReadOnly Property Lines As PurchaseOrderLines
            Get
                If _lines Is Nothing Then
                    _lines = New PurchaseOrderLines
                    If Not IsNew Then
                        _lines.LoadBySQL("select * from FCPurchaseOrderLine where FCPurchaseOrderID = @p0 order by LineNumber, FCPurchaseOrderLineID", FCPurchaseOrderID)
                    End If
                End If
                Return _lines
            End Get
        End Property

    End Class

    Public Class PurchaseOrderLines
        Inherits PersistentCollection(Of PurchaseOrderLine)

        Public Function LoadByStockItemID(ByVal fcStockItemID As Long) As Boolean
            Return LoadBySQL("select * from FCPurchaseOrderLine where FCStockItemID = @p0 order by FCPurchaseOrderLineID", fcStockItemID)
        End Function

        ''' <summary>The item's order lines, newest order first.</summary>
        Public Function LoadLatestByItem(ByVal fcStockItemID As Long) As Boolean
            Return LoadBySQL("select l.* from FCPurchaseOrderLine l join FCPurchaseOrder o on o.FCPurchaseOrderID = l.FCPurchaseOrderID " &
                             "where l.FCStockItemID = @p0 order by o.DocumentDate desc, l.FCPurchaseOrderLineID desc", fcStockItemID)
        End Function

    End Class

    ''' <summary>A delivery line; its column ItemRSP is written by the importer's own SQL after the line is saved.</summary>
    Public Class PurchaseOrderLine
        Inherits PersistentObject
        Implements IFCDocumentLine

        Public Sub New()
            MyBase.New("FCPurchaseOrderLine", "FCPurchaseOrderLineID")
        End Sub

        Public Property FCPurchaseOrderLineID As Long
        Public Property FCPurchaseOrderID As Long
        Public Property FCStockItemID As Long
        Public Property LineNumber As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property ItemBarcode As String
        Public Property ItemUnitPrice As Decimal
        Public Property UnitIdentifier As FCDocumentLineUnitIdentifier
        Public Property CaseQuantity As Decimal
        Public Property LineQuantity As Decimal
        Public Property LineNetValue As Decimal
        Public Property LineDiscountPercent As Decimal
        Public Property LineDiscountValue As Decimal
        Public Property TaxRate As Decimal
        Public Property LineTaxValue As Decimal
        Public Property IntegrationDepartment As String
        Public Property IntegrationSubDepartment As String
        Public Property IntegrationCostCentre As String
        Public Property LoginName As String
        Public Property ModifiedBy As String
        Public Property ModifiedDate As Date

        Public ReadOnly Property ParentDocument As IFCDocument Implements IFCDocumentLine.ParentDocument
            Get
                Return FetchByKey(Of PurchaseOrder)(FCPurchaseOrderID)
            End Get
        End Property

        ''' <summary>As InvoiceCreditLine.RecalculateLineValues.</summary>
        Public Sub RecalculateLineValues(Optional ByVal arg As Object = Nothing)
            Dim force As Boolean = TypeOf arg Is Boolean AndAlso CBool(arg)
            LineNetValue = Math.Round(ItemUnitPrice * LineQuantity, 2)
            If force OrElse LineDiscountPercent <> 0 Then LineDiscountValue = Math.Round(LineNetValue * LineDiscountPercent / 100, 2)
            LineTaxValue = Math.Round((LineNetValue - LineDiscountValue) * TaxRate / 100, 2)
        End Sub

    End Class

#End Region

#Region "Price history"

    ''' <summary>Price-history files from the till (table FCStockItemPriceHistory, lines in FCStockItemPriceHistoryLine).</summary>
    Public Class PriceHistories
        Inherits PersistentCollection(Of PriceHistory)

        ''' <summary>Deletes the stored header and all its lines.</summary>
        Public Shadows Sub Delete(ByVal fcStockItemPriceHistoryID As Long)
            DataServer.Execute("delete from FCStockItemPriceHistoryLine where FCStockItemPriceHistoryID = @p0", fcStockItemPriceHistoryID)
            DataServer.Execute("delete from FCStockItemPriceHistory where FCStockItemPriceHistoryID = @p0", fcStockItemPriceHistoryID)
        End Sub

    End Class

    Public Class PriceHistory
        Inherits PersistentObject

        Private _lines As PersistentCollection(Of PriceHistoryLine)

        Public Sub New()
            MyBase.New("FCStockItemPriceHistory", "FCStockItemPriceHistoryID")
        End Sub

        Public Property FCStockItemPriceHistoryID As Long
        Public Property CompanyID As Integer
        Public Property FileType As Integer
        Public Property FileTypeDescription As String
        Public Property ImportDateTime As Date
        Public Property FCSupplierCode As String
        Public Property LoginName As String

        ''' <summary>The header's lines: the stored ones plus those added since, saved or not.</summary>
        Public ReadOnly Property Lines As PersistentCollection(Of PriceHistoryLine)
            Get
                If _lines Is Nothing Then
                    _lines = New PersistentCollection(Of PriceHistoryLine)
                    If Not IsNew Then
                        _lines.LoadBySQL("select * from FCStockItemPriceHistoryLine where FCStockItemPriceHistoryID = @p0 order by FCStockItemPriceHistoryLineID", FCStockItemPriceHistoryID)
                    End If
                End If
                Return _lines
            End Get
        End Property

    End Class

    Public Class PriceHistoryLine
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCStockItemPriceHistoryLine", "FCStockItemPriceHistoryLineID")
        End Sub

        Public Property FCStockItemPriceHistoryLineID As Long
        Public Property FCStockItemPriceHistoryID As Long
        Public Property FCStockItemID As Long
        Public Property FCSupplierCode As String
        Public Property MessageType As Integer
        Public Property Message As String
        Public Property ErrorMessage As String
        Public Property ItemCost As Decimal
        Public Property ItemPrice As Decimal
        Public Property VolumeDescription As String
        Public Property Status As Integer
        Public Property LineNumber As Integer
        Public Property UnitsInOuter As Decimal
        Public Property UnitVolumeID As Integer
        ''' <summary>Date.MinValue when the line has no promotion.</summary>
        Public Property PromotionStartDate As Date
        Public Property PromotionEndDate As Date
        Public Property LoginName As String

    End Class

#End Region

End Namespace
