' Stand-in for SQL Server: reads the result sets a batch produced. They are read whole when the
' command runs, so the connection is free for other commands while a reader is open.
Imports System.Globalization

''' <summary>One result set: column names, their .NET types and the rows.</summary>
Friend Class Resultado
    Public Nomes As New List(Of String)()
    Public TiposSql As New List(Of String)()
    Public Tipos As New List(Of Type)()
    Public Linhas As New List(Of Object())()
End Class

Public NotInheritable Class SqlDataReader
    Inherits DbDataReader

    Private ReadOnly _resultados As List(Of Resultado)
    Private ReadOnly _afetadas As Integer
    Private ReadOnly _fecharConexao As SqlConnection
    Private _atual As Integer
    Private _linha As Integer = -1
    Private _fechado As Boolean

    Friend Sub New(resultados As List(Of Resultado), afetadas As Integer, fecharConexao As SqlConnection)
        _resultados = resultados
        _afetadas = afetadas
        _fecharConexao = fecharConexao
    End Sub

    Private ReadOnly Property Atual As Resultado
        Get
            If _atual < _resultados.Count Then Return _resultados(_atual)
            Return Nothing
        End Get
    End Property

    Private ReadOnly Property LinhaAtual As Object()
        Get
            Dim r = Atual
            If r Is Nothing OrElse _linha < 0 OrElse _linha >= r.Linhas.Count Then Throw New InvalidOperationException("Invalid attempt to read when no data is present.")
            Return r.Linhas(_linha)
        End Get
    End Property

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return 0
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return If(Atual Is Nothing, 0, Atual.Nomes.Count)
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Atual IsNot Nothing AndAlso Atual.Linhas.Count > 0
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return _fechado
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return _afetadas
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Function Read() As Boolean
        Dim r = Atual
        ' Read goes on working after Close here; SqlClient throws InvalidOperationException on a
        ' closed reader.
        If r Is Nothing OrElse _linha >= r.Linhas.Count Then Return False
        _linha += 1
        Return _linha < r.Linhas.Count
    End Function

    Public Overrides Function NextResult() As Boolean
        If _atual >= _resultados.Count Then Return False
        _atual += 1
        _linha = -1
        Return _atual < _resultados.Count
    End Function

    Public Overrides Sub Close()
        _fechado = True
        If _fecharConexao IsNot Nothing Then _fecharConexao.Close()
    End Sub

    Public Overrides Function GetSchemaTable() As DataTable
        ' Always Nothing here; SqlClient returns a DataTable that describes the columns.
        Return Nothing
    End Function

    Public Overrides Function GetName(ordinal As Integer) As String
        Return Atual.Nomes(ordinal)
    End Function

    Public Overrides Function GetOrdinal(name As String) As Integer
        Dim nomes = Atual?.Nomes
        If nomes IsNot Nothing Then
            Dim i = nomes.IndexOf(name)
            If i < 0 Then i = nomes.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If i >= 0 Then Return i
        End If
        Throw New IndexOutOfRangeException(name)
    End Function

    Public Overrides Function GetDataTypeName(ordinal As Integer) As String
        Return Atual.TiposSql(ordinal)
    End Function

    Public Overrides Function GetFieldType(ordinal As Integer) As Type
        Return Atual.Tipos(ordinal)
    End Function

    Public Overrides Function GetValue(ordinal As Integer) As Object
        Return LinhaAtual(ordinal)
    End Function

    Public Overrides Function GetValues(values() As Object) As Integer
        Dim l = LinhaAtual
        Dim n = Math.Min(values.Length, l.Length)
        Array.Copy(l, values, n)
        Return n
    End Function

    Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
        Return TypeOf LinhaAtual(ordinal) Is DBNull
    End Function

    Private Function Valor(ordinal As Integer) As Object
        Dim v = LinhaAtual(ordinal)
        If TypeOf v Is DBNull Then Throw New InvalidCastException("Data is Null. This method or property cannot be called on Null values.")
        Return v
    End Function

    Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
        ' The getters convert with Convert here, so GetInt32 on a BIGINT or text column succeeds
        ' when the value fits; SqlClient does no such conversion and throws InvalidCastException.
        Return Convert.ToBoolean(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetByte(ordinal As Integer) As Byte
        Return Convert.ToByte(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
        Dim b = DirectCast(Valor(ordinal), Byte())
        If buffer Is Nothing Then Return b.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, b.Length - dataOffset)))
        Array.Copy(b, dataOffset, buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetChar(ordinal As Integer) As Char
        ' SqlClient's GetChar throws NotSupportedException; here it returns the first character of
        ' a string value.
        Return GetString(ordinal)(0)
    End Function

    Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
        Dim s = GetString(ordinal)
        If buffer Is Nothing Then Return s.Length
        Dim n = CInt(Math.Max(0, Math.Min(length, s.Length - dataOffset)))
        s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
        Return n
    End Function

    Public Overrides Function GetDateTime(ordinal As Integer) As Date
        Dim v = Valor(ordinal)
        ' Text is parsed into a date here; SqlClient throws InvalidCastException for a character
        ' column.
        If TypeOf v Is String Then Return Funcoes.LerData(CStr(v)).Value
        Return Convert.ToDateTime(v, CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
        Return Convert.ToDecimal(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetDouble(ordinal As Integer) As Double
        Return Convert.ToDouble(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetFloat(ordinal As Integer) As Single
        Return Convert.ToSingle(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetGuid(ordinal As Integer) As Guid
        ' Built from the value's text, so a string column holding a GUID is accepted; SqlClient
        ' needs a uniqueidentifier column.
        Return New Guid(Convert.ToString(Valor(ordinal), CultureInfo.InvariantCulture))
    End Function

    Public Overrides Function GetInt16(ordinal As Integer) As Short
        Return Convert.ToInt16(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetInt32(ordinal As Integer) As Integer
        Return Convert.ToInt32(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetInt64(ordinal As Integer) As Long
        Return Convert.ToInt64(Valor(ordinal), CultureInfo.InvariantCulture)
    End Function

    Public Overrides Function GetString(ordinal As Integer) As String
        Dim v = Valor(ordinal)
        If TypeOf v Is String Then Return CStr(v)
        Throw New InvalidCastException($"Unable to cast object of type '{v.GetType().FullName}' to type 'System.String'.")
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

End Class
