' Stand-in for the host's till (DTS) library: supplier price-history files staged by the till.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>The shop's staged price-history files (table DTSPurchasePriceHistory).</summary>
    Public Class DTSPurchasePriceHistories
        Inherits PersistentCollection(Of DTSPurchasePriceHistory)

        Public Function LoadByShop(ByVal shopCode As String) As Boolean
            Return LoadWhere("ShopCode = @p0", shopCode)
        End Function

        ''' <summary>Deletes the staged file and its lines (in the open transaction, if any); the list stays as it is.</summary>
        Public Shadows Sub Delete(ByVal purchasePriceHistoryID As Long)
            DataServer.Execute("delete from [DTSPurchasePriceHistoryLine] where PurchasePriceHistoryID = @p0", purchasePriceHistoryID)
            MyBase.Delete(purchasePriceHistoryID)
        End Sub

    End Class

    Public Class DTSPurchasePriceHistory
        Inherits PersistentObject

        Private _lines As DTSPurchasePriceHistoryLines

        Public Sub New()
            MyBase.New("DTSPurchasePriceHistory", "PurchasePriceHistoryID")
        End Sub

        Public Property PurchasePriceHistoryID As Long
        Public Property ShopCode As String
        Public Property SupplierReference As String
        Public Property ImportDateTime As Date
        Public Property FileType As Integer
        Public Property FileTypeDescription As String

        ''' <summary>The file's staged lines, loaded by its key on first use.</summary>
        Public ReadOnly Property Lines As DTSPurchasePriceHistoryLines
            Get
                If _lines Is Nothing Then
                    _lines = New DTSPurchasePriceHistoryLines
                    _lines.LoadByFile(PurchasePriceHistoryID)
                End If
                Return _lines
            End Get
        End Property

    End Class

    Public Class DTSPurchasePriceHistoryLines
        Inherits PersistentCollection(Of DTSPurchasePriceHistoryLine)

        Friend Function LoadByFile(ByVal purchasePriceHistoryID As Long) As Boolean
            Return LoadWhere("PurchasePriceHistoryID = @p0", purchasePriceHistoryID)
        End Function

    End Class

    Public Class DTSPurchasePriceHistoryLine
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSPurchasePriceHistoryLine", "PurchasePriceHistoryLineID")
        End Sub

        Public Property PurchasePriceHistoryLineID As Long
        Public Property PurchasePriceHistoryID As Long
        Public Property SupplierReference As String
        Public Property ItemBarcode1 As String
        Public Property ItemBarcode2 As String
        Public Property ItemBarcode3 As String
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property Department As String
        Public Property SubDepartment As String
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
        ''' <summary>Date.MinValue when the till gave none (at or below MyDateTime.MinValue: not given).</summary>
        Public Property PromoStartDate As Date
        Public Property PromoEndDate As Date
    End Class

End Namespace
