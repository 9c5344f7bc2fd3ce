Imports System.IO
Imports Obtaza.Connect
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A new shop database in a temporary folder, opened as the host does, with one company (ID 1) and
''' its parameters; each test class makes its own and deletes it when done.
''' </summary>
Public Class ShopDatabase
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dts-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New(Optional ByVal partner As ACSFranchisePartners = ACSFranchisePartners.VALVIDOR, Optional ByVal retail As ACSRetailPartners = ACSRetailPartners.MELREZA)
        Directory.CreateDirectory(Path.Combine(Folder, "archive"))
        Dim server As New Obtaza.Connect.Database.DataServer(Path.Combine(Folder, "shop.db"))
        server.Execute("insert into Company values (1, 'Test Shop', @p0, @p1, '', 'Wholesaler', 'Till')", partner, retail)
        server.Execute("insert into FCParameter (CompanyID, RetailShopCode, ClientAccountNo, AlternativeClientAccountNo, AllowStockItemFromSupplier, ArchivePath, ConnectionsHubDatabaseName, ExportPath) " &
             "values (1, 'SHOP1', 'C100', 'C100ALT', 1, @p0, 'hub.db', @p1)", Path.Combine(Folder, "archive"), Folder)
        server.Close()
        Component.OpenSession(Path.Combine(Folder, "shop.db"))
    End Sub

    Public Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Component.DataServer.Execute(sql, values)
    End Sub

    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Return Component.DataServer.ExecuteScalar(sql, values)
    End Function

    Public Function Rows(ByVal sql As String, ByVal ParamArray values() As Object) As DataRowCollection
        Return Component.DataServer.Query(sql, values).Rows
    End Function

    ''' <summary>Writes a file of the given lines into the test folder and returns its path.</summary>
    Public Function WriteFile(ByVal name As String, ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllLines(file, lines)
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Component.CloseSession()
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

End Class
