' Persists DCTF Web declaration records in a single SQL Server table, opening and disposing a
' fresh connection in each method. GarantirTabela prepares the schema and must run before the
' other methods on a new database. Salvar upserts one declaration, keyed on identification number,
' period and receipt number. Limpar and Contar work on every row for one Cnpj. Null string
' arguments are sent as empty strings throughout.
Imports Microsoft.Data.SqlClient

Public Class RepositorioDCTFWeb

    Public Const NomeTabela As String = "DctfWebDeclaracoes"
    ''' <summary>
    ''' This is the default target when the parameterless constructor is used. Sub New(connString)
    ''' replaces it.
    ''' </summary>
    Public Property ConnString As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=<SENHA>;MultipleActiveResultSets=True;Connect Timeout=30;"

    Sub New()

    End Sub

    Sub New(connString As String)

        Me.ConnString = connString

    End Sub

    Sub GarantirTabela()

        ' The script can be re-run without effect. It creates the table only when OBJECT_ID finds
        ' none, and adds CaminhoXml only when COL_LENGTH reports it missing, which covers tables
        ' created before that column existed. Amounts are stored as NVARCHAR text, not as numbers.
        Dim sql = "IF OBJECT_ID('dbo.DctfWebDeclaracoes','U') IS NULL CREATE TABLE dbo.DctfWebDeclaracoes ( Id INT IDENTITY(1,1) PRIMARY KEY, Cnpj NVARCHAR(20) NULL, TipoNi NVARCHAR(10) NULL, NumeroIdentificacao NVARCHAR(20) NULL, PeriodoApuracao NVARCHAR(10) NULL, DataTransmissao NVARCHAR(30) NULL, Categoria NVARCHAR(60) NULL, Origem NVARCHAR(40) NULL, Tipo NVARCHAR(40) NULL, Situacao NVARCHAR(40) NULL, DebitoApurado NVARCHAR(30) NULL, SaldoPagar NVARCHAR(30) NULL, CodigoDeclaracao NVARCHAR(30) NULL, NumeroRecibo NVARCHAR(30) NULL, CaminhoRecibo NVARCHAR(400) NULL, CaminhoXml NVARCHAR(400) NULL, CapturadoEm DATETIME NOT NULL DEFAULT(GETDATE()));IF COL_LENGTH('dbo.DctfWebDeclaracoes','CaminhoXml') IS NULL ALTER TABLE dbo.DctfWebDeclaracoes ADD CaminhoXml NVARCHAR(400) NULL;"
        Using db As New SqlConnection(ConnString)
            db.Open()
            Using cmd As New SqlCommand(sql, db)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Function Salvar(cnpj As String, tipoNi As String, numeroIdentificacao As String, periodoApuracao As String, dataTransmissao As String, categoria As String, origem As String, tipo As String, situacao As String, debitoApurado As String, saldoPagar As String, codigoDeclaracao As String, numeroRecibo As String, caminhoRecibo As String, Optional caminhoXml As String = "") As Integer

        ' The ISNULL calls on the target columns let stored NULL key parts match the '' that null
        ' arguments become. On a match, every non-key column is overwritten, but an empty path
        ' keeps the stored path, so a later call without paths does not erase them. CapturadoEm is
        ' refreshed on each update.
        Dim sql = "
MERGE dbo.DctfWebDeclaracoes AS dst
USING (SELECT @ni AS NumeroIdentificacao, @pa AS PeriodoApuracao, @rec AS NumeroRecibo) AS src
ON ISNULL(dst.NumeroIdentificacao,'')=src.NumeroIdentificacao
 AND ISNULL(dst.PeriodoApuracao,'')=src.PeriodoApuracao
 AND ISNULL(dst.NumeroRecibo,'')=src.NumeroRecibo
WHEN MATCHED THEN
  UPDATE SET
    Cnpj=@cnpj, TipoNi=@tni, DataTransmissao=@dt, Categoria=@cat, Origem=@ori,
    Tipo=@tipo, Situacao=@sit, DebitoApurado=@deb, SaldoPagar=@sal,
    CodigoDeclaracao=@cod,
    CaminhoRecibo=CASE WHEN @cam='' THEN dst.CaminhoRecibo ELSE @cam END,
    CaminhoXml=CASE WHEN @camx='' THEN dst.CaminhoXml ELSE @camx END,
    CapturadoEm=GETDATE()
WHEN NOT MATCHED THEN
  INSERT (Cnpj,TipoNi,NumeroIdentificacao,PeriodoApuracao,DataTransmissao,Categoria,Origem,
          Tipo,Situacao,DebitoApurado,SaldoPagar,CodigoDeclaracao,NumeroRecibo,CaminhoRecibo,CaminhoXml)
  VALUES (@cnpj,@tni,@ni,@pa,@dt,@cat,@ori,@tipo,@sit,@deb,@sal,@cod,@rec,@cam,@camx);
"
        Using db As New SqlConnection(ConnString)
            db.Open()
            Using cmd As New SqlCommand(sql, db)
                ' Converting Nothing to "" is required because the MERGE key comparisons and the
                ' CASE checks both test against ''.
                cmd.Parameters.AddWithValue("@cnpj", If(cnpj, ""))
                cmd.Parameters.AddWithValue("@tni", If(tipoNi, ""))
                cmd.Parameters.AddWithValue("@ni", If(numeroIdentificacao, ""))
                cmd.Parameters.AddWithValue("@pa", If(periodoApuracao, ""))
                cmd.Parameters.AddWithValue("@dt", If(dataTransmissao, ""))
                cmd.Parameters.AddWithValue("@cat", If(categoria, ""))
                cmd.Parameters.AddWithValue("@ori", If(origem, ""))
                cmd.Parameters.AddWithValue("@tipo", If(tipo, ""))
                cmd.Parameters.AddWithValue("@sit", If(situacao, ""))
                cmd.Parameters.AddWithValue("@deb", If(debitoApurado, ""))
                cmd.Parameters.AddWithValue("@sal", If(saldoPagar, ""))
                cmd.Parameters.AddWithValue("@cod", If(codigoDeclaracao, ""))
                cmd.Parameters.AddWithValue("@rec", If(numeroRecibo, ""))
                cmd.Parameters.AddWithValue("@cam", If(caminhoRecibo, ""))
                cmd.Parameters.AddWithValue("@camx", If(caminhoXml, ""))
                ' The return value is the number of rows the MERGE inserted or updated.
                Return cmd.ExecuteNonQuery()
            End Using
        End Using

    End Function

    Function Limpar(cnpj As String) As Integer

        Using db As New SqlConnection(ConnString)
            db.Open()
            ' Because of ISNULL, a null or empty cnpj deletes rows whose Cnpj is NULL or empty.
            Using cmd As New SqlCommand("DELETE FROM dbo.DctfWebDeclaracoes WHERE ISNULL(Cnpj,'')=@cnpj", db)
                cmd.Parameters.AddWithValue("@cnpj", If(cnpj, ""))
                Return cmd.ExecuteNonQuery()
            End Using
        End Using

    End Function

    Function Contar(cnpj As String) As Integer

        Using db As New SqlConnection(ConnString)
            db.Open()
            Using cmd As New SqlCommand("SELECT COUNT(1) FROM dbo.DctfWebDeclaracoes WHERE ISNULL(Cnpj,'')=@cnpj", db)
                cmd.Parameters.AddWithValue("@cnpj", If(cnpj, ""))
                ' ExecuteScalar returns the count boxed as Object. Convert.ToInt32 unboxes it.
                Return Convert.ToInt32(cmd.ExecuteScalar())
            End Using
        End Using

    End Function


End Class
