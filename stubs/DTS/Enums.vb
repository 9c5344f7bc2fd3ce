' Stand-in for the host's till (DTS) library: the staging-table enums.

Namespace Obtaza.Connect.DTS

    ''' <summary>The message a staged document came with (column Message of the staged headers).</summary>
    Public Enum DTSMessageEnum
        None = 0
        NewPurchaseOrder = 1
    End Enum

    ''' <summary>Which way a staged document travels (column Direction of the staged headers).</summary>
    Public Enum DTSDirectionEnum
        SHOP = 0
        Upload = 1
    End Enum

    ''' <summary>The ledger of a staged trader account (column Ledger).</summary>
    Public Enum DTSLedgerEnum
        Creditors = 0
    End Enum

    ''' <summary>How a stock item's barcode was typed (stored in StockItem.BarCodeTypeID).</summary>
    Public Enum BarCodeTypeEnum
        EAN = 1
        User = 2
    End Enum

End Namespace
