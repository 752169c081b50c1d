Imports System.Security.Cryptography
Imports Microsoft.Data.SqlClient

''' <summary>
''' Login por codigo enviado por e-mail. Usuarios em BX_USUARIOS; codigos em BX_CODIGOS_ACESSO
''' (mesmo banco da BX_MENSAGERIA). Solicitar gera um codigo de 6 digitos valido por 10 minutos
''' e o enfileira na Mensageria; Validar confere o codigo pendente.
''' </summary>
Public NotInheritable Class AutorizacaoAcesso

    ''' <summary>
    ''' Codes expire this many minutes after Solicitar stores them. The same constant is printed in
    ''' the e-mail text, so changing it changes both.
    ''' </summary>
    Private Const VALIDADE_MINUTOS As Integer = 10
    ''' <summary>
    ''' Wrong guesses allowed per pending code. With 5, the fifth wrong answer already returns
    ''' TentativasEsgotadas, and every later call does too, even with the right code, until
    ''' Solicitar replaces the row.
    ''' </summary>
    Private Const MAX_TENTATIVAS As Integer = 5

    ''' <summary>
    ''' The private constructor leaves only the shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Cria as tabelas somente quando faltam.</summary>
    Private Shared Sub GarantirTabelas(conn As SqlConnection)
        ' The IF OBJECT_ID guard turns the batch into a no-op once the table exists, which lets it
        ' run on every connection. EMAIL has no unique constraint, so the table can hold the same
        ' address twice.
        Const usuarios As String =
            "IF OBJECT_ID(N'dbo.BX_USUARIOS', N'U') IS NULL " &
            "CREATE TABLE dbo.BX_USUARIOS (" &
            "  [id]         INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_BX_USUARIOS PRIMARY KEY," &
            "  [EMAIL]      VARCHAR(150)  NOT NULL," &
            "  [NOME]       NVARCHAR(150) NULL," &
            "  [ATIVO]      BIT           NOT NULL CONSTRAINT DF_BX_USUARIOS_ATIVO DEFAULT 1," &
            "  [DT_CRIACAO] DATETIME      NOT NULL CONSTRAINT DF_BX_USUARIOS_CRI DEFAULT GETDATE())"
        ' Holds the pending codes. Nothing links it to BX_USUARIOS, so a code can be stored for
        ' any e-mail passed to Solicitar.
        Const codigos As String =
            "IF OBJECT_ID(N'dbo.BX_CODIGOS_ACESSO', N'U') IS NULL " &
            "CREATE TABLE dbo.BX_CODIGOS_ACESSO (" &
            "  [id]         INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_BX_CODIGOS_ACESSO PRIMARY KEY," &
            "  [EMAIL]      VARCHAR(150) NOT NULL," &
            "  [CODIGO]     CHAR(6)      NOT NULL," &
            "  [TENTATIVAS] INT          NOT NULL CONSTRAINT DF_BX_CODIGOS_ACESSO_TEN DEFAULT 0," &
            "  [DT_EXPIRA]  DATETIME     NOT NULL)"
        ' The two batches are independent, so their order does not matter. Each runs as its own
        ' command on the same open connection.
        For Each texto In {usuarios, codigos}
            Using cmd As New SqlCommand(texto, conn)
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub

    ''' <summary>
    ''' Every public method gets its connection here, so the table check runs before each query. The
    ''' caller owns the returned open connection and disposes it with Using.
    ''' </summary>
    Private Shared Function Abrir() As SqlConnection
        Dim conn As New SqlConnection(Mensageria.ConnStr)
        conn.Open()
        GarantirTabelas(conn)
        Return conn
    End Function

    Public Shared Function ExisteAlgumUsuario() As Boolean
        ' Counts every row, active or inactive.
        Using conn = Abrir(), cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.BX_USUARIOS", conn)
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Cadastra o e-mail como usuario ativo (o primeiro usuario cadastra a si mesmo).</summary>
    Public Shared Sub CadastrarUsuario(email As String, nome As String)
        Using conn = Abrir(), cmd As New SqlCommand(
            "INSERT INTO dbo.BX_USUARIOS ([EMAIL],[NOME]) VALUES (@E,@N)", conn)
            ' The e-mail is stored trimmed and lowercased. Calling again with the same address
            ' inserts another row, since nothing here or in the table rejects duplicates.
            cmd.Parameters.AddWithValue("@E", email.Trim().ToLowerInvariant())
            ' CObj makes both branches of If typed Object, so a Nothing name becomes SQL NULL.
            cmd.Parameters.AddWithValue("@N", If(CObj(nome), DBNull.Value))
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>True quando ha linha ativa em BX_USUARIOS para o e-mail (sem diferenciar maiusculas).</summary>
    Public Shared Function UsuarioAutorizado(email As String) As Boolean
        ' LOWER on both sides makes the match ignore letter case, whatever case the row was stored
        ' in. A Nothing e-mail throws on Trim before any query runs.
        Using conn = Abrir(), cmd As New SqlCommand(
            "SELECT COUNT(*) FROM dbo.BX_USUARIOS WHERE LOWER([EMAIL]) = LOWER(@E) AND [ATIVO] = 1", conn)
            cmd.Parameters.AddWithValue("@E", email.Trim())
            Return Convert.ToInt32(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Gera novo codigo (substitui o pendente) e o enfileira para envio por e-mail.</summary>
    Public Shared Sub Solicitar(email As String)
        ' Dim b(3) gives four bytes (indices 0 to 3), enough for the UInt32 read below.
        Dim b(3) As Byte
        Using rng = RandomNumberGenerator.Create()
            rng.GetBytes(b)
        End Using
        ' Mod keeps the low six decimal digits and the format zero-pads them. For example,
        ' 4294967295 gives "967295" and 42 gives "000042".
        Dim codigo = (BitConverter.ToUInt32(b, 0) Mod 1000000UI).ToString("000000")

        Using conn = Abrir()
            ' Deleting every earlier code for the address leaves a single pending row. Validar
            ' depends on this, since it reads only the first row it finds.
            Using cmd As New SqlCommand("DELETE FROM dbo.BX_CODIGOS_ACESSO WHERE LOWER([EMAIL]) = LOWER(@E)", conn)
                cmd.Parameters.AddWithValue("@E", email.Trim())
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New SqlCommand(
                "INSERT INTO dbo.BX_CODIGOS_ACESSO ([EMAIL],[CODIGO],[DT_EXPIRA]) VALUES (@E,@C,@X)", conn)
                cmd.Parameters.AddWithValue("@E", email.Trim())
                cmd.Parameters.AddWithValue("@C", codigo)
                ' Expiry is in local time from Date.Now. Validar compares against Date.Now as
                ' well, so both sides use the same clock.
                cmd.Parameters.AddWithValue("@X", Date.Now.AddMinutes(VALIDADE_MINUTOS))
                cmd.ExecuteNonQuery()
            End Using
        End Using

        ' The code is enqueued only after its row is written and the connection closed. If
        ' Enfileirar throws, the stored code stays in the table unsent.
        Mensageria.Enfileirar(email, "Codigo de acesso",
            $"<p>Seu codigo de acesso e <b>{codigo}</b>.</p><p>Ele vale por {VALIDADE_MINUTOS} minutos.</p>")
    End Sub

    ''' <summary>Confere o codigo pendente do e-mail; Ok consome o codigo.</summary>
    Public Shared Function Validar(email As String, codigo As String) As ResultadoValidacao
        Using conn = Abrir()
            Dim id As Integer, certo As String, tentativas As Integer, expira As Date
            Using cmd As New SqlCommand(
                "SELECT [id],[CODIGO],[TENTATIVAS],[DT_EXPIRA] FROM dbo.BX_CODIGOS_ACESSO " &
                "WHERE LOWER([EMAIL]) = LOWER(@E)", conn)
                cmd.Parameters.AddWithValue("@E", email.Trim())
                Using dr = cmd.ExecuteReader()
                    ' No row means nothing was requested, or a successful Validar already deleted
                    ' the code.
                    If Not dr.Read() Then Return ResultadoValidacao.SemCodigoPendente
                    id = Convert.ToInt32(dr("id"))
                    ' CHAR(6) comes back padded, hence the Trim on the stored value. The typed
                    ' code is not trimmed, so " 123456" counts as a wrong attempt.
                    certo = dr("CODIGO").ToString().Trim()
                    tentativas = Convert.ToInt32(dr("TENTATIVAS"))
                    expira = Convert.ToDateTime(dr("DT_EXPIRA"))
                End Using
            End Using

            ' The reader is already closed here, so the DELETE or UPDATE below can reuse the
            ' connection. Attempts are checked before expiry, so an exhausted code reports
            ' TentativasEsgotadas even when it has also expired. Neither early return changes the
            ' row.
            If tentativas >= MAX_TENTATIVAS Then Return ResultadoValidacao.TentativasEsgotadas
            If Date.Now > expira Then Return ResultadoValidacao.Expirado

            ' This is an exact, case-sensitive string comparison. A match deletes the row, so the
            ' same code cannot succeed twice.
            If codigo = certo Then
                Using cmd As New SqlCommand("DELETE FROM dbo.BX_CODIGOS_ACESSO WHERE [id]=@ID", conn)
                    cmd.Parameters.AddWithValue("@ID", id)
                    cmd.ExecuteNonQuery()
                End Using
                Return ResultadoValidacao.Ok
            End If

            ' Only a wrong guess on a live, unexhausted code reaches this point and is counted.
            Using cmd As New SqlCommand(
                "UPDATE dbo.BX_CODIGOS_ACESSO SET [TENTATIVAS]=[TENTATIVAS]+1 WHERE [id]=@ID", conn)
                cmd.Parameters.AddWithValue("@ID", id)
                cmd.ExecuteNonQuery()
            End Using
            ' Uses the value read plus one instead of rereading the row. A stored 4 becomes 5 and
            ' returns TentativasEsgotadas; a stored 2 becomes 3 and returns CodigoIncorreto.
            Return If(tentativas + 1 >= MAX_TENTATIVAS, ResultadoValidacao.TentativasEsgotadas, ResultadoValidacao.CodigoIncorreto)
        End Using
    End Function

End Class
