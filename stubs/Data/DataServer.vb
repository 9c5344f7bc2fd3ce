' Stand-in for the host's data server: one SQLite database file (Mono.Data.Sqlite) with one
' connection and at most one open transaction, shared by every persistent object.
Imports System.Data.SqlClient
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Obtaza.Connect.Database

    Public Class DataServer

        Private ReadOnly _connection As SqliteConnection
        Private _transaction As SqliteTransaction

        ''' <summary>
        ''' Opens the database file; a new (empty) file gets the schema, by default the shop's.
        ''' </summary>
        Public Sub New(ByVal databaseFile As String, Optional ByVal schemaSql As String = Nothing)
            Me.DatabaseFile = Path.GetFullPath(databaseFile)
            ConnectionString = String.Format("Data Source={0};Version=3", Me.DatabaseFile)
            _connection = New SqliteConnection(ConnectionString)
            _connection.Open()
            If CLng(ExecuteScalar("select count(*) from sqlite_master where type='table'")) = 0 Then
                Using cmd As IDbCommand = PrepareTextCommand(If(schemaSql, ShopSchema()))
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Public ReadOnly Property DatabaseFile As String
        Public ReadOnly Property ConnectionString As String

        Public ReadOnly Property ActiveConnection As IDbConnection
            Get
                Return _connection
            End Get
        End Property

        ''' <summary>The open transaction, or Nothing when none is open.</summary>
        Public ReadOnly Property ActiveTransaction As IDbTransaction
            Get
                Return _transaction
            End Get
        End Property

        Public Sub BeginTransaction()
            If _transaction Is Nothing Then _transaction = _connection.BeginTransaction()
        End Sub

        Public Sub Commit()
            If _transaction Is Nothing Then Return
            _transaction.Commit()
            _transaction = Nothing
        End Sub

        ''' <summary>Undoes every write since BeginTransaction; harmless when none is open.</summary>
        Public Sub Rollback()
            If _transaction Is Nothing Then Return
            Try
                _transaction.Rollback()
            Finally
                _transaction = Nothing
            End Try
        End Sub

        Public Sub Close()
            Rollback()
            _connection.Close()
        End Sub

        ''' <summary>A text command on the connection, joined to the open transaction.</summary>
        Public Function PrepareTextCommand(ByVal sql As String) As IDbCommand
            Dim cmd As IDbCommand = _connection.CreateCommand()
            cmd.CommandText = sql
            cmd.Transaction = _transaction
            Return cmd
        End Function

        ''' <summary>
        ''' A SQL Server stored-procedure command. The host's procedures live in its SQL Server
        ''' database, which does not run here: the SqlClient command cannot take this SQLite
        ''' connection, so the call fails as it would with no server.
        ''' </summary>
        Public Function PrepareSPCommand(ByVal spName As String) As SqlCommand
            Dim cmd As New SqlCommand(spName) With {.CommandType = CommandType.StoredProcedure}
            cmd.Connection = CType(CObj(_connection), SqlConnection)
            Return cmd
        End Function

        ''' <summary>Runs the command and returns its first result set.</summary>
        Public Function FillDataTable(ByVal cmd As IDbCommand) As DataTable
            Dim table As New DataTable
            Using reader As IDataReader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
            Return table
        End Function

        ''' <summary>Runs sql with its values bound in order to @p0, @p1, ...</summary>
        Public Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using cmd As IDbCommand = PrepareCommand(sql, values)
                Return FillDataTable(cmd)
            End Using
        End Function

        Public Function Execute(ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using cmd As IDbCommand = PrepareCommand(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd As IDbCommand = PrepareCommand(sql, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Private Function PrepareCommand(ByVal sql As String, ByVal values() As Object) As IDbCommand
            Dim cmd As IDbCommand = PrepareTextCommand(sql)
            For i As Integer = 0 To values.Length - 1
                AddParameter(cmd, "@p" & i, values(i))
            Next
            Return cmd
        End Function

        Public Shared Sub AddParameter(ByVal cmd As IDbCommand, ByVal name As String, ByVal value As Object)
            Dim p As IDbDataParameter = cmd.CreateParameter()
            p.ParameterName = name
            If value IsNot Nothing AndAlso value.GetType().IsEnum Then value = Convert.ToInt64(value)
            If TypeOf value Is Decimal Then value = CDbl(value)
            p.Value = If(value, DBNull.Value)
            cmd.Parameters.Add(p)
        End Sub

        ''' <summary>The shop schema: every Schema/*.sql file shipped with the stand-in.</summary>
        Private Shared Function ShopSchema() As String
            Dim asm = GetType(DataServer).Assembly
            Dim text As New Text.StringBuilder
            For Each name As String In asm.GetManifestResourceNames().Where(Function(n) n.StartsWith("Schema.")).OrderBy(Function(n) n)
                Using reader As New StreamReader(asm.GetManifestResourceStream(name))
                    text.AppendLine(reader.ReadToEnd())
                End Using
            Next
            Return text.ToString()
        End Function

    End Class

End Namespace
