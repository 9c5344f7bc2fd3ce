' Stand-in for the host's persistent objects: stock items, old stock items and stock-item confirmations.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.Franchise.PersistentObjects

    ''' <summary>The company's stock items (table FCStockItem2).</summary>
    Public Class StockItems
        Inherits PersistentCollection(Of StockItem)

        ''' <summary>Items with that (already cleaned) barcode; several may share one.</summary>
        Public Function LoadByBarCode(ByVal barCode As String) As Boolean
            Return LoadWhere("BarCode = @p0", barCode)
        End Function

        Public Function LoadByItemCode(ByVal itemCode As String, ByVal supplierCode As String) As Boolean
            Return LoadWhere("ItemCode = @p0 and FCSupplierCode = @p1", itemCode, supplierCode)
        End Function

        Public Function LoadBySupplierItemCode(ByVal supplierItemCode As String, ByVal supplierCode As String) As Boolean
            Return LoadWhere("SupplierItemCode = @p0 and FCSupplierCode = @p1", supplierItemCode, supplierCode)
        End Function

    End Class

    Public Class StockItem
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCStockItem2", "FCStockItemID")
        End Sub

        Public Property FCStockItemID As Long
        Public Property CompanyID As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property SupplierItemCode As String
        Public Property SupplierItemDescription As String
        Public Property FCSupplierCode As String
        Public Property BarCode As String
        Public Property BarCodeTypeID As Integer
        Public Property SourceID As Integer
        Public Property FCNominalAccountID As Long
        Public Property IgnoreChanges As Boolean
        Public Property LoginName As String

        ''' <summary>The enum view of SourceID.</summary>
        Public Property Source As FCStockItemSourceEnum
            Get
                Return CType(SourceID, FCStockItemSourceEnum)
            End Get
            Set(ByVal value As FCStockItemSourceEnum)
                SourceID = CInt(value)
            End Set
        End Property

        ''' <summary>The item's nominal account; Nothing when it has none or the account is gone.</summary>
        Public ReadOnly Property NominalInfo As NominalAccount
            Get
                Return NominalAccounts.FetchByID(FCNominalAccountID)
            End Get
        End Property

        ''' <summary>The item as a person knows it: its codes, barcode and description.</summary>
        Public ReadOnly Property DisplayText As String
            Get
                Dim parts = {If(ItemCode <> "", ItemCode, SupplierItemCode), BarCode, If(ItemDescription <> "", ItemDescription, SupplierItemDescription)}
                Return String.Join(" - ", parts.Where(Function(p) Not String.IsNullOrEmpty(p)))
            End Get
        End Property

    End Class

    ''' <summary>The company's stock items of the old layout (table FCStockItem), moved to FCStockItem2 once.</summary>
    Public Class StockItems_OLD
        Inherits PersistentCollection(Of StockItem_OLD)

        Private Const ToTransfer As String = "CompanyID = @p0 and NewStock_Transferred = 0"

        Public Function NewStock_CountByCompany() As Integer
            Return CInt(DataServer.ExecuteScalar("select count(*) from [FCStockItem] where " & ToTransfer, Obtaza.Connect.Component.ActiveCompanyId))
        End Function

        ''' <summary>The next (at most) 100 old items not transferred yet.</summary>
        Public Function NewStock_LoadTop100ToTransfer() As Boolean
            Return LoadBySQL("select * from [FCStockItem] where " & ToTransfer & " order by FCStockItemID limit 100", Obtaza.Connect.Component.ActiveCompanyId)
        End Function

    End Class

    Public Class StockItem_OLD
        Inherits PersistentObject

        Private _barCodes As List(Of StockItemBarcode)

        Public Sub New()
            MyBase.New("FCStockItem", "FCStockItemID")
        End Sub

        Public Property FCStockItemID As Long
        Public Property SourceID As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property SupplierItemCode As String
        Public Property SupplierItemDescription As String
        Public Property FCNominalAccountID As Long
        Public Property NewStock_Transferred As Boolean
        Public Property NewStock_NewID As Long
        Public Property NewStock_TransferError As String

        ''' <summary>The barcodes attached to the old item (table FCStockItemBarcode).</summary>
        Public ReadOnly Property BarCodes As List(Of StockItemBarcode)
            Get
                If _barCodes Is Nothing Then
                    Dim list As New PersistentCollection(Of StockItemBarcode)
                    list.LoadBySQL("select * from [FCStockItemBarcode] where FCStockItemID = @p0 order by FCStockItemBarcodeID", FCStockItemID)
                    _barCodes = list
                End If
                Return _barCodes
            End Get
        End Property

        Public ReadOnly Property NominalInfo As NominalAccount
            Get
                Return NominalAccounts.FetchByID(FCNominalAccountID)
            End Get
        End Property

    End Class

    Public Class StockItemBarcode
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCStockItemBarcode", "FCStockItemBarcodeID")
        End Sub

        Public Property FCStockItemBarcodeID As Long
        Public Property BarCode As String
        Public Property BarCodeTypeID As Integer

    End Class

    ''' <summary>Changes to stock items waiting for the user's confirmation (table FCStockItemConfirmation).</summary>
    Public Class StockItemConfirmations
        Inherits PersistentCollection(Of StockItemConfirmation)

        Public Function LoadByStockItemID(ByVal fcStockItemID As Long) As Boolean
            Return LoadWhere("FCStockItemID = @p0", fcStockItemID)
        End Function

    End Class

    Public Class StockItemConfirmation
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("FCStockItemConfirmation", "FCStockItemConfirmationID")
        End Sub

        Public Property FCStockItemConfirmationID As Long
        Public Property CompanyID As Integer
        Public Property LoginName As String
        Public Property FCStockItemID As Long
        Public Property FCDocumentLineID As Long
        Public Property ConfirmationSourceID As FCStockItemConfirmationSourceEnum
        Public Property ConfirmationTypeID As FCStockItemConfirmationTypeEnum
        Public Property ConfirmationActionID As FCStockItemConfirmationActionEnum
        Public Property ChangedDep As String
        Public Property ChangedSubDep As String
        Public Property ChangedCC As String
        Public Property ChangedDepDescr As String
        Public Property ChangedNominalID As Long

    End Class

End Namespace
