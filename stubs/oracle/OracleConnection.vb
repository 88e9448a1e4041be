' Stand-in for Oracle's OracleConnection, for running SIM Licensed Client here without an Oracle client or server.
' It takes HOST, PORT, SERVICE_NAME, User Id and Password out of the Oracle connection string and opens a
' PostgreSQL connection (Npgsql) with them, so a PostgreSQL server stands in for the Oracle server.
' On Windows the real Oracle client package takes its place.
Public Class OracleConnection
    Implements IDbConnection

    Private ReadOnly conexao As IDbConnection

    Public Sub New(connectionString As String)
        Dim valor = Function(nome As String) Regex.Match(connectionString, nome & "\s*=\s*([^;)]*)", RegexOptions.IgnoreCase).Groups(1).Value.Trim()
        conexao = New Npgsql.NpgsqlConnection($"Host={valor("HOST")};Port={valor("PORT")};Database={valor("SERVICE_NAME")};Username={valor("User Id")};Password={valor("Password")}")
    End Sub

    Public Sub Open() Implements IDbConnection.Open
        conexao.Open()
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return conexao.CreateCommand()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        conexao.Dispose()
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        conexao.Close()
    End Sub

    Public Sub ChangeDatabase(databaseName As String) Implements IDbConnection.ChangeDatabase
        conexao.ChangeDatabase(databaseName)
    End Sub

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return conexao.BeginTransaction()
    End Function

    Public Function BeginTransaction(il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return conexao.BeginTransaction(il)
    End Function

    Public Property ConnectionString As String Implements IDbConnection.ConnectionString
        Get
            Return conexao.ConnectionString
        End Get
        Set(value As String)
            conexao.ConnectionString = value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return conexao.ConnectionTimeout
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            Return conexao.Database
        End Get
    End Property

    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return conexao.State
        End Get
    End Property
End Class
