' Stand-in for the host's till (DTS) library: deliveries (purchase orders and returns) staged by the till.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>The shop's staged deliveries (table DTSPurchaseOrder).</summary>
    Public Class DTSPurchaseOrders
        Inherits PersistentCollection(Of DTSPurchaseOrder)

        Public Function LoadByMessage(ByVal shopCode As String, ByVal message As DTSMessageEnum, ByVal direction As DTSDirectionEnum) As Boolean
            Return LoadWhere("ShopCode = @p0 and Message = @p1 and Direction = @p2", shopCode, message, direction)
        End Function

        ''' <summary>Deletes the staged delivery and its lines (in the open transaction, if any); the list stays as it is.</summary>
        Public Shadows Sub Delete(ByVal purchaseOrderReturnID As Long)
            DataServer.Execute("delete from [DTSPurchaseOrderLine] where PurchaseOrderReturnID = @p0", purchaseOrderReturnID)
            MyBase.Delete(purchaseOrderReturnID)
        End Sub

    End Class

    Public Class DTSPurchaseOrder
        Inherits PersistentObject

        Private _lines As DTSPurchaseOrderLines

        Public Sub New()
            MyBase.New("DTSPurchaseOrder", "PurchaseOrderReturnID")
        End Sub

        Public Property PurchaseOrderReturnID As Long
        Public Property ShopCode As String
        Public Property Message As DTSMessageEnum
        Public Property Direction As DTSDirectionEnum
        Public Property OrderReturnNumber As String
        Public Property SupplierReference As String
        Public Property OrderReturnDate As Date
        Public Property DeliveryDocumentDate As Date
        Public Property DeliveryDocumentNumber As String
        Public Property DocumentTypeID As Integer
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property TotalAllowance As Decimal
        Public Property SysNotes As String

        ''' <summary>The delivery's staged lines, loaded by its key on first use.</summary>
        Public ReadOnly Property Lines As DTSPurchaseOrderLines
            Get
                If _lines Is Nothing Then
                    _lines = New DTSPurchaseOrderLines
                    _lines.LoadByOrder(PurchaseOrderReturnID)
                End If
                Return _lines
            End Get
        End Property

    End Class

    Public Class DTSPurchaseOrderLines
        Inherits PersistentCollection(Of DTSPurchaseOrderLine)

        Friend Function LoadByOrder(ByVal purchaseOrderReturnID As Long) As Boolean
            Return LoadWhere("PurchaseOrderReturnID = @p0", purchaseOrderReturnID)
        End Function

    End Class

    Public Class DTSPurchaseOrderLine
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSPurchaseOrderLine", "PurchaseOrderReturnLineID")
        End Sub

        Public Property PurchaseOrderReturnLineID As Long
        Public Property PurchaseOrderReturnID As Long
        Public Property LineNumber As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property ItemBarcode As String
        Public Property UnitPrice As Decimal
        Public Property CaseQuantity As Decimal
        Public Property LineQuantity As Decimal
        Public Property LineNetValue As Decimal
        Public Property LineDiscountValue As Decimal
        ''' <summary>The till's tax code or rate (HendersonTech sends an integration code).</summary>
        Public Property TaxRate As Decimal
        Public Property LineTaxValue As Decimal
        Public Property Department As String
        Public Property SubDepartment As String
        Public Property ItemRSP As Decimal
    End Class

End Namespace
