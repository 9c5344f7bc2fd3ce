Imports System.Data.Common
Imports System.IO

Namespace HubData

    ''' <summary>
    ''' The Connections Hub data server: a second database beside the shop's, on the same server.
    ''' </summary>
    Public Class Component

#Region "Data Elements"

        Private Shared _hubDataServer As Obtaza.Connect.Database.DataServer

#End Region

#Region "Properties"

        ''' <summary>
        ''' Nothing until InitializeDataServer has run.
        ''' </summary>
        Friend Shared ReadOnly Property HubDataServer() As Obtaza.Connect.Database.DataServer
            Get
                Return _hubDataServer
            End Get
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Opens the hub database named databaseName in the folder of the shop database that
        ''' connectionString (Data Source=&lt;file&gt;;Version=3) points at. A new hub file gets the
        ''' hub schema. A hub opened by an earlier call is closed first.
        ''' </summary>
        Public Shared Sub InitializeDataServer(ByVal connectionString As String, ByVal databaseName As String)
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim folder = Path.GetDirectoryName(Path.GetFullPath(CStr(builder("Data Source"))))

            If _hubDataServer IsNot Nothing Then _hubDataServer.Close()
            _hubDataServer = New Obtaza.Connect.Database.DataServer(Path.Combine(folder, databaseName), HubSchema())
        End Sub

#End Region

#Region "Methods - Misc"

        ''' <summary>
        ''' The CREATE TABLE statements of HubData/HubSchema.sql, shipped as an embedded resource.
        ''' </summary>
        Private Shared Function HubSchema() As String
            Using reader As New StreamReader(GetType(Component).Assembly.GetManifestResourceStream("HubData.HubSchema.sql"))
                Return reader.ReadToEnd()
            End Using
        End Function

#End Region

    End Class

End Namespace
