' Stand-in for SQL Server: runs a T-SQL batch on SQLite. The batch is cut into statements (IF/ELSE,
' BEGIN...END and EXEC('...') are carried out here), and each statement is rewritten into SQLite's
' dialect: [names], N'...', dbo., TOP n, IDENTITY, OUTPUT INSERTED, MERGE, UPDATE/DELETE ... FROM,
' OBJECT_ID, COL_LENGTH, sys.tables and the functions of Funcoes.vb. Only the forms the program's
' SQL uses are covered.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend Enum TipoTok
    Palavra
    Nome
    Texto
    Numero
    Param
    Simbolo
End Enum

Friend Class Tok
    Public ReadOnly Tipo As TipoTok
    Public ReadOnly Valor As String

    Public Sub New(tipo As TipoTok, valor As String)
        Me.Tipo = tipo
        Me.Valor = valor
    End Sub

    ''' <summary>True when this is one of the given keywords.</summary>
    Public Function E(ParamArray palavras As String()) As Boolean
        If Tipo <> TipoTok.Palavra Then Return False
        For Each p In palavras
            If String.Equals(Valor, p, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function S(simbolo As String) As Boolean
        Return Tipo = TipoTok.Simbolo AndAlso Valor = simbolo
    End Function

    Public ReadOnly Property EhNome As Boolean
        Get
            Return Tipo = TipoTok.Palavra OrElse Tipo = TipoTok.Nome
        End Get
    End Property

    Public Function Sqlite() As String
        Select Case Tipo
            Case TipoTok.Nome : Return """" & Valor.Replace("""", """""") & """"
            Case TipoTok.Texto : Return "'" & Valor.Replace("'", "''") & "'"
            Case TipoTok.Param : Return Valor.ToLowerInvariant()
            Case Else : Return Valor
        End Select
    End Function

    Public Overrides Function ToString() As String
        Return Sqlite()
    End Function
End Class

Friend MustInherit Class No
End Class

Friend Class NoSimples
    Inherits No
    Public Toks As List(Of Tok)
End Class

Friend Class NoSe
    Inherits No
    Public Condicao As List(Of Tok)
    Public Entao As No
    Public Senao As No
End Class

Friend Class NoBloco
    Inherits No
    Public Itens As New List(Of No)()
End Class

Friend Class Tradutor

    Private Shared ReadOnly Inicios As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "EXEC", "EXECUTE",
        "MERGE", "BEGIN", "IF", "SET", "DECLARE", "PRINT", "RETURN", "TRUNCATE", "WITH", "WHILE"}
    Private Const Agora As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Shared ReadOnly Renomeadas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"ISNULL", "IFNULL"}, {"SUBSTRING", "substr"}, {"LEFT", "sr_left"}, {"FORMAT", "sr_format"}, {"CONCAT", "sr_concat"},
        {"DATEFROMPARTS", "sr_datefromparts"}, {"EOMONTH", "sr_eomonth"}, {"YEAR", "sr_year"}, {"MONTH", "sr_month"},
        {"DAY", "sr_day"}, {"STUFF", "sr_stuff"}, {"LEN", "sr_len"}, {"CHARINDEX", "sr_charindex"}}

    Private ReadOnly _conn As SqliteConnection
    Private ReadOnly _tx As SqliteTransaction
    Private ReadOnly _params As SqlParameterCollection
    Private ReadOnly _timeout As Integer

    Public ReadOnly Resultados As New List(Of Resultado)()
    Public LinhasAfetadas As Integer = -1

    Public Sub New(conn As SqliteConnection, tx As SqliteTransaction, params As SqlParameterCollection, timeout As Integer)
        _conn = conn
        _tx = tx
        _params = params
        _timeout = timeout
    End Sub

    Private Shared Function Erro(msg As String) As SqlException
        Return New SqlException(msg)
    End Function

#Region "Lexer and statements"

    Public Shared Function Lexar(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)()
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            Dim prox = If(i + 1 < n, sql(i + 1), ChrW(0))
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso prox = "-"c Then
                While i < n AndAlso sql(i) <> vbLf(0) : i += 1 : End While
            ElseIf c = "/"c AndAlso prox = "*"c Then
                Dim f = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(f < 0, n, f + 2)
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso prox = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New Text.StringBuilder()
                i += 1
                Do
                    If i >= n Then Throw Erro("Unclosed quotation mark after the character string '" & sb.ToString() & "'.")
                    If sql(i) = "'"c Then
                        If i + 1 < n AndAlso sql(i + 1) = "'"c Then
                            sb.Append("'"c) : i += 2
                        Else
                            i += 1 : Exit Do
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                Loop
                r.Add(New Tok(TipoTok.Texto, sb.ToString()))
            ElseIf c = "["c OrElse c = """"c Then
                Dim fim = If(c = "["c, "]"c, """"c)
                Dim sb As New Text.StringBuilder()
                i += 1
                Do
                    If i >= n Then Throw Erro("Unclosed quoted identifier.")
                    If sql(i) = fim Then
                        If i + 1 < n AndAlso sql(i + 1) = fim Then
                            sb.Append(fim) : i += 2
                        Else
                            i += 1 : Exit Do
                        End If
                    Else
                        sb.Append(sql(i)) : i += 1
                    End If
                Loop
                r.Add(New Tok(TipoTok.Nome, sb.ToString()))
            ElseIf c = "@"c Then
                Dim ini = i
                i += 1
                If i < n AndAlso sql(i) = "@"c Then i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c) : i += 1 : End While
                Dim nome = sql.Substring(ini, i - ini)
                r.Add(New Tok(If(nome.StartsWith("@@"), TipoTok.Palavra, TipoTok.Param), nome))
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(prox)) Then
                Dim ini = i
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c) : i += 1 : End While
                If i < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso i + 1 < n AndAlso (Char.IsDigit(sql(i + 1)) OrElse sql(i + 1) = "-"c OrElse sql(i + 1) = "+"c) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TipoTok.Numero, sql.Substring(ini, i - ini)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim ini = i
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "#"c OrElse sql(i) = "$"c) : i += 1 : End While
                r.Add(New Tok(TipoTok.Palavra, sql.Substring(ini, i - ini)))
            Else
                Dim dois = If(i + 1 < n, sql.Substring(i, 2), "")
                If {"<>", "<=", ">=", "!=", "!<", "!>", "||"}.Contains(dois) Then
                    r.Add(New Tok(TipoTok.Simbolo, dois)) : i += 2
                Else
                    r.Add(New Tok(TipoTok.Simbolo, c.ToString())) : i += 1
                End If
            End If
        End While
        Return r
    End Function

    Private Shared Function LerComando(t As List(Of Tok), ByRef i As Integer) As No
        Dim k = t(i)
        If k.E("BEGIN") AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).E("TRAN", "TRANSACTION", "TRY", "CATCH")) Then
            Dim bloco As New NoBloco()
            i += 1
            While i < t.Count AndAlso Not t(i).E("END")
                If t(i).S(";") Then
                    i += 1
                Else
                    bloco.Itens.Add(LerComando(t, i))
                End If
            End While
            If i >= t.Count Then Throw Erro("Incorrect syntax: BEGIN without END.")
            i += 1
            Return bloco
        End If
        If k.E("IF") Then
            Dim se As New NoSe With {.Condicao = New List(Of Tok)()}
            i += 1
            Dim prof = 0
            While i < t.Count AndAlso Not (prof = 0 AndAlso t(i).E(Inicios))
                If t(i).S("(") Then prof += 1
                If t(i).S(")") Then prof -= 1
                se.Condicao.Add(t(i))
                i += 1
            End While
            If i >= t.Count OrElse se.Condicao.Count = 0 Then Throw Erro("Incorrect syntax near 'IF'.")
            se.Entao = LerComando(t, i)
            Dim j = i
            While j < t.Count AndAlso t(j).S(";") : j += 1 : End While
            If j < t.Count AndAlso t(j).E("ELSE") Then
                i = j + 1
                If i >= t.Count Then Throw Erro("Incorrect syntax near 'ELSE'.")
                se.Senao = LerComando(t, i)
            End If
            Return se
        End If
        If k.E("ELSE", "END") OrElse k.Tipo <> TipoTok.Palavra Then Throw Erro($"Incorrect syntax near '{k.Valor}'.")

        ' A plain statement runs to ';', ELSE/END or the keyword that starts the next statement.
        Dim cmd = k.Valor.ToUpperInvariant()
        Dim toks As New List(Of Tok) From {k}
        Dim profundidade = 0, casos = 0
        Dim viuValues = False
        i += 1
        While i < t.Count
            Dim x = t(i)
            If x.S("(") Then
                profundidade += 1
            ElseIf x.S(")") Then
                profundidade -= 1
            ElseIf x.E("CASE") Then
                casos += 1
            ElseIf x.E("END") AndAlso casos > 0 Then
                casos -= 1
            ElseIf profundidade = 0 AndAlso casos = 0 Then
                If x.S(";") Then i += 1 : Exit While
                If x.E("ELSE", "END") Then Exit While
                If x.E("VALUES") Then viuValues = True
                If x.E(Inicios) AndAlso Not Continua(cmd, x, toks(toks.Count - 1), viuValues, If(i + 1 < t.Count, t(i + 1), Nothing)) Then Exit While
            End If
            toks.Add(x)
            i += 1
        End While
        Return New NoSimples With {.Toks = toks}
    End Function

    Private Shared Function Continua(cmd As String, x As Tok, anterior As Tok, viuValues As Boolean, seguinte As Tok) As Boolean
        If anterior.E("UNION", "ALL", "EXCEPT", "INTERSECT") Then Return True
        If x.E("WITH") AndAlso seguinte IsNot Nothing AndAlso seguinte.S("(") Then Return True
        Select Case cmd
            Case "INSERT" : Return x.E("SELECT") AndAlso Not viuValues
            Case "CREATE", "WITH" : Return x.E("SELECT", "INSERT", "UPDATE", "DELETE")
            Case "ALTER" : Return x.E("ALTER", "DROP")
            Case "MERGE" : Return x.E("INSERT", "UPDATE", "DELETE", "SET")
            Case "UPDATE" : Return x.E("SET")
        End Select
        Return False
    End Function

    Private Shared Function Fechar(t As List(Of Tok), abre As Integer) As Integer
        Dim p = 0
        For j = abre To t.Count - 1
            If t(j).S("(") Then p += 1
            If t(j).S(")") Then
                p -= 1
                If p = 0 Then Return j
            End If
        Next
        Throw Erro("Incorrect syntax: missing ')'.")
    End Function

    ''' <summary>Splits t(ini..fim-1) at the commas outside parentheses.</summary>
    Private Shared Function Dividir(t As List(Of Tok), ini As Integer, fim As Integer) As List(Of List(Of Tok))
        Dim partes As New List(Of List(Of Tok)) From {New List(Of Tok)()}
        Dim p = 0
        For j = ini To fim - 1
            If t(j).S("(") Then p += 1
            If t(j).S(")") Then p -= 1
            If p = 0 AndAlso t(j).S(",") Then
                partes.Add(New List(Of Tok)())
            Else
                partes(partes.Count - 1).Add(t(j))
            End If
        Next
        Return partes
    End Function

    ''' <summary>Index of the first keyword at depth 0 in t(ini..fim-1), or -1.</summary>
    Private Shared Function Achar(t As List(Of Tok), ini As Integer, fim As Integer, ParamArray palavras As String()) As Integer
        Dim p = 0, casos = 0
        For j = ini To fim - 1
            If t(j).S("(") Then p += 1
            If t(j).S(")") Then p -= 1
            If t(j).E("CASE") Then casos += 1
            If t(j).E("END") AndAlso casos > 0 Then casos -= 1 : Continue For
            If p = 0 AndAlso casos = 0 AndAlso t(j).E(palavras) Then Return j
        Next
        Return -1
    End Function

    ''' <summary>Reads [dbo.]name at i; returns the bare name and moves i past it.</summary>
    Private Shared Function LerNomeTabela(t As List(Of Tok), ByRef i As Integer) As String
        If i + 2 < t.Count AndAlso t(i).EhNome AndAlso t(i + 1).S(".") AndAlso t(i + 2).EhNome Then i += 2
        If i >= t.Count OrElse Not t(i).EhNome Then Throw Erro("Incorrect syntax: table name expected.")
        i += 1
        Return t(i - 1).Valor
    End Function

    Private Shared Function Aspas(nome As String) As String
        Return """" & nome.Replace("""", """""") & """"
    End Function

#End Region

#Region "Execution"

    Public Sub ExecutarLote(sql As String)
        Dim t = Lexar(sql)
        Dim comandos As New List(Of No)()
        Dim i = 0
        While i < t.Count
            If t(i).S(";") Then
                i += 1
            Else
                comandos.Add(LerComando(t, i))
            End If
        End While
        ' Statements are turned into SQLite text and run one at a time, so a statement that SQLite
        ' rejects fails after the earlier ones have taken effect; SQL Server compiles the whole
        ' batch first and runs none of it on a syntax error.
        For Each c In comandos
            Executar(c)
        Next
    End Sub

    Private Sub Executar(no As No)
        If TypeOf no Is NoBloco Then
            For Each c In DirectCast(no, NoBloco).Itens
                Executar(c)
            Next
        ElseIf TypeOf no Is NoSe Then
            Dim se = DirectCast(no, NoSe)
            Dim v = Consultar("SELECT CASE WHEN " & Traduzir(se.Condicao, 0, se.Condicao.Count) & " THEN 1 ELSE 0 END")
            If Convert.ToInt64(v.Linhas(0)(0)) = 1 Then
                Executar(se.Entao)
            ElseIf se.Senao IsNot Nothing Then
                Executar(se.Senao)
            End If
        Else
            ExecutarSimples(DirectCast(no, NoSimples).Toks)
        End If
    End Sub

    Private Sub ExecutarSimples(t As List(Of Tok))
        Select Case t(0).Valor.ToUpperInvariant()
            Case "EXEC", "EXECUTE"
                If t.Count < 3 OrElse Not t(1).S("(") Then Throw Erro($"Could not find stored procedure '{If(t.Count > 1, t(1).Valor, "")}'.")
                ' Only the string literals inside EXEC( ) are joined, so variables or other
                ' expressions in the argument are dropped. The text also runs with this command's
                ' parameters in scope, while SQL Server gives dynamic SQL its own scope, where
                ' they are undeclared.
                Dim texto = String.Concat(t.Skip(2).TakeWhile(Function(x) Not x.S(")")).Where(Function(x) x.Tipo = TipoTok.Texto).Select(Function(x) x.Valor))
                ExecutarLote(texto)
            Case "MERGE" : Mesclar(t)
            Case "CREATE"
                If t.Count > 1 AndAlso t(1).E("TABLE") Then
                    CriarTabela(t)
                Else
                    Rodar(Traduzir(t, 0, t.Count), False)
                End If
            Case "ALTER" : AlterarTabela(t)
            Case "INSERT" : Inserir(t)
            Case "UPDATE" : Atualizar(t)
            Case "DELETE" : Excluir(t)
            Case "SELECT", "WITH" : Resultados.Add(Consultar(Traduzir(t, 0, t.Count)))
            ' PRINT does nothing; SQL Server sends the text as an informational message, which
            ' SqlClient raises as the InfoMessage event.
            Case "PRINT"
            Case "SET"
                ' These three are accepted and ignored, so SET NOCOUNT ON does not make
                ' ExecuteNonQuery return -1 as it does with SQL Server; any other SET, including
                ' assigning a variable, throws.
                If Not (t.Count > 1 AndAlso t(1).E("NOCOUNT", "ANSI_NULLS", "QUOTED_IDENTIFIER")) Then Throw Erro("SET statement not supported by the SQL stand-in.")
            Case Else
                Rodar(Traduzir(t, 0, t.Count), False)
        End Select
    End Sub

    Private Function NovoComando(sql As String) As SqliteCommand
        Dim cmd As New SqliteCommand(sql, _conn)
        If _tx IsNot Nothing Then cmd.Transaction = _tx
        cmd.CommandTimeout = _timeout
        For Each m As Match In Regex.Matches(sql, "'(?:[^']|'')*'|""(?:[^""]|"""")*""|@\w+")
            If Not m.Value.StartsWith("@") OrElse cmd.Parameters.Contains(m.Value) Then Continue For
            Dim p = _params.Procurar(m.Value)
            If p Is Nothing Then Throw Erro($"Must declare the scalar variable ""{m.Value}"".")
            If p.Value Is Nothing Then Throw Erro($"The parameterized query expects the parameter '{p.ParameterName}', which was not supplied.")
            cmd.Parameters.Add(New SqliteParameter(m.Value, ValorSqlite(p)))
        Next
        Return cmd
    End Function

    ''' <summary>Parameter values as stored here: dates as text, decimals as numbers, strings cut to Size.</summary>
    Private Shared Function ValorSqlite(p As SqlParameter) As Object
        Dim v = p.Value
        If TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is Date Then Return TextoData(CDate(v))
        If TypeOf v Is DateTimeOffset Then Return TextoData(CType(v, DateTimeOffset).DateTime)
        ' Decimals are stored as Double, so values beyond about 15 significant digits lose
        ' precision that SQL Server's decimal keeps; Normalizar rounds to the scale of a
        ' DECIMAL(p,s) column when reading.
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is [Enum] OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Long Then Return Convert.ToInt64(v)
        If TypeOf v Is Char OrElse TypeOf v Is Guid OrElse TypeOf v Is TimeSpan Then v = v.ToString()
        If TypeOf v Is String AndAlso p.Size > 0 AndAlso CStr(v).Length > p.Size Then Return CStr(v).Substring(0, p.Size)
        Return v
    End Function

    Private Function Rodar(sql As String, alteraLinhas As Boolean) As Integer
        Dim n As Integer
        Atomico(Sub()
                    Using cmd = NovoComando(sql)
                        n = cmd.ExecuteNonQuery()
                    End Using
                End Sub)
        If alteraLinhas Then LinhasAfetadas = Math.Max(0, LinhasAfetadas) + n
        Return n
    End Function

    Private Sub Direto(sql As String)
        Using cmd As New SqliteCommand(sql, _conn)
            If _tx IsNot Nothing Then cmd.Transaction = _tx
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a statement as a whole or not at all, as SQL Server does when it fails midway.</summary>
    Private Sub Atomico(acao As Action)
        Direto("SAVEPOINT sr_comando")
        Try
            ErroPendente = Nothing
            acao()
            VerificarFuncoes()
            Direto("RELEASE sr_comando")
        Catch ex As Exception
            Try
                Direto("ROLLBACK TO sr_comando")
                Direto("RELEASE sr_comando")
            Catch
            End Try
            If TypeOf ex Is SqliteException Then Throw New SqlException(Mensagem(ex), ex)
            Throw
        End Try
    End Sub

    Private Shared Sub VerificarFuncoes()
        Dim msg = ErroPendente
        ErroPendente = Nothing
        If msg IsNot Nothing Then Throw New SqlException(msg)
    End Sub

    Private Shared Function Mensagem(ex As Exception) As String
        Dim m = ex.Message.Replace("SQLite error" & vbLf, "").Replace("SQLite error", "").Trim()
        Dim tabela = Regex.Match(m, "no such table: (?:main\.)?(\S+)")
        If tabela.Success Then Return $"Invalid object name '{tabela.Groups(1).Value}'."
        Dim tamanho = Regex.Match(m, "CHECK constraint failed: " & PrefixoTamanho & "(\S+)")
        If tamanho.Success Then Return $"String or binary data would be truncated in column '{tamanho.Groups(1).Value}'."
        Return m
    End Function

    Private Function Consultar(sql As String) As Resultado
        Dim r As New Resultado()
        ErroPendente = Nothing
        Try
            Using cmd = NovoComando(sql)
                Using rd = cmd.ExecuteReader()
                    For c = 0 To rd.FieldCount - 1
                        ' SQLite names an expression without alias by its text; SqlClient gives "".
                        Dim nome = rd.GetName(c)
                        r.Nomes.Add(If(Regex.IsMatch(nome, "^\w+$") OrElse sql.Contains(Aspas(nome)), nome, ""))
                        r.TiposSql.Add(If(rd.GetDataTypeName(c), "").ToUpperInvariant())
                    Next
                    While rd.Read()
                        Dim linha(rd.FieldCount - 1) As Object
                        For c = 0 To rd.FieldCount - 1
                            linha(c) = Normalizar(rd, c, r.TiposSql(c))
                        Next
                        r.Linhas.Add(linha)
                    End While
                End Using
            End Using
        Catch ex As SqliteException
            Throw New SqlException(Mensagem(ex), ex)
        End Try
        VerificarFuncoes()
        For c = 0 To r.Nomes.Count - 1
            Dim tipo = TipoClr(r.TiposSql(c))
            Dim col = c
            Dim tiposVistos = r.Linhas.Select(Function(l) l(col)).Where(Function(v) Not TypeOf v Is DBNull).Select(Function(v) v.GetType()).Distinct().ToList()
            If tipo Is Nothing Then tipo = If(tiposVistos.Count = 1, tiposVistos(0), GetType(Object))
            If tiposVistos.Any(Function(x) x IsNot tipo) Then tipo = GetType(Object)
            r.Tipos.Add(tipo)
        Next
        Return r
    End Function

    Private Shared Function TipoClr(decl As String) As Type
        ' TIME and DATETIMEOFFSET also map to Date here, SMALLINT maps to Integer, and TINYINT and
        ' UNIQUEIDENTIFIER map to no type; SqlClient gives TimeSpan, DateTimeOffset, Short, Byte
        ' and Guid.
        If decl.Contains("DATE") OrElse decl.Contains("TIME") Then Return GetType(Date)
        If decl.StartsWith("DECIMAL") OrElse decl.StartsWith("NUMERIC") OrElse decl.Contains("MONEY") Then Return GetType(Decimal)
        If decl = "BIGINT" Then Return GetType(Long)
        If decl = "INT" OrElse decl = "INTEGER" OrElse decl = "SMALLINT" Then Return GetType(Integer)
        If decl = "BIT" Then Return GetType(Boolean)
        If decl = "FLOAT" OrElse decl = "REAL" Then Return GetType(Double)
        If decl.Contains("CHAR") OrElse decl.Contains("TEXT") Then Return GetType(String)
        Return Nothing
    End Function

    ''' <summary>A value as SqlClient would give it, from the column's declared type.</summary>
    Private Shared Function Normalizar(rd As SqliteDataReader, c As Integer, decl As String) As Object
        Dim v As Object
        Try
            v = rd.GetValue(c)
        Catch
            Try
                v = rd.GetString(c)
            Catch
                v = DBNull.Value
            End Try
        End Try
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim tipo = TipoClr(decl)
        Try
            If tipo Is GetType(Date) AndAlso TypeOf v Is String Then
                Dim d = LerData(CStr(v))
                If d IsNot Nothing Then Return d.Value
            ElseIf tipo Is GetType(Decimal) Then
                Dim escala = Regex.Match(decl, ",\s*(\d+)\s*\)")
                Dim d = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
                Return If(escala.Success, Math.Round(d, CInt(escala.Groups(1).Value), MidpointRounding.AwayFromZero), d)
            ElseIf tipo Is GetType(Integer) OrElse tipo Is GetType(Long) OrElse tipo Is GetType(Boolean) OrElse tipo Is GetType(Double) Then
                If Not TypeOf v Is String Then Return Convert.ChangeType(v, tipo, CultureInfo.InvariantCulture)
            ElseIf tipo Is Nothing Then
                ' An expression: its numbers here come from INT and DECIMAL values, its dates from
                ' the text form Funcoes writes.
                If TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}$") Then Return LerData(CStr(v)).Value
                ' With no declared type, a Double comes back as Decimal and a Long within Int32
                ' range as Integer, so a FLOAT or BIGINT expression is typed differently than with
                ' SQL Server.
                If TypeOf v Is Double Then Return CDec(CDbl(v))
                If TypeOf v Is Long AndAlso CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue Then Return CInt(CLng(v))
            End If
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
        End Try
        Return v
    End Function

#End Region

#Region "Statements"

    Private Sub CriarTabela(t As List(Of Tok))
        Dim i = 2
        Dim nome = LerNomeTabela(t, i)
        If i >= t.Count OrElse Not t(i).S("(") Then Throw Erro("Incorrect syntax near 'CREATE TABLE'.")
        Dim fecha = Fechar(t, i)
        Dim partes As New List(Of String)()
        For Each e In Dividir(t, i + 1, fecha)
            If e.Count = 0 Then Throw Erro("Incorrect syntax near ','.")
            If e(0).E("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK") Then
                partes.Add(Traduzir(e, 0, e.Count))
            Else
                partes.Add(Coluna(e))
            End If
        Next
        Rodar($"CREATE TABLE {Aspas(nome)} ({String.Join(", ", partes)})", False)
    End Sub

    ''' <summary>A column definition: IDENTITY becomes INTEGER PRIMARY KEY AUTOINCREMENT, text columns compare
    ''' without case (SQL Server's default collation), DEFAULT expressions get parentheses.</summary>
    Private Function Coluna(e As List(Of Tok)) As String
        Dim nome = e(0).Sqlite()
        If e.Count < 2 Then Throw Erro($"Column '{e(0).Valor}' has no data type.")
        Dim tipo = e(1).Valor.ToUpperInvariant()
        Dim j = 2
        If j < e.Count AndAlso e(j).S("(") Then
            Dim f = Fechar(e, j)
            tipo &= "(" & String.Join(",", e.Skip(j + 1).Take(f - j - 1).Where(Function(x) Not x.S(",")).Select(Function(x) If(x.E("MAX"), "-1", x.Valor))) & ")"
            j = f + 1
        End If
        Dim identidade = False
        Dim pecas As New List(Of String)()
        Dim idxPk = -1
        Dim pendentes As New List(Of Tok)()
        Dim descarregar = Sub()
                              If pendentes.Count > 0 Then pecas.Add(Traduzir(pendentes, 0, pendentes.Count))
                              pendentes.Clear()
                          End Sub
        While j < e.Count
            Dim x = e(j)
            If x.E("IDENTITY") Then
                identidade = True
                j += 1
                ' The seed and increment of IDENTITY(seed, increment) are skipped; AUTOINCREMENT
                ' numbers from 1 in steps of 1.
                If j < e.Count AndAlso e(j).S("(") Then j = Fechar(e, j) + 1
            ElseIf x.E("PRIMARY") AndAlso j + 1 < e.Count AndAlso e(j + 1).E("KEY") Then
                descarregar()
                pecas.Add("PRIMARY KEY")
                idxPk = pecas.Count - 1
                j += 2
                While j < e.Count AndAlso e(j).E("CLUSTERED", "NONCLUSTERED") : j += 1 : End While
            ElseIf x.E("DEFAULT") Then
                descarregar()
                j += 1
                If j < e.Count AndAlso e(j).S("(") Then
                    Dim f = Fechar(e, j)
                    Dim dentro = e.Skip(j + 1).Take(f - j - 1).ToList()
                    ' A lone constant keeps no parentheses, which ALTER TABLE ADD requires.
                    While dentro.Count = 3 AndAlso dentro(0).S("(") AndAlso dentro(2).S(")") : dentro = dentro.Skip(1).Take(1).ToList() : End While
                    If dentro.Count = 1 AndAlso (dentro(0).Tipo = TipoTok.Numero OrElse dentro(0).Tipo = TipoTok.Texto OrElse dentro(0).E("NULL")) Then
                        pecas.Add("DEFAULT " & dentro(0).Sqlite())
                    Else
                        pecas.Add("DEFAULT (" & Traduzir(dentro, 0, dentro.Count) & ")")
                    End If
                    j = f + 1
                ElseIf j < e.Count AndAlso (e(j).Tipo = TipoTok.Numero OrElse e(j).Tipo = TipoTok.Texto OrElse e(j).E("NULL")) Then
                    pecas.Add("DEFAULT " & e(j).Sqlite())
                    j += 1
                ElseIf j + 1 < e.Count AndAlso e(j).S("-") AndAlso e(j + 1).Tipo = TipoTok.Numero Then
                    pecas.Add("DEFAULT -" & e(j + 1).Valor)
                    j += 2
                Else
                    ' DEFAULT GETDATE() and the like: a function call.
                    Dim ini = j
                    j += 1
                    If j < e.Count AndAlso e(j).S("(") Then j = Fechar(e, j) + 1
                    pecas.Add("DEFAULT (" & Traduzir(e, ini, j) & ")")
                End If
            Else
                pendentes.Add(x)
                j += 1
            End If
        End While
        descarregar()
        ' IDENTITY takes effect only together with PRIMARY KEY on the same column; without it the
        ' column gets no automatic numbers here, whereas SQL Server numbers it anyway.
        If identidade AndAlso idxPk >= 0 Then
            tipo = "INTEGER"
            pecas(idxPk) = "PRIMARY KEY AUTOINCREMENT"
        End If
        Return $"{nome} {TipoColuna(nome, tipo)} {String.Join(" ", pecas)}".TrimEnd()
    End Function

    ''' <summary>The type, with text compared without case (SQL Server's default collation) and a
    ''' check that refuses text longer than the declared size, as SQL Server does.</summary>
    Private Shared Function TipoColuna(nome As String, tipo As String) As String
        Dim r = tipo
        ' SQLite's NOCASE folds only ASCII letters, so accented letters still compare by case,
        ' unlike SQL Server's case-insensitive default collations.
        If tipo.Contains("CHAR") OrElse tipo.Contains("TEXT") Then r &= " COLLATE NOCASE"
        Dim m = Regex.Match(tipo, "^N?(VAR)?CHAR\((\d+)\)$")
        ' CHAR(n) and NCHAR(n) values are stored as given, without the trailing spaces that SQL
        ' Server pads them with.
        If m.Success Then r &= $" CONSTRAINT {Aspas(PrefixoTamanho & nome.Trim(""""c))} CHECK (length(rtrim({nome})) <= {m.Groups(2).Value})"
        Return r
    End Function

    Private Const PrefixoTamanho As String = "sr_tamanho_"

    ''' <summary>Tokens back to text, with no blanks inside parentheses, so types read as written: NVARCHAR(-1).</summary>
    Private Shared Function Juntar(toks As IEnumerable(Of Tok)) As String
        Dim sb As New Text.StringBuilder()
        Dim ant As Tok = Nothing, antAnt As Tok = Nothing
        For Each k In toks
            Dim colado = ant Is Nothing OrElse k.S(")") OrElse k.S(",") OrElse k.S("(") OrElse ant.S("(") OrElse
                         (ant.S("-") AndAlso antAnt IsNot Nothing AndAlso (antAnt.S("(") OrElse antAnt.S(",")))
            If Not colado Then sb.Append(" "c)
            sb.Append(k.Sqlite())
            antAnt = ant
            ant = k
        Next
        Return sb.ToString()
    End Function

    ''' <summary>ALTER TABLE t ALTER COLUMN c type: SQLite keeps no sizes in the rows, so only the
    ''' declared type (and its size check) changes, in the table's stored definition.</summary>
    Private Sub AlterarColuna(tabela As String, def As List(Of Tok))
        Dim sql As String = Nothing, nomeReal As String = Nothing
        Using cmd As New SqliteCommand("SELECT sql, name FROM sqlite_master WHERE type = 'table' AND lower(name) = lower(@n)", _conn)
            If _tx IsNot Nothing Then cmd.Transaction = _tx
            cmd.Parameters.Add(New SqliteParameter("@n", SemDbo(tabela)))
            Using rd = cmd.ExecuteReader()
                If rd.Read() Then sql = rd.GetString(0) : nomeReal = rd.GetString(1)
            End Using
        End Using
        If sql Is Nothing Then Throw Erro($"Cannot find the object ""{tabela}"" because it does not exist or you do not have permissions.")
        Dim t = Lexar(sql)
        Dim abre = t.FindIndex(Function(x) x.S("("))
        Dim elementos = Dividir(t, abre + 1, Fechar(t, abre))
        Dim e = elementos.FirstOrDefault(Function(x) x(0).EhNome AndAlso String.Equals(x(0).Valor, def(0).Valor, StringComparison.OrdinalIgnoreCase))
        If e Is Nothing Then Throw Erro($"Cannot find the column ""{def(0).Valor}"" in table ""{tabela}"".")
        ' The new type comes as Coluna writes it; the column keeps its other constraints.
        Dim novo = Lexar(Coluna(def.TakeWhile(Function(x) Not x.E("NULL", "NOT")).ToList()))
        Dim resto As New List(Of Tok)()
        Dim j = 2
        If j < e.Count AndAlso e(j).S("(") Then j = Fechar(e, j) + 1
        While j < e.Count
            If e(j).E("COLLATE") OrElse (e(j).E("NOT") AndAlso j + 1 < e.Count AndAlso e(j + 1).E("NULL")) Then
                j += 2
            ElseIf e(j).E("NULL") Then
                j += 1
            ElseIf e(j).E("CONSTRAINT") AndAlso e(j + 1).Valor.StartsWith(PrefixoTamanho) Then
                j = Fechar(e, j + 3) + 1
            Else
                resto.Add(e(j))
                j += 1
            End If
        End While
        Dim nulos = If(def.Any(Function(x) x.E("NOT")), Lexar("NOT NULL"), New List(Of Tok)())
        Dim partes = elementos.Select(Function(x) Juntar(If(x Is e, novo.Concat(nulos).Concat(resto), x)))
        Dim versao = Convert.ToInt64(Consultar("PRAGMA schema_version").Linhas(0)(0))
        ' The rows are not touched: existing values are neither converted to the new type nor
        ' checked against the new size, where SQL Server converts them and fails if one does not
        ' fit.
        Atomico(Sub()
                    Direto("PRAGMA writable_schema = ON")
                    Using cmd As New SqliteCommand("UPDATE sqlite_master SET sql = @s WHERE type = 'table' AND name = @n", _conn)
                        If _tx IsNot Nothing Then cmd.Transaction = _tx
                        cmd.Parameters.Add(New SqliteParameter("@s", $"CREATE TABLE {Aspas(nomeReal)} ({String.Join(", ", partes)})"))
                        cmd.Parameters.Add(New SqliteParameter("@n", nomeReal))
                        cmd.ExecuteNonQuery()
                    End Using
                    Direto($"PRAGMA schema_version = {versao + 1}")
                    Direto("PRAGMA writable_schema = OFF")
                End Sub)
    End Sub

    Private Sub AlterarTabela(t As List(Of Tok))
        If t.Count < 4 OrElse Not t(1).E("TABLE") Then Throw Erro("ALTER statement not supported by the SQL stand-in.")
        Dim i = 2
        Dim nome = LerNomeTabela(t, i)
        If i < t.Count AndAlso t(i).E("ADD") Then
            For Each e In Dividir(t, i + 1, t.Count)
                If e.Count > 0 AndAlso e(0).E("COLUMN") Then e.RemoveAt(0)
                ' SQLite refuses an added column whose DEFAULT is an expression in parentheses,
                ' such as the one Coluna writes for GETDATE(), or one marked PRIMARY KEY or
                ' UNIQUE; SQL Server accepts these.
                Rodar($"ALTER TABLE {Aspas(nome)} ADD COLUMN {Coluna(e)}", False)
            Next
        ElseIf i + 2 < t.Count AndAlso t(i).E("ALTER") AndAlso t(i + 1).E("COLUMN") Then
            AlterarColuna(nome, t.Skip(i + 2).ToList())
        Else
            Throw Erro("ALTER TABLE form not supported by the SQL stand-in.")
        End If
    End Sub

    ''' <summary>INSERT, with OUTPUT INSERTED.x returned as a result set.</summary>
    Private Sub Inserir(t As List(Of Tok))
        Dim saida = Achar(t, 0, t.Count, "OUTPUT")
        Dim colunas As String = Nothing
        Dim toks = t
        Dim i = If(t.Count > 1 AndAlso t(1).E("INTO"), 2, 1)
        Dim nome = LerNomeTabela(t, i)
        If saida >= 0 Then
            Dim fim = Achar(t, saida, t.Count, "VALUES", "SELECT", "DEFAULT")
            If fim < 0 Then Throw Erro("Incorrect syntax near 'OUTPUT'.")
            Dim cols = t.Skip(saida + 1).Take(fim - saida - 1).Where(Function(x) Not x.E("INSERTED") AndAlso Not x.S(".")).ToList()
            colunas = Traduzir(cols, 0, cols.Count)
            toks = t.Take(saida).Concat(t.Skip(fim)).ToList()
        End If
        Dim sql = "INSERT INTO " & Aspas(nome) & " " & Traduzir(toks, i, toks.Count)
        Dim n = Rodar(sql, True)
        If colunas IsNot Nothing Then
            ' OUTPUT is served by reading the last n rowids back after the insert, and only
            ' INSERTED.column items are understood; DELETED and OUTPUT ... INTO are not.
            Resultados.Add(Consultar($"SELECT {colunas} FROM {Aspas(nome)} WHERE rowid > last_insert_rowid() - {n} AND rowid <= last_insert_rowid() ORDER BY rowid"))
        End If
    End Sub

    ''' <summary>SET a=..., with the alias qualifier taken off each target column.</summary>
    Private Function Atribuicoes(t As List(Of Tok), ini As Integer, fim As Integer) As String
        Dim partes As New List(Of String)()
        For Each e In Dividir(t, ini, fim)
            If e.Count > 3 AndAlso e(0).EhNome AndAlso e(1).S(".") AndAlso e(2).EhNome AndAlso e(3).S("=") Then e.RemoveRange(0, 2)
            partes.Add(Traduzir(e, 0, e.Count))
        Next
        Return String.Join(", ", partes)
    End Function

    ''' <summary>Finds, in a FROM clause, the table that a name or alias stands for.</summary>
    Private Shared Function TabelaDoAlias(t As List(Of Tok), ini As Integer, fim As Integer, alvo As String) As String
        Dim p = 0
        For j = ini To fim - 1
            If t(j).S("(") Then p += 1
            If t(j).S(")") Then p -= 1
            If p <> 0 OrElse Not (t(j).E("FROM", "JOIN") OrElse t(j).S(",")) Then Continue For
            Dim k = j + 1
            If k >= fim OrElse Not t(k).EhNome Then Continue For
            Dim nome = LerNomeTabela(t, k)
            If k < fim AndAlso t(k).E("AS") Then k += 1
            Dim apelido = If(k < fim AndAlso (t(k).Tipo = TipoTok.Nome OrElse (t(k).Tipo = TipoTok.Palavra AndAlso Not t(k).E("WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "CROSS", "FULL", "OUTER", "ON", "WITH"))), t(k).Valor, nome)
            If String.Equals(apelido, alvo, StringComparison.OrdinalIgnoreCase) Then Return nome
        Next
        Return Nothing
    End Function

    Private Sub Atualizar(t As List(Of Tok))
        Dim iSet = Achar(t, 1, t.Count, "SET")
        If iSet < 0 Then Throw Erro("Incorrect syntax near 'UPDATE'.")
        Dim iFrom = Achar(t, iSet, t.Count, "FROM")
        Dim iWhere = Achar(t, iSet, t.Count, "WHERE")
        Dim fimSet = If(iFrom >= 0, iFrom, If(iWhere >= 0, iWhere, t.Count))
        Dim i = 1
        Dim alvo = LerNomeTabela(t, i)
        Dim sets = Atribuicoes(t, iSet + 1, fimSet)
        Dim onde = If(iWhere >= 0, " WHERE " & Traduzir(t, iWhere + 1, t.Count), "")
        If iFrom < 0 Then
            Rodar($"UPDATE {Aspas(alvo)} SET {sets}{onde}", True)
            Return
        End If
        Dim fimFrom = If(iWhere >= 0, iWhere, t.Count)
        Dim tabela = TabelaDoAlias(t, iFrom, fimFrom, alvo)
        If tabela Is Nothing Then Throw Erro($"The object name '{alvo}' is not in the FROM clause.")
        ' The tables of the FROM clause are visible only inside the rowid subquery, so SET
        ' expressions can name columns of the target only, not of the joined tables as SQL Server
        ' allows.
        Rodar($"UPDATE {Aspas(tabela)} AS {Aspas(alvo)} SET {sets} WHERE {Aspas(alvo)}.rowid IN (SELECT {Aspas(alvo)}.rowid {Traduzir(t, iFrom, fimFrom)}{onde})", True)
    End Sub

    Private Sub Excluir(t As List(Of Tok))
        Dim i = If(t.Count > 1 AndAlso t(1).E("FROM"), 2, 1)
        Dim alvo = LerNomeTabela(t, i)
        If i < t.Count AndAlso t(i).E("FROM") Then
            ' DELETE a FROM t a [JOIN ...] WHERE ...
            Dim iWhere = Achar(t, i, t.Count, "WHERE")
            Dim fimFrom = If(iWhere >= 0, iWhere, t.Count)
            Dim tabela = TabelaDoAlias(t, i, fimFrom, alvo)
            If tabela Is Nothing Then Throw Erro($"The object name '{alvo}' is not in the FROM clause.")
            Rodar($"DELETE FROM {Aspas(tabela)} WHERE rowid IN (SELECT {Aspas(alvo)}.rowid {Traduzir(t, i, t.Count)})", True)
        Else
            Rodar($"DELETE FROM {Aspas(alvo)} {Traduzir(t, i, t.Count)}", True)
        End If
    End Sub

    ''' <summary>MERGE ... USING ... ON ... WHEN MATCHED THEN UPDATE/DELETE, WHEN NOT MATCHED THEN INSERT.</summary>
    Private Sub Mesclar(t As List(Of Tok))
        Dim i = If(t.Count > 1 AndAlso t(1).E("INTO"), 2, 1)
        Dim alvo = LerNomeTabela(t, i)
        If i < t.Count AndAlso t(i).E("AS") Then i += 1
        Dim aliasAlvo = alvo
        If i < t.Count AndAlso Not t(i).E("USING") Then aliasAlvo = t(i).Valor : i += 1
        If i >= t.Count OrElse Not t(i).E("USING") Then Throw Erro("Incorrect syntax near 'MERGE'.")
        i += 1
        Dim origem As String
        If t(i).S("(") Then
            Dim f = Fechar(t, i)
            origem = "(" & Traduzir(t, i + 1, f) & ")"
            i = f + 1
        Else
            origem = Aspas(LerNomeTabela(t, i))
        End If
        If i < t.Count AndAlso t(i).E("AS") Then i += 1
        Dim aliasOrigem = t(i).Valor
        i += 1
        If i >= t.Count OrElse Not t(i).E("ON") Then Throw Erro("Incorrect syntax near 'USING'.")
        Dim iWhen = Achar(t, i, t.Count, "WHEN")
        If iWhen < 0 Then Throw Erro("Incorrect syntax: MERGE without WHEN.")
        Dim condicao = Traduzir(t, i + 1, iWhen)
        Dim a = Aspas(aliasAlvo), o = Aspas(aliasOrigem)
        Dim clausulas As New List(Of Integer)()
        Dim j = iWhen
        While j >= 0
            clausulas.Add(j)
            j = Achar(t, j + 1, t.Count, "WHEN")
        End While
        clausulas.Add(t.Count)
        Dim total = 0
        Atomico(Sub() total = MesclarClausulas(t, clausulas, alvo, origem, condicao, a, o))
        LinhasAfetadas = Math.Max(0, LinhasAfetadas) + total
    End Sub

    Private Function MesclarClausulas(t As List(Of Tok), clausulas As List(Of Integer), alvo As String, origem As String, condicao As String, a As String, o As String) As Integer
        Dim total = 0
        ' Updates run before inserts: the rows an insert adds are not matched again.
        For Each passo In {"UPDATE", "DELETE", "INSERT"}
            For c = 0 To clausulas.Count - 2
                Dim ini = clausulas(c), fim = clausulas(c + 1)
                Dim iThen = Achar(t, ini, fim, "THEN")
                If iThen < 0 Then Throw Erro("Incorrect syntax near 'WHEN'.")
                Dim naoCasou = t(ini + 1).E("NOT")
                Dim iAnd = Achar(t, ini, iThen, "AND")
                Dim extra = If(iAnd >= 0, " AND (" & Traduzir(t, iAnd + 1, iThen) & ")", "")
                ' Every clause runs as a statement of its own, so a target row that meets two WHEN
                ' MATCHED clauses is acted on by both, and WHEN NOT MATCHED BY SOURCE is refused;
                ' SQL Server applies at most one matched clause to each row.
                If Not t(iThen + 1).E(passo) Then Continue For
                If naoCasou AndAlso passo = "INSERT" Then
                    Dim iValues = Achar(t, iThen, fim, "VALUES")
                    Dim cols = Traduzir(t, iThen + 2, iValues)
                    Dim abre = iValues + 1
                    Dim valores = Traduzir(t, abre + 1, Fechar(t, abre))
                    total += Rodar($"INSERT INTO {Aspas(alvo)} {cols} SELECT {valores} FROM {origem} AS {o} WHERE NOT EXISTS (SELECT 1 FROM {Aspas(alvo)} AS {a} WHERE {condicao}){extra}", False)
                ElseIf Not naoCasou AndAlso passo = "UPDATE" Then
                    Dim sets = Atribuicoes(t, iThen + 3, fim)
                    ' A target row that matches several source rows is updated once, from one of
                    ' them that SQLite picks; SQL Server's MERGE fails with an error in that case.
                    total += Rodar($"UPDATE {Aspas(alvo)} AS {a} SET {sets} FROM {origem} AS {o} WHERE ({condicao}){extra}", False)
                ElseIf Not naoCasou AndAlso passo = "DELETE" Then
                    total += Rodar($"DELETE FROM {Aspas(alvo)} WHERE rowid IN (SELECT {a}.rowid FROM {Aspas(alvo)} AS {a}, {origem} AS {o} WHERE ({condicao}){extra})", False)
                Else
                    Throw Erro("MERGE clause not supported by the SQL stand-in.")
                End If
            Next
        Next
        Return total
    End Function

#End Region

#Region "Expressions"

    ''' <summary>Rewrites t(ini..fim-1) into SQLite's dialect.</summary>
    Private Function Traduzir(t As List(Of Tok), ini As Integer, fim As Integer) As String
        Dim partes As New List(Of String)()
        Dim limite As String = Nothing
        Dim i = ini
        While i < fim
            Dim k = t(i)
            Dim abre = i + 1 < fim AndAlso t(i + 1).S("(")
            If k.EhNome AndAlso k.Valor.Equals("dbo", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < fim AndAlso t(i + 1).S(".") Then
                i += 2
                Continue While
            End If
            If k.S("(") Then
                Dim f = Fechar(t, i)
                partes.Add("(" & Traduzir(t, i + 1, f) & ")")
                i = f + 1
                Continue While
            End If
            If k.Tipo = TipoTok.Palavra Then
                Dim up = k.Valor.ToUpperInvariant()
                If up = "TOP" AndAlso i > ini AndAlso t(i - 1).E("SELECT", "DISTINCT") Then
                    If abre Then
                        Dim f = Fechar(t, i + 1)
                        limite = Traduzir(t, i + 2, f)
                        i = f + 1
                    Else
                        limite = t(i + 1).Sqlite()
                        i += 2
                    End If
                    Continue While
                End If
                If up = "SYS" AndAlso i + 2 < fim AndAlso t(i + 1).S(".") AndAlso t(i + 2).E("TABLES") Then
                    ' Gives only name and type, with type 'table'; SQL Server's sys.tables has
                    ' type 'U', object_id and many more columns.
                    partes.Add("(SELECT name, type FROM sqlite_master WHERE type = 'table')")
                    i += 3
                    Continue While
                End If
                If (up = "GETDATE" OrElse up = "SYSDATETIME" OrElse up = "SCOPE_IDENTITY") AndAlso abre AndAlso i + 2 < fim AndAlso t(i + 2).S(")") Then
                    ' last_insert_rowid() is the last rowid inserted on the connection, from any
                    ' table, trigger or earlier batch, and 0 before any insert; SCOPE_IDENTITY()
                    ' counts only the current scope and is NULL when that scope inserted nothing.
                    partes.Add(If(up = "SCOPE_IDENTITY", "last_insert_rowid()", Agora))
                    i += 3
                    Continue While
                End If
                If up = "CURRENT_TIMESTAMP" Then partes.Add(Agora) : i += 1 : Continue While
                If up = "@@IDENTITY" Then partes.Add("last_insert_rowid()") : i += 1 : Continue While
                If (up = "CAST" OrElse up = "TRY_CAST") AndAlso abre Then
                    Dim f = Fechar(t, i + 1)
                    Dim iAs = Achar(t, i + 2, f, "AS")
                    partes.Add($"sr_{If(up = "CAST", "", "try")}cast({Traduzir(t, i + 2, iAs)}, '{TextoTipo(t, iAs + 1, f)}')")
                    i = f + 1
                    Continue While
                End If
                If (up = "CONVERT" OrElse up = "TRY_CONVERT") AndAlso abre Then
                    Dim f = Fechar(t, i + 1)
                    Dim args = Dividir(t, i + 2, f)
                    If args.Count < 2 Then Throw Erro($"The {up} function requires 2 to 3 arguments.")
                    ' The style argument of CONVERT, if any, is dropped, so CONVERT(varchar, d,
                    ' 103) formats no differently from CAST.
                    partes.Add($"sr_{If(up = "CONVERT", "", "try")}cast({Traduzir(args(1), 0, args(1).Count)}, '{TextoTipo(args(0), 0, args(0).Count)}')")
                    i = f + 1
                    Continue While
                End If
                If (up = "OBJECT_ID" OrElse up = "COL_LENGTH") AndAlso abre Then
                    Dim f = Fechar(t, i + 1)
                    Dim args = Dividir(t, i + 2, f).Select(Function(a) If(a.Count = 1 AndAlso a(0).Tipo = TipoTok.Texto, a(0).Valor, Nothing)).ToList()
                    If args.Contains(Nothing) Then Throw Erro($"{up} takes text literals in the SQL stand-in.")
                    partes.Add(If(up = "OBJECT_ID", ObjectId(args(0), If(args.Count > 1, args(1), "")), ColLength(args(0), args(1))))
                    i = f + 1
                    Continue While
                End If
                If abre AndAlso Renomeadas.ContainsKey(up) Then
                    partes.Add(Renomeadas(up))
                    i += 1
                    Continue While
                End If
                If up = "CLUSTERED" OrElse up = "NONCLUSTERED" Then i += 1 : Continue While
            End If
            partes.Add(k.Sqlite())
            i += 1
        End While
        ' LIMIT goes after everything in the range, so in a UNION it limits the combined result,
        ' where SQL Server's TOP limits only its own SELECT; TOP ... PERCENT and WITH TIES are not
        ' translated.
        If limite IsNot Nothing Then partes.Add("LIMIT " & limite)
        Return String.Join(" ", partes)
    End Function

    Private Shared Function TextoTipo(t As List(Of Tok), ini As Integer, fim As Integer) As String
        Return String.Concat(t.Skip(ini).Take(fim - ini).Select(Function(x) x.Valor)).ToUpperInvariant()
    End Function

    Private Shared Function SemDbo(nome As String) As String
        Dim partes = Lexar(nome).Where(Function(x) x.EhNome).Select(Function(x) x.Valor).ToList()
        Return If(partes.Count = 0, nome, partes(partes.Count - 1))
    End Function

    ''' <summary>OBJECT_ID('[dbo.]name'[, 'U'|'V']): the object's number, or NULL.</summary>
    Private Function ObjectId(nome As String, tipo As String) As String
        Dim tipos As String
        Select Case tipo.Trim().ToUpperInvariant()
            Case "U" : tipos = "'table'"
            Case "V" : tipos = "'view'"
            Case "" : tipos = "'table','view'"
            ' Other type codes, such as P for procedures, give NULL, and the number returned is a
            ' rowid of sqlite_master, not SQL Server's object_id.
            Case Else : Return "NULL"
        End Select
        Using cmd As New SqliteCommand($"SELECT rowid FROM sqlite_master WHERE type IN ({tipos}) AND lower(name) = lower(@n)", _conn)
            If _tx IsNot Nothing Then cmd.Transaction = _tx
            cmd.Parameters.Add(New SqliteParameter("@n", SemDbo(nome)))
            Dim v = cmd.ExecuteScalar()
            Return If(v Is Nothing OrElse TypeOf v Is DBNull, "NULL", Convert.ToString(v, CultureInfo.InvariantCulture))
        End Using
    End Function

    ''' <summary>COL_LENGTH('table', 'column'): the column's size in bytes, as SQL Server gives it, or NULL.</summary>
    Private Function ColLength(tabela As String, coluna As String) As String
        Dim tipo As String = Nothing
        Using cmd As New SqliteCommand($"PRAGMA table_info({Aspas(SemDbo(tabela))})", _conn)
            If _tx IsNot Nothing Then cmd.Transaction = _tx
            Using rd = cmd.ExecuteReader()
                While rd.Read()
                    If String.Equals(Convert.ToString(rd("name")), coluna, StringComparison.OrdinalIgnoreCase) Then tipo = Convert.ToString(rd("type")).ToUpperInvariant()
                End While
            End Using
        End Using
        If tipo Is Nothing Then Return "NULL"
        Dim m = Regex.Match(tipo, "^(\w+)\s*(?:\(\s*(-?\d+)\s*(?:,\s*\d+\s*)?\))?")
        Dim nome = m.Groups(1).Value
        Dim n = If(m.Groups(2).Success, CInt(m.Groups(2).Value), 1)
        Select Case nome
            Case "VARCHAR", "CHAR", "VARBINARY", "BINARY" : Return If(n < 0, "-1", n.ToString())
            Case "NVARCHAR", "NCHAR" : Return If(n < 0, "-1", (2 * n).ToString())
            Case "INT", "INTEGER" : Return "4"
            Case "BIGINT", "DATETIME", "DATETIME2", "FLOAT", "MONEY" : Return "8"
            Case "SMALLINT" : Return "2"
            Case "TINYINT", "BIT" : Return "1"
            Case "DATE" : Return "3"
            Case "DECIMAL", "NUMERIC"
                Dim p = If(m.Groups(2).Success, n, 18)
                Return If(p <= 9, "5", If(p <= 19, "9", If(p <= 28, "13", "17")))
            Case Else : Return "-1"
        End Select
    End Function

#End Region

End Class
