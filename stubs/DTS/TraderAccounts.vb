' Stand-in for the host's till (DTS) library: supplier (trader) accounts staged by the till.
Imports Obtaza.Connect.Database

Namespace Obtaza.Connect.DTS

    ''' <summary>The shop's staged trader accounts (table DTSTraderAccount).</summary>
    Public Class DTSTraderAccounts
        Inherits PersistentCollection(Of DTSTraderAccount)

        Public Function LoadByLedger(ByVal shopCode As String, ByVal ledger As DTSLedgerEnum) As Boolean
            Return LoadWhere("ShopCode = @p0 and Ledger = @p1", shopCode, ledger)
        End Function

    End Class

    Public Class DTSTraderAccount
        Inherits PersistentObject

        Public Sub New()
            MyBase.New("DTSTraderAccount", "TraderAccountID")
        End Sub

        Public Property TraderAccountID As Long
        Public Property ShopCode As String
        Public Property Ledger As DTSLedgerEnum
        Public Property AccountReference As String
        Public Property VALVIDORAccountNumber As String
        Public Property AccountName As String
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        Public Property AddressLine3 As String
        Public Property AddressLine4 As String
        Public Property ContactName As String
        Public Property TelephoneNo As String
        Public Property MailAddress As String
    End Class

End Namespace
