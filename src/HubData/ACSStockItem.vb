Namespace HubData.BusinessObjects

    ''' <summary>
    ''' A stock item held in the Connections Hub, with its barcodes and its supplier's
    ''' central-billing details.
    ''' </summary>
    Public Class ACSStockItem

#Region "Data Elements"

        Private ReadOnly _supplierCode As String
        Private ReadOnly _isCentralBilling As Boolean
        Private ReadOnly _centralBillingCode As String
        Private ReadOnly _barCodes As New List(Of ACSStockItemBarCode)

#End Region

#Region "Properties"

        Public ReadOnly Property ItemCode() As String

        Public ReadOnly Property ItemDescription() As String

        ''' <summary>
        ''' Hub items carry a department only, no sub-department.
        ''' </summary>
        Public ReadOnly Property DepartmentCode() As String

        ''' <summary>
        ''' The item's barcodes in the order they were stored.
        ''' </summary>
        Public ReadOnly Property BarCodes() As IEnumerable(Of ACSStockItemBarCode)
            Get
                Return _barCodes
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Built from a row of the ACSStockItem table joined to its ACSSupplier row (if any).
        ''' </summary>
        Friend Sub New(ByVal row As DataRow)
            ItemCode = TextValue(row("ItemCode"))
            ItemDescription = TextValue(row("ItemDescription"))
            DepartmentCode = TextValue(row("DepartmentCode"))
            _supplierCode = TextValue(row("SupplierCode"))
            _isCentralBilling = Not IsDBNull(row("IsCentralBilling")) AndAlso CBool(row("IsCentralBilling"))
            _centralBillingCode = TextValue(row("CentralBillingCode"))
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' The hub code of the item's supplier.
        ''' </summary>
        Public Function GetSupplierCode() As String
            Return _supplierCode
        End Function

        ''' <summary>
        ''' True when the item's supplier is billed centrally. A supplier code with no hub
        ''' supplier record is not.
        ''' </summary>
        Public Function IsCentralBillingSupplier() As Boolean
            Return _isCentralBilling
        End Function

        ''' <summary>
        ''' The code the item's supplier is billed under centrally; empty when it has none.
        ''' </summary>
        Public Function GetCentralBillingCode() As String
            Return _centralBillingCode
        End Function

#End Region

#Region "Methods - Misc"

        Friend Sub AddBarCode(ByVal barCode As ACSStockItemBarCode)
            _barCodes.Add(barCode)
        End Sub

        ''' <summary>
        ''' A stored text value, with NULL read as an empty string.
        ''' </summary>
        Friend Shared Function TextValue(ByVal value As Object) As String
            If IsDBNull(value) Then Return String.Empty
            Return CStr(value)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' One barcode of a hub stock item.
    ''' </summary>
    Public Class ACSStockItemBarCode

        Public ReadOnly Property BarCode() As String

        ''' <summary>
        ''' 1 for the item's first barcode, 2 for the second.
        ''' </summary>
        Public ReadOnly Property BarCodeTypeID() As Integer

        Friend Sub New(ByVal row As DataRow)
            BarCode = ACSStockItem.TextValue(row("BarCode"))
            BarCodeTypeID = If(IsDBNull(row("BarCodeTypeID")), 0, CInt(row("BarCodeTypeID")))
        End Sub

    End Class

End Namespace
