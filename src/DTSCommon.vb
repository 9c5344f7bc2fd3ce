' Resolves a product, identified by bar code or by item code, to one stock item record, and
' defines error and warning types that carry a supplier code and document number. FindStockItem
' cleans the bar code and maps the incoming supplier code to a franchise supplier code. It then
' tries bar code loads first and falls back to item-code loads chosen by the source. When several
' records match, it picks one by preference. DTSWarning adds nothing to DTSException, so a warning
' can go wherever a DTSException is expected.
Imports Obtaza.Connect.Franchise.PersistentObjects
Imports Obtaza.Connect.Franchise

Public Class DTSStockHubHelper

#Region "Public Methods"

    Public Shared Function FindStockItem(ByVal source As FCStockItemSourceEnum, ByVal barCode As String, ByVal itemCode As String, ByVal supplierCode As String) As StockItem
        barCode = Obtaza.Connect.DTS.Component.ClearBarCode(barCode)
        ' An Order source carries a direct supplier code, while every other source carries a
        ' consolidated reference, so each needs its own lookup to reach the same franchise
        ' supplier code.
        If (source = FCStockItemSourceEnum.Order) Then
            supplierCode = PersistentObjects.Suppliers.GetFCSupplierCode(supplierCode)
        Else
            supplierCode = PersistentObjects.Suppliers.GetFCSupplierCodeByConsolidatedRef(supplierCode)
        End If

        Dim foundItems As New PersistentObjects.StockItems

        If String.IsNullOrEmpty(barCode) Then
            If (source = FCStockItemSourceEnum.Order) Then
                ' Returns Nothing as soon as every load tried for the source reports failure; no
                ' further fallback is attempted.
                If Not foundItems.LoadBySupplierItemCode(itemCode, supplierCode) Then
                    Return Nothing
                End If
            ElseIf (source = FCStockItemSourceEnum.CorexOrder) Then
                ' AndAlso short-circuits here, so the supplier item code is only tried when the
                ' load by internal item code fails.
                If Not foundItems.LoadByItemCode(itemCode, supplierCode) AndAlso Not foundItems.LoadBySupplierItemCode(itemCode, supplierCode) Then
                    Return Nothing
                End If
            Else
                If Not foundItems.LoadByItemCode(itemCode, supplierCode) Then
                    Return Nothing
                End If
            End If
        Else
            ' Tries the cleaned bar code, then its DropLeadingZeroes form; only if both fail does
            ' it fall back to the same item-code loads as the no-bar-code branch.
            If Not foundItems.LoadByBarCode(barCode) AndAlso Not foundItems.LoadByBarCode(Obtaza.Connect.DTS.Component.DropLeadingZeroes(barCode)) Then
                If (source = FCStockItemSourceEnum.Order) Then
                    If Not foundItems.LoadBySupplierItemCode(itemCode, supplierCode) Then
                        Return Nothing
                    End If
                ElseIf (source = FCStockItemSourceEnum.CorexOrder) Then
                    If Not foundItems.LoadByItemCode(itemCode, supplierCode) AndAlso Not foundItems.LoadBySupplierItemCode(itemCode, supplierCode) Then
                        Return Nothing
                    End If
                Else
                    If Not foundItems.LoadByItemCode(itemCode, supplierCode) Then
                        Return Nothing
                    End If
                End If
            End If
        End If

        ' The tie-break is run in up to three passes, and each pass keeps the last match because
        ' the loops never exit early. For example, with A (Order, same supplier and bar code), B
        ' (CorexOrder, other supplier) and C (Order): pass one finds nothing, and pass two picks
        ' A.
        If foundItems.Count = 0 Then
            Return Nothing
        ElseIf foundItems.Count = 1 Then
            Return foundItems(0)
        Else
            Dim result As StockItem = Nothing

            For Each candidate As StockItem In foundItems
                ' The comparison is against the cleaned bar code and the mapped supplier code, not
                ' the raw inputs.
                If (Not String.IsNullOrEmpty(candidate.FCSupplierCode)) And (candidate.Source = FCStockItemSourceEnum.CorexOrder) Then
                    If (candidate.FCSupplierCode = supplierCode) And (candidate.BarCode = barCode) Then
                        result = candidate
                    End If
                End If
            Next

            If (result Is Nothing) Then
                For Each candidate As StockItem In foundItems
                    If (Not String.IsNullOrEmpty(candidate.FCSupplierCode)) Then
                        If (candidate.FCSupplierCode = supplierCode) And (candidate.BarCode = barCode) Then
                            result = candidate
                        End If
                    End If
                Next
            End If

            ' The last pass ignores supplier and bar code, so any CorexOrder record is preferred
            ' to the remaining ones.
            If (result Is Nothing) Then
                For Each candidate As StockItem In foundItems
                    If (candidate.Source = FCStockItemSourceEnum.CorexOrder) Then
                        result = candidate
                    End If
                Next
            End If

            If (result Is Nothing) Then
                ' With no preference met, load order decides the result.
                Return foundItems(foundItems.Count - 1)
            Else
                Return result
            End If
        End If
    End Function

#End Region

End Class

''' <summary>
''' Because DTSWarning derives from DTSException, this list can also hold warnings.
''' </summary>
Public Class DTSExceptionCollection
    Inherits List(Of DTSException)
End Class

Public Class DTSWarningCollection
    Inherits List(Of DTSWarning)
End Class

Public Class DTSException
    Inherits Exception

#Region "Constants"

#End Region

#Region "Data Elements"

    Protected _supplierCode As String
    Protected _documentNumber As String
    Private _message As String

#End Region

#Region "Properties"


    Public ReadOnly Property SupplierCode() As String
        Get
            Return _supplierCode
        End Get

    End Property

    Public ReadOnly Property DocumentNumber() As String
        Get
            Return _documentNumber
        End Get

    End Property

    ''' <summary>
    ''' The constructors never pass text to the base Exception, so this field is the only source of
    ''' the message.
    ''' </summary>
    Public Overrides ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New(ByVal supplierCode As String, ByVal documentNumber As String, ByVal ex As Exception)
        ' Only the text of ex is kept; its type, stack trace and inner exception are not stored.
        Me.New(supplierCode, documentNumber, ex.Message)
    End Sub

    Public Sub New(ByVal supplierCode As String, ByVal documentNumber As String, ByVal errorMessage As String)
        _message = errorMessage
        _supplierCode = supplierCode
        _documentNumber = documentNumber
    End Sub


#End Region

#Region "Public Methods"

    Public Sub AppendMessage(ByVal message As String)
        ' Each call adds a CRLF and then the new text, so the messages build up in call order.
        _message = String.Format("{0}{1}{2}", _message, vbCrLf, message)
    End Sub

#End Region

End Class

Public Class DTSWarning
    Inherits DTSException

#Region "Constants"

#End Region

#Region "Data Elements"

#End Region

#Region "Properties"

#End Region

#Region "Constructors"

    Public Sub New(ByVal supplierCode As String, ByVal documentNumber As String, ByVal warningMessage As String)

        ' The warning stores the same three values in the same way as the error; only its type
        ' tells the two apart.
        MyBase.New(supplierCode, documentNumber, warningMessage)
    End Sub

#End Region

#Region "Public Methods"

#End Region

End Class
