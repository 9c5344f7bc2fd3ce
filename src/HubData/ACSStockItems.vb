Namespace HubData.BusinessObjects

    ''' <summary>
    ''' Stock items read from the Connections Hub.
    ''' </summary>
    Public Class ACSStockItems
        Inherits List(Of ACSStockItem)

#Region "Public Methods"

        ''' <summary>
        ''' Every item in the hub, in the order stored, each with its barcodes. The hub data
        ''' server must have been set up by Component.InitializeDataServer.
        ''' </summary>
        Public Shared Function GetAllItems() As ACSStockItems
            Dim server = Component.HubDataServer
            Dim result As New ACSStockItems
            Dim byId As New Dictionary(Of Long, ACSStockItem)

            For Each row As DataRow In server.Query("select i.ACSStockItemID, i.ItemCode, i.ItemDescription, i.DepartmentCode, i.SupplierCode, s.IsCentralBilling, s.CentralBillingCode " &
                                                    "from ACSStockItem i left join ACSSupplier s on s.SupplierCode = i.SupplierCode order by i.ACSStockItemID").Rows
                Dim item As New ACSStockItem(row)
                result.Add(item)
                byId(CLng(row("ACSStockItemID"))) = item
            Next

            For Each row As DataRow In server.Query("select ACSStockItemID, BarCode, BarCodeTypeID from ACSStockItemBarCode order by ACSStockItemBarCodeID").Rows
                Dim item As ACSStockItem = Nothing
                If Not IsDBNull(row("ACSStockItemID")) AndAlso byId.TryGetValue(CLng(row("ACSStockItemID")), item) Then
                    item.AddBarCode(New ACSStockItemBarCode(row))
                End If
            Next

            Return result
        End Function

#End Region

    End Class

End Namespace
