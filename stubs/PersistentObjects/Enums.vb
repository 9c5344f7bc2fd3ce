' Stand-in for the host's persistent-object enums (stock sources, confirmations, document and unit types).

Namespace Obtaza.Connect.Franchise.PersistentObjects

    ''' <summary>
    ''' Where a stock item came from (column SourceID), also the look-up source of FindStockItem.
    ''' Till imports store 0; supplier files store 1; the Connections Hub is 4.
    ''' </summary>
    Public Enum FCStockItemSourceEnum
        Connect = 0
        Supplier = 1
        Invoice = 2
        Invoicing = 2
        Order = 3
        ''' <summary>Imported from the Connections Hub (hub items are never changed by till data).</summary>
        DTS = 4
        Hub = 4
        ConnectionHub = 4
        ''' <summary>Price-history items: never removed by the stock clean-up.</summary>
        PriceHistory = 5
        DTSPriceHistory = 5
        CorexOrder = 6
        DeliveriesAndInvoicesToShops = 7
        Delivery = 8
        EDIImport = 9
        Foodmarket_Shrinkwrap = 10
        NISAImportFile = 11
    End Enum

    ''' <summary>Which import recorded a stock-item confirmation (column ConfirmationSourceID).</summary>
    Public Enum FCStockItemConfirmationSourceEnum
        ConnectDT = 1
        EPOS = 2
        DTS = 3
        DTSItem = 4
        SupplierInvoice = 5
        Invoice = 6
        PurchaseInvoiceLine = 7
        CreditNote = 8
        IntegrationFile = 9
        SupplierAccounts = 10
        Validation = 11
    End Enum

    ''' <summary>What a confirmation asks for (column ConfirmationTypeID); None = no confirmation.</summary>
    Public Enum FCStockItemConfirmationTypeEnum
        None = 0
        NominalChanged = 1
        NominalChange = 1
        NewItem = 2
        NewStockItem = 2
        CatPerNominal = 3
    End Enum

    ''' <summary>What the import did to the item (column ConfirmationActionID).</summary>
    Public Enum FCStockItemConfirmationActionEnum
        None = 0
        INUPDATE = 1
        Update = 2
        Add = 3
        AddNewItem = 4
        ItemAdded = 5
        NewItem = 6
        NewSourceItem = 7
        CreatedByFMDTS = 8
        Change = 9
        StockItemChanged = 10
        ExistingItemChanged = 11
        PurchaseOrder = 12
    End Enum

    ''' <summary>
    ''' Document type, the stored FCDocumentTypeID code: every importer's name for an invoice
    ''' (or delivery) is 1, for a credit (or return) 2.
    ''' </summary>
    Public Enum FCDocumentTypeEnum
        Invoice = 1
        SupplierInvoice = 1
        PurchaseOrder = 1
        Credit = 2
        CreditNote = 2
        SupplierCreditNote = 2
        PurchaseReturn = 2
    End Enum

    ''' <summary>How a document line's quantity and price are expressed (column UnitIdentifier).</summary>
    Public Enum FCDocumentLineUnitIdentifier
        Unit = 1
        [Case] = 2
        CasesAndUnits = 3
        UnitPrice = 4
        UseCasePrice = 5
        UnitBarCodeItemCode = 6
        UnitBarCodeBarCode = 7
    End Enum

    ''' <summary>Nominal assignment of imported invoice lines: from the wholesaler mapping.</summary>
    Public Enum FCInvoiceImportNominalMapSource
        Wholesaler = 1
        WholesalerMapping = 1
    End Enum

    ''' <summary>Which supplier code a stock item's barcode holds (1 = first barcode, 2 = second).</summary>
    Public Enum FCStockItemBarCodeType
        SupplierBarCode = 1
        SupplierProductCode = 2
    End Enum

End Namespace

Namespace Obtaza.Connect.Database

    ''' <summary>The data layer's copy of the document type: same codes as PersistentObjects.FCDocumentTypeEnum.</summary>
    Public Enum FCDocumentTypeEnum
        Invoice = 1
        Credit = 2
    End Enum

End Namespace
