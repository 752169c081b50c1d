' Stand-in for SQL Server: commands, parameters, adapter and error type. The text runs through
' Tradutor, which executes it on the connection's SQLite file.

Public NotInheritable Class SqlCommand
    Inherits DbCommand

    Private _conn As SqlConnection
    Private _tx As SqlTransaction
    Private ReadOnly _params As New SqlParameterCollection()

    Public Sub New()
    End Sub

    Public Sub New(cmdText As String)
        CommandText = cmdText
    End Sub

    Public Sub New(cmdText As String, connection As SqlConnection)
        CommandText = cmdText
        _conn = connection
    End Sub

    Public Sub New(cmdText As String, connection As SqlConnection, transaction As SqlTransaction)
        CommandText = cmdText
        _conn = connection
        _tx = transaction
    End Sub

    Public Overrides Property CommandText As String = ""
    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource

    Public Shadows Property Connection As SqlConnection
        Get
            Return _conn
        End Get
        Set(value As SqlConnection)
            _conn = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _conn
        End Get
        Set(value As DbConnection)
            _conn = DirectCast(value, SqlConnection)
        End Set
    End Property

    Public Shadows Property Transaction As SqlTransaction
        Get
            Return _tx
        End Get
        Set(value As SqlTransaction)
            _tx = value
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _tx
        End Get
        Set(value As DbTransaction)
            _tx = DirectCast(value, SqlTransaction)
        End Set
    End Property

    Public Shadows ReadOnly Property Parameters As SqlParameterCollection
        Get
            Return _params
        End Get
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _params
        End Get
    End Property

    ''' <summary>
    ''' Does nothing here; SqlClient tries to stop a command that is running.
    ''' </summary>
    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqlParameter()
    End Function

    Private Function Executar() As Tradutor
        If _conn Is Nothing Then Throw New InvalidOperationException("ExecuteReader: Connection property has not been initialized.")
        If _conn.TransacaoAtual IsNot Nothing AndAlso _tx IsNot _conn.TransacaoAtual Then
            Throw New InvalidOperationException("ExecuteReader requires the command to have a transaction when the connection assigned to the command is in a pending local transaction.  The Transaction property of the command has not been initialized.")
        End If
        Dim t As New Tradutor(_conn.Sqlite, If(_tx Is Nothing, Nothing, _tx.Sqlite), _params, CommandTimeout)
        ' CommandType is never read: the text always runs as a batch, so StoredProcedure does not
        ' call a procedure by name as it does in SqlClient.
        t.ExecutarLote(CommandText)
        Return t
    End Function

    ''' <summary>Rows touched by the INSERT, UPDATE, DELETE and MERGE statements; -1 when none ran.</summary>
    Public Overrides Function ExecuteNonQuery() As Integer
        Return Executar().LinhasAfetadas
    End Function

    Public Overrides Function ExecuteScalar() As Object
        For Each r In Executar().Resultados
            If r.Linhas.Count > 0 Then Return r.Linhas(0)(0)
            Return Nothing
        Next
        Return Nothing
    End Function

    Public Shadows Function ExecuteReader() As SqlDataReader
        Return ExecuteReader(CommandBehavior.Default)
    End Function

    Public Shadows Function ExecuteReader(behavior As CommandBehavior) As SqlDataReader
        Dim t = Executar()
        ' Only CloseConnection among the behavior flags has an effect here. The whole batch has
        ' run before the reader exists, so an error in a later statement is thrown here, not on
        ' NextResult as in SqlClient.
        Return New SqlDataReader(t.Resultados, t.LinhasAfetadas, If((behavior And CommandBehavior.CloseConnection) <> 0, _conn, Nothing))
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Return ExecuteReader(behavior)
    End Function

End Class

Public NotInheritable Class SqlParameter
    Inherits DbParameter

    Private _tipo As SqlDbType = SqlDbType.NVarChar

    Public Sub New()
    End Sub

    ''' <summary>
    ''' SqlDbType stays NVarChar and DbType String here; SqlClient infers both from the value's
    ''' type.
    ''' </summary>
    Public Sub New(parameterName As String, value As Object)
        Me.ParameterName = parameterName
        Me.Value = value
    End Sub

    Public Sub New(parameterName As String, dbType As SqlDbType, Optional size As Integer = 0)
        Me.ParameterName = parameterName
        _tipo = dbType
        Me.Size = size
    End Sub

    ''' <summary>
    ''' Kept apart from DbType here; in SqlClient, setting one changes the other.
    ''' </summary>
    Public Property SqlDbType As SqlDbType
        Get
            Return _tipo
        End Get
        Set(value As SqlDbType)
            _tipo = value
        End Set
    End Property

    Public Overrides Property DbType As DbType = DbType.String
    ''' <summary>
    ''' Output and return values are never written back to the parameter here.
    ''' </summary>
    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean
    Public Overrides Property ParameterName As String = ""
    Public Overrides Property Size As Integer
    Public Overrides Property SourceColumn As String = ""
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object

    Public Overrides Sub ResetDbType()
        DbType = DbType.String
    End Sub

End Class

Public NotInheritable Class SqlParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly _lista As New List(Of SqlParameter)()

    Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
        Return Add(New SqlParameter(parameterName, value))
    End Function

    Public Overloads Function Add(parameterName As String, sqlDbType As SqlDbType) As SqlParameter
        Return Add(New SqlParameter(parameterName, sqlDbType))
    End Function

    Public Overloads Function Add(parameterName As String, sqlDbType As SqlDbType, size As Integer) As SqlParameter
        Return Add(New SqlParameter(parameterName, sqlDbType, size))
    End Function

    Public Overloads Function Add(p As SqlParameter) As SqlParameter
        ' A null parameter, or one held by another collection, is accepted here; SqlClient throws.
        _lista.Add(p)
        Return p
    End Function

    Public Overloads Overrides Function Add(value As Object) As Integer
        _lista.Add(DirectCast(value, SqlParameter))
        Return _lista.Count - 1
    End Function

    ''' <summary>Finds a parameter by name, with or without '@', ignoring case as SQL Server does.</summary>
    Friend Function Procurar(nome As String) As SqlParameter
        Dim alvo = nome.TrimStart("@"c)
        Return _lista.FirstOrDefault(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), alvo, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shadows Default Property Item(index As Integer) As SqlParameter
        Get
            Return _lista(index)
        End Get
        Set(value As SqlParameter)
            _lista(index) = value
        End Set
    End Property

    Public Shadows Default Property Item(parameterName As String) As SqlParameter
        Get
            Dim p = Procurar(parameterName)
            If p Is Nothing Then Throw New IndexOutOfRangeException($"An SqlParameter with ParameterName '{parameterName}' is not contained by this SqlParameterCollection.")
            Return p
        End Get
        Set(value As SqlParameter)
            _lista(IndexOf(parameterName)) = value
        End Set
    End Property

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _lista.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return _lista
        End Get
    End Property

    Public Overrides Sub AddRange(values As Array)
        For Each v In values
            Add(v)
        Next
    End Sub

    Public Overrides Sub Clear()
        _lista.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return _lista.Contains(TryCast(value, SqlParameter))
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return Procurar(value) IsNot Nothing
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(_lista, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return _lista.GetEnumerator()
    End Function

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return _lista(index)
    End Function

    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Return Item(parameterName)
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return _lista.IndexOf(TryCast(value, SqlParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        Return _lista.IndexOf(Procurar(parameterName))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        _lista.Insert(index, DirectCast(value, SqlParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        _lista.Remove(TryCast(value, SqlParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        _lista.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        ' An unknown name is ignored here; SqlClient throws IndexOutOfRangeException.
        _lista.Remove(Procurar(parameterName))
    End Sub

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        _lista(index) = DirectCast(value, SqlParameter)
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        _lista(IndexOf(parameterName)) = DirectCast(value, SqlParameter)
    End Sub

End Class

Public NotInheritable Class SqlDataAdapter
    Inherits DbDataAdapter

    Public Sub New()
    End Sub

    Public Sub New(selectCommand As SqlCommand)
        Me.SelectCommand = selectCommand
    End Sub

    Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
        Me.SelectCommand = New SqlCommand(selectCommandText, selectConnection)
    End Sub

End Class

''' <summary>Every SQL error (syntax, constraint, conversion, missing table) arrives as this type.</summary>
<Serializable>
Public NotInheritable Class SqlException
    Inherits DbException

    ''' <summary>
    ''' Holds only a message and an inner exception; the Number, Errors, Class and State members of
    ''' SqlClient's SqlException are absent.
    ''' </summary>
    Friend Sub New(message As String, Optional inner As Exception = Nothing)
        MyBase.New(message, inner)
    End Sub

End Class
