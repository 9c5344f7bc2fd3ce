Imports Obtaza.Connect
Imports Xunit

Public Class SmokeTests
    <Fact>
    Public Sub SessionOpens()
        Using db As New ShopDatabase()
            Assert.Equal(1, Component.ActiveCompanyId)
        End Using
    End Sub
End Class
