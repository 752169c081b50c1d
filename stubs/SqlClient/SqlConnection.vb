' Stand-in for SQL Server (Microsoft.Data.SqlClient): no server is contacted. Each Initial Catalog
' is one SQLite file, named by the catalog in lower case (eSOCIAL, eSocial and ESOCIAL are one
' database), in the folder that the SELDAREN_SQL_DIR environment variable names (default: the
' user's local application data folder, SeldaRen\sql). Data Source, user and password are read
' but never used. The T-SQL the program sends is translated statement by statement (Tradutor.vb).
Imports System.IO

Public NotInheritable Class SqlConnection
    Inherits DbConnection

    Private _connString As String = ""
    Private _catalogo As String = ""
    Private _sqlite As SqliteConnection

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return _connString
        End Get
        Set(value As String)
            _connString = If(value, "")
            ' Keywords are not checked: unknown ones are kept and ignored, where SqlClient's
            ' builder throws ArgumentException.
            _catalogo = New SqlConnectionStringBuilder(_connString).InitialCatalog
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return _catalogo
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return New SqlConnectionStringBuilder(_connString).DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            ' Answers even when the connection is closed; SqlClient throws
            ' InvalidOperationException in that state.
            Return "SQLite " & SqliteConnection.SQLiteVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return If(_sqlite Is Nothing, ConnectionState.Closed, ConnectionState.Open)
        End Get
    End Property

    ''' <summary>The folder holding one .db file per catalog.</summary>
    Public Shared Function PastaBancos() As String
        Dim pasta = Environment.GetEnvironmentVariable("SELDAREN_SQL_DIR")
        If String.IsNullOrWhiteSpace(pasta) Then
            pasta = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SeldaRen", "sql")
        End If
        Return pasta
    End Function

    ''' <summary>The SQLite file of a catalog: the name in lower case, "master" when empty.</summary>
    Public Shared Function ArquivoDoCatalogo(catalogo As String) As String
        Dim nome = If(String.IsNullOrWhiteSpace(catalogo), "master", catalogo.Trim().ToLowerInvariant())
        For Each c In Path.GetInvalidFileNameChars()
            nome = nome.Replace(c, "_"c)
        Next
        Return Path.Combine(PastaBancos(), nome & ".db")
    End Function

    Public Overrides Sub Open()
        If _sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
        Funcoes.Registrar()
        Try
            Dim arquivo = ArquivoDoCatalogo(_catalogo)
            Directory.CreateDirectory(Path.GetDirectoryName(arquivo))
            Dim c As New SqliteConnection($"Data Source={arquivo};Version=3;Default Timeout=30;")
            c.Open()
            Using cmd = c.CreateCommand()
                cmd.CommandText = "PRAGMA foreign_keys=ON; PRAGMA busy_timeout=30000;"
                cmd.ExecuteNonQuery()
            End Using
            _sqlite = c
        Catch ex As Exception When Not TypeOf ex Is SqlException
            Throw New SqlException($"Cannot open database ""{_catalogo}"": {ex.Message}", ex)
        End Try
    End Sub

    Public Overrides Sub Close()
        If _sqlite IsNot Nothing Then
            _sqlite.Dispose()
            _sqlite = Nothing
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Close()
        MyBase.Dispose(disposing)
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        ' On a closed connection the catalog is simply replaced here, where SqlClient throws
        ' InvalidOperationException.
        Dim aberta = _sqlite IsNot Nothing
        Close()
        _catalogo = databaseName
        If aberta Then Open()
    End Sub

    Friend ReadOnly Property Sqlite As SqliteConnection
        Get
            If _sqlite Is Nothing Then Throw New InvalidOperationException("ExecuteNonQuery requires an open and available Connection. The connection's current state is closed.")
            Return _sqlite
        End Get
    End Property

    Friend Property TransacaoAtual As SqlTransaction

    Public Shadows Function BeginTransaction() As SqlTransaction
        Return DirectCast(BeginDbTransaction(IsolationLevel.Unspecified), SqlTransaction)
    End Function

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' The requested isolation level is ignored and never reaches SQLite.
        TransacaoAtual = New SqlTransaction(Me, Sqlite.BeginTransaction())
        Return TransacaoAtual
    End Function

    Public Shadows Function CreateCommand() As SqlCommand
        Return New SqlCommand("", Me)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return CreateCommand()
    End Function

End Class

Public NotInheritable Class SqlTransaction
    Inherits DbTransaction

    Private ReadOnly _conn As SqlConnection
    Private _tx As SqliteTransaction

    Friend Sub New(conn As SqlConnection, tx As SqliteTransaction)
        _conn = conn
        _tx = tx
    End Sub

    Public Shadows ReadOnly Property Connection As SqlConnection
        Get
            Return _conn
        End Get
    End Property

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _conn
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            ' Always Serializable here; SqlClient reports the level requested, ReadCommitted when
            ' none is given.
            Return IsolationLevel.Serializable
        End Get
    End Property

    Friend ReadOnly Property Sqlite As SqliteTransaction
        Get
            Return _tx
        End Get
    End Property

    Public Overrides Sub Commit()
        _tx.Commit()
        Encerrar()
    End Sub

    Public Overrides Sub Rollback()
        _tx.Rollback()
        Encerrar()
    End Sub

    Private Sub Encerrar()
        _tx.Dispose()
        If _conn.TransacaoAtual Is Me Then _conn.TransacaoAtual = Nothing
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposed without Commit: the work is rolled back, as SqlClient does.
        If disposing AndAlso _conn.TransacaoAtual Is Me Then
            Try
                _tx.Rollback()
            Catch
            End Try
            Encerrar()
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class

Public NotInheritable Class SqlConnectionStringBuilder
    Inherits DbConnectionStringBuilder

    Public Sub New()
    End Sub

    Public Sub New(connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    Private Function Ler(ParamArray chaves As String()) As String
        For Each k In chaves
            Dim v As Object = Nothing
            If TryGetValue(k, v) Then Return Convert.ToString(v)
        Next
        Return ""
    End Function

    Private Sub Gravar(valor As Object, chave As String, ParamArray outras As String())
        For Each k In outras
            Remove(k)
        Next
        Item(chave) = valor
    End Sub

    Public Property InitialCatalog As String
        Get
            Return Ler("Initial Catalog", "Database")
        End Get
        Set(value As String)
            Gravar(value, "Initial Catalog", "Database")
        End Set
    End Property

    Public Property DataSource As String
        Get
            Return Ler("Data Source", "Server", "Address", "Addr")
        End Get
        Set(value As String)
            Gravar(value, "Data Source", "Server", "Address", "Addr")
        End Set
    End Property

    Public Property TrustServerCertificate As Boolean
        Get
            ' Only the text True, in any case, reads as true; SqlClient also accepts yes.
            Return String.Equals(Ler("TrustServerCertificate"), "True", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            Gravar(value, "TrustServerCertificate")
        End Set
    End Property

    Public Property Encrypt As Boolean
        Get
            Return String.Equals(Ler("Encrypt"), "True", StringComparison.OrdinalIgnoreCase)
        End Get
        Set(value As Boolean)
            Gravar(value, "Encrypt")
        End Set
    End Property

End Class
