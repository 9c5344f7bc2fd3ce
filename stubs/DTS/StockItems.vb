' Stand-in for the host's till (DTS) library: new stock items staged by the till.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>The shop's staged stock items (table DTSStockItem), read in batches.</summary>
    Public Class DTSStockItems
        Inherits PersistentCollection(Of DTSStockItem)

        Private Const BatchSize As Integer = 500
        Private _lastStockItemID As Long

        Public Function CountByShop(ByVal shopCode As String) As Integer
            Return CInt(DataServer.ExecuteScalar("select count(*) from [DTSStockItem] where ShopCode = @p0", shopCode))
        End Function

        ''' <summary>
        ''' Clears the list and loads the shop's next batch, after the last item this list loaded:
        ''' items that failed stay staged but are not returned again, so a While Load loop ends.
        ''' </summary>
        Public Function Load(ByVal shopCode As String) As Boolean
            LoadBySQL(String.Format("select * from [DTSStockItem] where ShopCode = @p0 and StockItemID > @p1 order by StockItemID limit {0}", BatchSize),
                      shopCode, _lastStockItemID)
            If Count > 0 Then _lastStockItemID = Me(Count - 1).StockItemID
            Return Count > 0
        End Function

    End Class

    Public Class DTSStockItem
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSStockItem", "StockItemID")
        End Sub

        Public Property StockItemID As Long
        Public Property ShopCode As String
        Public Property SupplierCode As String
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property ItemBarCode As String
        Public Property DepartmentCode As String
        Public Property SubDepartmentCode As String
        Public Property BarCodeType As Integer
    End Class

End Namespace
