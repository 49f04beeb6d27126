' Stand-in for Devart dotConnect Universal's UniConnection (not served here): takes the "provider=...;"
' connection string and hands the work on to that database's ADO.NET provider: SQLite (Mono.Data.Sqlite),
' MySQL/MariaDB (MySqlConnector), PostgreSQL (Npgsql), SQL Server (the framework's SqlClient). No Oracle
' provider is served here, so an Oracle connection fails at Open with a UniException.
Imports System.Data
Imports System.Data.Common

Namespace Global.Devart.Data.Universal
    Public Class UniConnection
        Implements IDisposable

        Friend ReadOnly Provider As String
        Private ReadOnly providerConnectionValue As DbConnection
        Private ReadOnly sqliteJournalMode As String
        ' Provider commands run on this connection; Close disposes them, as SQLite cannot close over live statements.
        Friend ReadOnly OpenCommands As New List(Of DbCommand)

        Public Sub New(connectionString As String)
            Dim given As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            If given.ContainsKey("provider") Then Provider = given("provider").ToString().Trim().ToLowerInvariant()
            given.Remove("provider")
            Select Case Provider
                Case "sqlite"
                    Dim b As New Mono.Data.Sqlite.SqliteConnectionStringBuilder
                    ' Mono's provider knows fewer journal modes (no WAL): the mode is set by PRAGMA at Open.
                    If given.ContainsKey("journal mode") Then
                        sqliteJournalMode = given("journal mode").ToString()
                        given.Remove("journal mode")
                    End If
                    CopyKeys(given, b)
                    ' A missing database file is an error unless the string asks for it to be created.
                    If Not b.ContainsKey("FailIfMissing") Then b("FailIfMissing") = "True"
                    providerConnectionValue = New Mono.Data.Sqlite.SqliteConnection(b.ConnectionString)
                Case "mysql"
                    Dim b As New MySqlConnector.MySqlConnectionStringBuilder
                    CopyKeys(given, b)
                    providerConnectionValue = New MySqlConnector.MySqlConnection(b.ConnectionString)
                Case "postgresql"
                    Dim b As New Npgsql.NpgsqlConnectionStringBuilder
                    If given.ContainsKey("schema") Then
                        b.SearchPath = given("schema").ToString()
                        given.Remove("schema")
                    End If
                    CopyKeys(given, b)
                    providerConnectionValue = New Npgsql.NpgsqlConnection(b.ConnectionString)
                Case "sql server"
                    Dim b As New System.Data.SqlClient.SqlConnectionStringBuilder
                    CopyKeys(given, b)
                    providerConnectionValue = New System.Data.SqlClient.SqlConnection(b.ConnectionString)
            End Select
        End Sub

        ' Options of the given string that the provider does not know are left out.
        Private Shared Sub CopyKeys(given As DbConnectionStringBuilder, target As DbConnectionStringBuilder)
            For Each key As String In given.Keys
                Try
                    target(key) = given(key)
                Catch ex As ArgumentException
                End Try
            Next
        End Sub

        Friend ReadOnly Property ProviderConnection As DbConnection
            Get
                If providerConnectionValue Is Nothing Then
                    Throw New UniException($"No ADO.NET provider for ""{Provider}"" is available here.")
                End If
                Return providerConnectionValue
            End Get
        End Property

        Public Sub Open()
            UniException.Wrap(Function()
                                  ProviderConnection.Open()
                                  If sqliteJournalMode IsNot Nothing AndAlso
                                     System.Text.RegularExpressions.Regex.IsMatch(sqliteJournalMode, "^[A-Za-z]+$") Then
                                      Using cmd = ProviderConnection.CreateCommand()
                                          cmd.CommandText = $"PRAGMA journal_mode={sqliteJournalMode}"
                                          cmd.ExecuteNonQuery()
                                      End Using
                                  End If
                                  Return True
                              End Function)
        End Sub

        Public Sub Close()
            For Each cmd In OpenCommands
                cmd.Dispose()
            Next
            OpenCommands.Clear()
            If providerConnectionValue IsNot Nothing Then providerConnectionValue.Close()
        End Sub

        Public Function CreateCommand() As UniCommand
            Return New UniCommand("", Me)
        End Function

        Public Function GetSchema() As DataTable
            Return UniException.Wrap(Function() ProviderConnection.GetSchema())
        End Function

        ''' <summary>
        ''' Tables, Columns, Indexes and IndexColumns come in one form per provider, with the restrictions and
        ''' column names of UniSchema; other collections are the provider's own.
        ''' </summary>
        Public Function GetSchema(collectionName As String, restrictionValues As String()) As DataTable
            Dim sql As String = UniSchema.Query(Provider, collectionName)
            If sql Is Nothing Then
                Return UniException.Wrap(Function() ProviderConnection.GetSchema(collectionName, restrictionValues))
            End If
            Using cmd As New UniCommand(sql, Me)
                For i As Integer = 0 To 3
                    ' A missing, empty or "%" restriction matches all.
                    Dim r As String = If(restrictionValues IsNot Nothing AndAlso i < restrictionValues.Length, restrictionValues(i), Nothing)
                    cmd.Parameters.Add($"@p{i}", If(String.IsNullOrEmpty(r) OrElse r = "%", DBNull.Value, CObj(r))).UniDbType = UniDbType.VarChar
                Next
                Dim result As New DataTable(collectionName)
                Using reader = cmd.ExecuteReader()
                    For c As Integer = 0 To reader.FieldCount - 1
                        result.Columns.Add(reader.GetName(c), GetType(Object))
                    Next
                    Dim values(reader.FieldCount - 1) As Object
                    While reader.Read()
                        reader.GetValues(values)
                        result.Rows.Add(values)
                    End While
                End Using
                If Provider = "sqlite" AndAlso collectionName.ToLowerInvariant() = "columns" Then UniSchema.SplitSQLiteTypes(result)
                Return result
            End Using
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
            If providerConnectionValue IsNot Nothing Then providerConnectionValue.Dispose()
        End Sub
    End Class
End Namespace
