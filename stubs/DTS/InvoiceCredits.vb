' Stand-in for the host's till (DTS) library: purchase invoices and credits staged by the till.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>The shop's staged invoices and credits (table DTSInvoiceCredit).</summary>
    Public Class DTSInvoiceCredits
        Inherits PersistentCollection(Of DTSInvoiceCredit)

        Public Function LoadByMessage(ByVal shopCode As String, ByVal message As DTSMessageEnum, ByVal direction As DTSDirectionEnum) As Boolean
            Return LoadWhere("ShopCode = @p0 and Message = @p1 and Direction = @p2", shopCode, message, direction)
        End Function

        ''' <summary>Deletes the staged document and its lines (in the open transaction, if any); the list stays as it is.</summary>
        Public Shadows Sub Delete(ByVal purchaseInvoiceCreditID As Long)
            DataServer.Execute("delete from [DTSInvoiceCreditLine] where PurchaseInvoiceCreditID = @p0", purchaseInvoiceCreditID)
            MyBase.Delete(purchaseInvoiceCreditID)
        End Sub

    End Class

    Public Class DTSInvoiceCredit
        Inherits PersistentObject

        Private _lines As DTSInvoiceCreditLines

        Public Sub New()
            MyBase.New("DTSInvoiceCredit", "PurchaseInvoiceCreditID")
        End Sub

        Public Property PurchaseInvoiceCreditID As Long
        Public Property ShopCode As String
        Public Property Message As DTSMessageEnum
        Public Property Direction As DTSDirectionEnum
        Public Property DocumentNumber As String
        Public Property SupplierReference As String
        Public Property DocumentDate As Date
        Public Property DeliveryDocumentDate As Date
        Public Property DeliveryDocumentNumber As String
        Public Property DocumentTypeID As Integer
        Public Property Surcharge As Decimal
        Public Property TotalNetValue As Decimal
        Public Property TotalTaxValue As Decimal
        Public Property TotalAllowance As Decimal
        Public Property SysNotes As String

        ''' <summary>The document's staged lines, loaded by its key on first use.</summary>
        Public ReadOnly Property Lines As DTSInvoiceCreditLines
            Get
                If _lines Is Nothing Then
                    _lines = New DTSInvoiceCreditLines
                    _lines.LoadByDocument(PurchaseInvoiceCreditID)
                End If
                Return _lines
            End Get
        End Property

    End Class

    Public Class DTSInvoiceCreditLines
        Inherits PersistentCollection(Of DTSInvoiceCreditLine)

        Friend Function LoadByDocument(ByVal purchaseInvoiceCreditID As Long) As Boolean
            Return LoadWhere("PurchaseInvoiceCreditID = @p0", purchaseInvoiceCreditID)
        End Function

    End Class

    Public Class DTSInvoiceCreditLine
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSInvoiceCreditLine", "PurchaseInvoiceCreditLineID")
        End Sub

        Public Property PurchaseInvoiceCreditLineID As Long
        Public Property PurchaseInvoiceCreditID As Long
        Public Property LineNumber As Integer
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property ItemBarcode As String
        Public Property UnitPrice As Decimal
        Public Property CaseQuantity As Decimal
        Public Property LineQuantity As Decimal
        Public Property LineEditTypeID As Integer
        Public Property LineNetValue As Decimal
        Public Property LineDiscountValue As Decimal
        Public Property TaxRate As Decimal
        Public Property LineTaxValue As Decimal
        Public Property Department As String
        Public Property SubDepartment As String
    End Class

End Namespace
