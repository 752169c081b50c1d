' Supports the engine's browser session and the SQL Server bookkeeping of payroll competencies for
' one CNPJ. On the browser side it waits for Chrome's debugging port, builds options that attach
' to that port, trims page memory and sessionStorage, and polls the download folder for a finished
' file. On the database side it loads pending competencies, which are either whole months or
' date-range partitions, and stamps request dates and request numbers on them. Later it maps a
' request number back to a month and year to rename the downloaded file and stamp its download
' date. Partition rows take precedence throughout: a monthly row is updated directly only when it
' has no partitions. Each database method opens its own connection from ConnString, and most of
' the queries filter by _cnpj.
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports System.Security.Cryptography
Imports Microsoft.Data.SqlClient
Imports System.Text.Json
Imports System.Net.Http
Imports ClosedXML.Excel

Partial Public Class RpaEngine

    ' ============================================================
    '  AGUARDA ARQUIVO COMPLETAMENTE BAIXADO
    '  Retorna o caminho do arquivo novo, ou vazio se expirou
    ' ============================================================
    Private Shared Function AguardarNovoArquivo(
            pasta As String,
            antes As HashSet(Of String),
            timeout As TimeSpan) As String

        ' The timeout is measured in wall-clock time from the call. The Sleep at the top of the
        ' loop means the method waits at least 500 ms even when a new file is already there.
        Dim inicio = DateTime.Now

        While (DateTime.Now - inicio) < timeout

            Threading.Thread.Sleep(500)

            ' GetFiles returns full paths, so antes must hold paths in the same form for Contains
            ' to recognise files that existed before the download.
            Dim atual = IO.Directory.GetFiles(pasta)

            For Each arq In atual
                ' Lowercasing the extension means ".CRDOWNLOAD" and ".TMP" are skipped as well.
                Dim ext = IO.Path.GetExtension(arq).ToLower()

                ' Ignora arquivos temporários do Chrome
                If ext = ".tmp" OrElse ext = ".crdownload" Then Continue For

                ' Arquivo novo detectado
                If Not antes.Contains(arq) Then
                    ' Aguarda 800ms para garantir que o arquivo não está mais
                    ' sendo escrito (grava em partes)
                    Threading.Thread.Sleep(800)
                    ' The first new non-temporary file in enumeration order is returned. If
                    ' several new files appeared, which one comes back is not fixed.
                    Return arq
                End If
            Next
        End While

        ' Expirou — nada foi baixado
        Return String.Empty

    End Function

    ''' <summary>
    ''' Calls the page's gc function only when it is exposed, then resets window._cache and drops
    ''' window._dados. Errors are swallowed both inside the script and in .NET, so a failure leaves
    ''' the page as it was.
    ''' </summary>
    Private Sub LimparMemoriaV8(driver As IWebDriver)
        Try
            CType(driver, IJavaScriptExecutor).ExecuteScript(
                "try{if(typeof gc==='function')gc();}catch(e){}" &
                "try{if(window._cache)window._cache={};if(window._dados)window._dados=null;}catch(e){}")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Empties sessionStorage but first saves the token, sessionId and userInfo entries and writes
    ''' them back afterwards. A key that was absent is not recreated, because getItem yields null
    ''' and the falsy fallback skips the setItem. All errors are swallowed.
    ''' </summary>
    Private Sub LimparCacheNavegador(driver As IWebDriver)
        Try
            CType(driver, IJavaScriptExecutor).ExecuteScript(
                "try{var t=sessionStorage.getItem('token')||'';" &
                      "var s=sessionStorage.getItem('sessionId')||'';" &
                      "var u=sessionStorage.getItem('userInfo')||'';" &
                      "sessionStorage.clear();" &
                      "if(t)sessionStorage.setItem('token',t);" &
                      "if(s)sessionStorage.setItem('sessionId',s);" &
                      "if(u)sessionStorage.setItem('userInfo',u);}catch(e){}")
        Catch
        End Try
    End Sub

        ' ============================================================
        '  AGUARDA PORTA TCP CONECTAR
        '  Polling rápido em janela curta até o Chrome abrir o socket
        '  de DevTools.
        ' ============================================================
    Private Sub AguardarPortaAtiva(host As String, porta As Integer, timeoutMs As Integer)
        ' A Stopwatch keeps the timeout independent of changes to the system clock.
        Dim sw = Stopwatch.StartNew()
        ' This flag makes the handoff message appear only once, however many loop passes follow
        ' the launcher's exit.
        Dim handoffDetectado As Boolean = False
        Do While sw.ElapsedMilliseconds < timeoutMs
            Try
                Using cli As New Net.Sockets.TcpClient()
                    ' Each attempt is capped at 300 ms by the wait handle, so a silent port cannot
                    ' stall the loop past the timeout by much.
                    Dim ar = cli.BeginConnect(host, porta, Nothing, Nothing)
                    ' The wait handle also signals when the connection is refused, so Connected is
                    ' what confirms the socket actually opened.
                    If ar.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(300)) AndAlso cli.Connected Then
                        cli.EndConnect(ar)
                        Return
                    End If
                End Using
            Catch
            End Try
            ' A non-zero exit code from the launched process fails fast. Exit code 0 is treated as
            ' a handoff to another browser process, and the loop keeps polling the port.
            If _chromeProcess IsNot Nothing AndAlso _chromeProcess.HasExited Then
                If _chromeProcess.ExitCode <> 0 Then
                    Throw New InvalidOperationException(
            $"O chrome.exe encerrou antes de abrir a porta {porta} " &
            $"(codigo {_chromeProcess.ExitCode}). Verifique o caminho do " &
            "executavel e a pasta de perfil.")
                End If
                ' Lancador saiu limpo (handoff): continua aguardando a porta.
                If Not handoffDetectado Then
                    handoffDetectado = True
                    Log("[CHROME] Lancador finalizou (handoff) — aguardando " &
            $"a porta {porta} abrir no processo do navegador...")
                End If
            End If
            ' Each pass takes up to about 300 ms of connect wait plus this 200 ms pause.
            Threading.Thread.Sleep(200)
        Loop
        ' The seconds in the message come from CInt, which rounds to even: 15000 ms reports 15 s,
        ' and 2500 ms reports 2 s.
        Throw New TimeoutException($"A porta de depuracao {porta} nao respondeu em {CInt(timeoutMs / 1000)}s.")
    End Sub

    ''' <summary>
    ''' Sets only DebuggerAddress, so the driver attaches to a Chrome already listening on loopback
    ''' at _porta, which AguardarPortaAtiva waits for, instead of starting a new browser.
    ''' </summary>
    Private Function CriarOptions() As ChromeOptions
        Dim opt As New ChromeOptions()
        opt.DebuggerAddress = $"127.0.0.1:{_porta}"
        Return opt
    End Function

    Private Sub Log(msg As String)
        ' With no callback set, messages are silently dropped.
        _cbLog?.Invoke(msg)
    End Sub

    ''' <summary>
    ''' Leaves ano and mes untouched when there is no row for the CNPJ or the query fails, so the
    ''' caller's initial values stand. TRY_CAST with COALESCE turns non-numeric values into 0.
    ''' Example: rows 2023/12 and 2024/03 give ano = 2024 and mes = 3.
    ''' </summary>
    Private Sub ObterUltimoPeriodoProcessado(ByRef ano As Integer, ByRef mes As Integer)
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                Using cmd As New SqlCommand(
                "SELECT TOP 1 COALESCE(TRY_CAST(Ano AS INT),0),
                          COALESCE(TRY_CAST(Mes AS INT),0)
             FROM ESOCIAL_FolhaSituacao WHERE CNPJ=@CNPJ
             ORDER BY TRY_CAST(Ano AS INT) DESC, TRY_CAST(Mes AS INT) DESC", cn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then
                            ' GetInt32 is valid here because COALESCE guarantees an integer in
                            ' both columns.
                            ano = rd.GetInt32(0) : mes = rd.GetInt32(1)
                        End If
                    End Using
                End Using
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Upsert keyed by Ano, Mes and CNPJ. DataCriacao is written only on insert, while
    ''' DataAtualizacao is refreshed on both paths. Unlike most methods here, there is no Try, so
    ''' database errors reach the caller.
    ''' </summary>
    Private Sub GravarStatusBanco(mes As String, ano As String, status As String)
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            Using cmd As New SqlCommand(
            "IF EXISTS(SELECT 1 FROM ESOCIAL_FolhaSituacao WHERE Ano=@Ano AND Mes=@Mes AND CNPJ=@CNPJ)
             BEGIN
               UPDATE ESOCIAL_FolhaSituacao
                  SET Situacao=@Status, DataAtualizacao=GETDATE()
               WHERE Ano=@Ano AND Mes=@Mes AND CNPJ=@CNPJ
             END ELSE BEGIN
               INSERT INTO ESOCIAL_FolhaSituacao
                 (Ano,Mes,Situacao,DataCriacao,DataAtualizacao,CNPJ)
               VALUES(@Ano,@Mes,@Status,GETDATE(),GETDATE(),@CNPJ)
             END", cn)
                cmd.Parameters.AddWithValue("@Ano", ano)
                cmd.Parameters.AddWithValue("@Mes", mes)
                cmd.Parameters.AddWithValue("@Status", status)
            cmd.Parameters.AddWithValue("@CNPJ", _cnpj)

            cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates the partition table and its two indexes only when the table is missing. ON DELETE
    ''' CASCADE removes the partitions when their monthly row is deleted. Failures are logged rather
    ''' than thrown.
    ''' </summary>
    Private Sub GarantirTabelaParticao()
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                Using cmd As New SqlCommand(
                "IF OBJECT_ID('dbo.ESOCIAL_FolhaParticao','U') IS NULL
             BEGIN
                 CREATE TABLE dbo.ESOCIAL_FolhaParticao (
                     Id               INT IDENTITY(1,1) PRIMARY KEY,
                     FolhaSituacaoId  INT          NOT NULL,
                     CNPJ             VARCHAR(20)  NOT NULL,
                     Ano              VARCHAR(4)   NOT NULL,
                     Mes              VARCHAR(2)   NOT NULL,
                     DataInicio       DATE         NOT NULL,
                     DataFim          DATE         NOT NULL,
                     NumSolicitacao   VARCHAR(50)  NULL,
                     DataSolicitacao  DATETIME     NULL,
                     DataDownload     DATETIME     NULL,
                     DataCriacao      DATETIME     NOT NULL DEFAULT GETDATE(),
                     CONSTRAINT FK_FolhaParticao_FolhaSituacao
                         FOREIGN KEY (FolhaSituacaoId)
                         REFERENCES dbo.ESOCIAL_FolhaSituacao(Id)
                         ON DELETE CASCADE
                 );
                 CREATE INDEX IX_FolhaParticao_Folha
                     ON dbo.ESOCIAL_FolhaParticao(FolhaSituacaoId);
                 CREATE INDEX IX_FolhaParticao_NumSol
                     ON dbo.ESOCIAL_FolhaParticao(NumSolicitacao);
             END", cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Log($"[BD] GarantirTabelaParticao: {ex.Message}")
        End Try
    End Sub

    ' ============================================================
    '  CARREGA COMPETENCIAS PENDENTES NO ESOCIAL_FolhaParticao
    '  Retorna partições ainda não solicitadas e cujo período é
    '  anterior ao mês atual
    ' ============================================================
    Private Function CarregarCompetenciasBanco() As List(Of CompetenciaItem)
        Dim lista As New List(Of CompetenciaItem)

        ' Runs before the query because the query joins ESOCIAL_FolhaParticao and would fail if
        ' the table did not exist.
        GarantirTabelaParticao()

        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                ' The first branch returns partitions not yet requested. The second returns
                ' unrequested monthly rows that have no partitions, with the whole month as their
                ' range and ParticaoId 0. Both branches keep only competencies before the current
                ' month: in April 2024, Ano "2024" and Mes "03" gives 2024-03-01 to 2024-03-31 and
                ' is kept, while April is not. Ano and Mes that fail the date cast drop out.
                Using cmd As New SqlCommand(
                "SELECT ParticaoId, Id, Ano, Mes, DataInicio, DataFim FROM (
                SELECT p.Id AS ParticaoId, f.Id, f.Ano, f.Mes,
                       p.DataInicio, p.DataFim
                  FROM ESOCIAL_FolhaParticao p
                  INNER JOIN ESOCIAL_FolhaSituacao f ON f.Id = p.FolhaSituacaoId
                 WHERE f.CNPJ=@CNPJ AND p.DataSolicitacao IS NULL
                   AND TRY_CAST(CONCAT(TRIM(f.Ano),'-',TRIM(f.Mes),'-01') AS DATE)
                       < DATEFROMPARTS(YEAR(GETDATE()),MONTH(GETDATE()),1)
                UNION ALL
                SELECT 0 AS ParticaoId, f.Id, f.Ano, f.Mes,
                       TRY_CAST(CONCAT(TRIM(f.Ano),'-',TRIM(f.Mes),'-01') AS DATE),
                       EOMONTH(TRY_CAST(CONCAT(TRIM(f.Ano),'-',TRIM(f.Mes),'-01') AS DATE))
                  FROM ESOCIAL_FolhaSituacao f
                 WHERE f.CNPJ=@CNPJ AND f.DataSolicitacao IS NULL
                   AND TRY_CAST(CONCAT(TRIM(f.Ano),'-',TRIM(f.Mes),'-01') AS DATE)
                       < DATEFROMPARTS(YEAR(GETDATE()),MONTH(GETDATE()),1)
                   AND NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaParticao p
                                    WHERE p.FolhaSituacaoId = f.Id)
             ) t
             WHERE DataInicio IS NOT NULL AND DataFim IS NOT NULL
             ORDER BY Ano, Mes, DataInicio", cn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            ' Skips nulls a second time on the client, even though the query's
                            ' outer WHERE already filters them.
                            If IsDBNull(rd("DataInicio")) OrElse IsDBNull(rd("DataFim")) Then Continue While
                            Dim comp As New CompetenciaItem
                            ' ParticaoId 0 marks a monthly row, which GravarSolicitacaoBanco uses
                            ' to pick which table to stamp.
                            comp.ParticaoId = Convert.ToInt32(rd("ParticaoId"))
                            comp.Id = Convert.ToInt32(rd("Id"))
                            comp.Ano = rd("Ano").ToString().Trim()
                            ' Pads a one-digit month, so "3" becomes "03", matching the two-digit
                            ' form used in file names.
                            comp.Mes = rd("Mes").ToString().PadLeft(2, "0"c)
                            ' Both dates use the dd/MM/yyyy pattern that ParseData reads back
                            ' later.
                            comp.DataInicio = Convert.ToDateTime(rd("DataInicio")).ToString("dd/MM/yyyy")
                            comp.DataFim = Convert.ToDateTime(rd("DataFim")).ToString("dd/MM/yyyy")
                            lista.Add(comp)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' On error the rows read so far are still returned, so the list may be partial or
            ' empty.
            Log($"[BD] CarregarCompetencias: {ex.Message}")
        End Try

        Return lista
    End Function

    ' ============================================================
    '  REGISTRA DATA DE SOLICITAÇÃO NO BANCO
    '  Se ParticaoId > 0 → grava na partição e, se todas as partições
    '  da competência já foram solicitadas, atualiza Folha Situação
    ' ============================================================
    Private Sub GravarSolicitacaoBanco(comp As CompetenciaItem)
        Using cn As New SqlConnection(ConnString)
            cn.Open()

            If comp.ParticaoId > 0 Then
                Using cmd As New SqlCommand(
                "UPDATE ESOCIAL_FolhaParticao
                        SET DataSolicitacao=GETDATE() WHERE Id=@Id", cn)
                    cmd.Parameters.AddWithValue("@Id", comp.ParticaoId)
                    cmd.ExecuteNonQuery()
                End Using

                ' Runs on the same connection after the partition update, so it already sees that
                ' stamp. Example: with three partitions, only the call for the last unrequested
                ' one finds none left and stamps the monthly row.
                Using cmd As New SqlCommand(
            "IF NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaParticao
                                     WHERE FolhaSituacaoId=@FolhaId
                                       AND DataSolicitacao IS NULL)
                        UPDATE ESOCIAL_FolhaSituacao
                           SET DataSolicitacao=GETDATE() WHERE Id=@FolhaId", cn)
                cmd.Parameters.AddWithValue("@FolhaId", comp.Id)
                cmd.ExecuteNonQuery()
                End Using
            Else
                ' A competency without partitions is stamped directly on its monthly row by Id.
                Using cmd As New SqlCommand(
            "UPDATE ESOCIAL_FolhaSituacao
                        SET DataSolicitacao=GETDATE() WHERE ID=@Id", cn)
                    cmd.Parameters.AddWithValue("@Id", comp.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End If

        End Using
    End Sub

    ' ============================================================
    '  ATUALIZA NÚMERO DE SOLICITAÇÃO NO BANCO
    '  Correlaciona por DataInicio/DataFim → partição; sem partição → Folha Situação
    ' ============================================================
    Private Sub AtualizarSolicitacaoBanco(reg As RegistroSolicitacao)
        ' ParseData yields either a Date or DBNull, which can be passed straight as a parameter.
        Dim dtIni = ParseData(reg.DataInicio)
        Dim dtFim = ParseData(reg.DataFim)
        Using cn As New SqlConnection(ConnString)
            cn.Open()

            ' Looks first for a partition of this CNPJ with exactly this date range. If any row is
            ' updated, the monthly fallback is skipped.
            If dtIni IsNot DBNull.Value AndAlso dtFim IsNot DBNull.Value Then
                Using cmd As New SqlCommand(
                "UPDATE p SET p.NumSolicitacao=@NumeroSolicitacao
                       FROM ESOCIAL_FolhaParticao p
                       WHERE p.CNPJ=@CNPJ
                         AND p.DataInicio=@DataInicio
                         AND p.DataFim=@DataFim", cn)
                    cmd.Parameters.AddWithValue("@NumeroSolicitacao", reg.NumeroSolicitacao)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    cmd.Parameters.AddWithValue("@DataInicio", dtIni)
                    cmd.Parameters.AddWithValue("@DataFim", dtFim)
                    If cmd.ExecuteNonQuery() > 0 Then Return
                End Using
            End If

            ' The fallback matches the monthly row by the month and year of DataInicio, and only
            ' when that row has no partitions. When dtIni is DBNull, MONTH and YEAR yield NULL and
            ' no row is updated.
            Using cmd As New SqlCommand(
            "UPDATE ESOCIAL_FolhaSituacao
                    SET NumSolicitacao=@NumeroSolicitacao
                  WHERE CONVERT(int,MES)=MONTH(@DataInicio)
                    AND CONVERT(int,ANO)=YEAR(@DataInicio)
                    AND CNPJ=@CNPJ
                    AND NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaParticao p
                                     WHERE p.FolhaSituacaoId=ESOCIAL_FolhaSituacao.Id)", cn)
                cmd.Parameters.AddWithValue("@NumeroSolicitacao", reg.NumeroSolicitacao)
                cmd.Parameters.AddWithValue("@DataInicio", dtIni)
                cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' ============================================================
    '  RECUPERA MES/ANO DE UMA COMPETENCIA PELO NUMERO DE SOLICITACAO
    '  Correlação: ESOCIAL_FolhaParticao (partição) tem precedência
    '              sobre ESOCIAL_FolhaSituacao (competência mensal)
    '  Retorna True em caso de sucesso
    ' ============================================================
    Private Function ObterCompetenciaPorNumSol(numSol As String, ByRef mes As String, ByRef ano As String) As Boolean
        ' Returns False, leaving mes and ano unchanged, both when no row matches and when the
        ' query fails; failures are also logged.
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                ' Ordem 0 puts partition matches ahead of monthly ones, and TOP 1 takes the first
                ' row. Among rows with equal Ordem, which one is taken is not fixed.
                Using cmd As New SqlCommand(
                "
SELECT TOP 1 Mes, Ano FROM (
    SELECT p.Mes, p.Ano, 0 AS Ordem
      FROM ESOCIAL_FolhaParticao p
     WHERE p.CNPJ=@CNPJ AND p.NumSolicitacao=@Num
    UNION ALL
    SELECT f.Mes, f.Ano, 1 AS Ordem
      FROM ESOCIAL_FolhaSituacao f
     WHERE f.CNPJ=@CNPJ AND f.NumSolicitacao=@Num
) t ORDER BY Ordem", cn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    cmd.Parameters.AddWithValue("@Num", numSol)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then
                            ' The value is trimmed before padding, so " 3" becomes "03".
                            mes = rd("Mes").ToString().Trim().PadLeft(2, "0"c)
                            ano = rd("Ano").ToString().Trim()
                            Return True
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Log($"[BD] ObterCompetenciaPorNumSol {numSol}: {ex.Message}")
        End Try
        Return False
    End Function

    ' ============================================================
    '  RENOMEIA ARQUIVO DE DOWNLOAD
    '  Padrão: CNPJ_MES_ANO_NUMSOL.xlsx
    ' ============================================================
    Private Function RenomearArquivoDownload(caminho As String, numSol As String) As String
        Try
            Dim mes As String = ""
            Dim ano As String = ""

            ' When the request number cannot be resolved, the file keeps its current name and
            ' path.
            If Not ObterCompetenciaPorNumSol(numSol, mes, ano) Then
                Log($"[REN] {numSol}: competencia nao localizada no banco — " &
                    "arquivo mantido com o nome original.")
                Return caminho
            End If

            Dim extensao = IO.Path.GetExtension(caminho)

            ' Padrão: CNPJ_MES_ANO_NUMSOL.xlsx
            Dim nomeNovo = $"{_cnpj}_{mes}_{ano}_{numSol}{extensao}"

            ' Remove caracteres inválidos para nome de arquivo no Windows
            For Each c In IO.Path.GetInvalidFileNameChars()
                ' Replaces every character Windows rejects in file names, so a '/' in any part of
                ' the name becomes '_'.
                nomeNovo = nomeNovo.Replace(c, "_"c)
            Next

            ' The renamed file stays in the same folder as the download.
            Dim novoPath = IO.Path.Combine(IO.Path.GetDirectoryName(caminho), nomeNovo)

            ' Collision suffixes start at 2 and always build on the base name. If X.xlsx exists,
            ' X_2.xlsx is tried, then X_3.xlsx. The loop also stops when the candidate is the
            ' source file itself.
            Dim seq As Integer = 2
            While IO.File.Exists(novoPath) AndAlso Not novoPath.Equals(caminho, StringComparison.OrdinalIgnoreCase)
                novoPath = IO.Path.Combine(
                IO.Path.GetDirectoryName(caminho),
                $"{IO.Path.GetFileNameWithoutExtension(nomeNovo)}_{seq}{extensao}")
                seq += 1
            End While
            ' The file already has the target name, so there is nothing to move.
            If novoPath.Equals(caminho, StringComparison.OrdinalIgnoreCase) Then Return caminho

            ' Arquivo pode estar bloqueado por outro processo — retry com
            ' pausa curta antes de desistir
            For tentativa = 1 To 5
                Try
                    ' Up to five attempts, 500 ms apart, cover a file that is still locked, giving
                    ' roughly 2.5 s in total.
                    IO.File.Move(caminho, novoPath)
                    Log($"[REN] {IO.Path.GetFileName(caminho)} -> " &
                    $"{IO.Path.GetFileName(novoPath)}")
                    Return novoPath
                Catch
                    Threading.Thread.Sleep(500)
                End Try
            Next
            ' Every return path gives the caller either the new path or the original one, so the
            ' caller can keep using the result.
            Log($"[REN] {numSol}: arquivo em uso — mantido o nome original.")
            Return caminho

        Catch ex As Exception
            Log($"[REN] {numSol}: {ex.Message} — mantido o nome original.")
            Return caminho
        End Try
    End Function

    ' ============================================================
    '  MARCA COMPETÊNCIA COMO BAIXADA — REGISTRA DATA NO BANCO
    ' ============================================================
    Private Sub AtualizaDownload(numSolicitacao As String)
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()

                ' Tenta atualizar partição correspondente
                Dim afetados As Integer = 0
                ' Stamps every partition of this CNPJ carrying the request number. The count
                ' decides between the partition path and the monthly path.
                Using cmd As New SqlCommand(
                "UPDATE ESOCIAL_FolhaParticao SET DataDownload=GETDATE()
                      WHERE NumSolicitacao=@NumSolicitacao AND CNPJ=@CNPJ", cn)
                    cmd.Parameters.AddWithValue("@NumSolicitacao", numSolicitacao)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    afetados = cmd.ExecuteNonQuery()
                End Using

                ' The monthly row is stamped only when none of its partitions still lacks
                ' DataDownload, which mirrors the roll-up in GravarSolicitacaoBanco.
                If afetados > 0 Then
                    ' Se todas as partições da competência estão baixadas → atualiza folha
                    Using cmd As New SqlCommand(
                    "UPDATE f SET f.DataDownload=GETDATE()
                           FROM ESOCIAL_FolhaSituacao f
                           WHERE f.Id IN (SELECT FolhaSituacaoId
                                            FROM ESOCIAL_FolhaParticao
                                           WHERE NumSolicitacao=@NumSolicitacao
                                             AND CNPJ=@CNPJ)
                             AND NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaParticao p
                                              WHERE p.FolhaSituacaoId=f.Id
                                                AND p.DataDownload IS NULL)", cn)
                        cmd.Parameters.AddWithValue("@NumSolicitacao", numSolicitacao)
                        cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' Sem partição → atualiza folha diretamente
                    Using cmd As New SqlCommand(
                    "UPDATE ESOCIAL_FolhaSituacao SET DataDownload=GETDATE()
                      WHERE NumSolicitacao=@NumSolicitacao AND CNPJ=@CNPJ", cn)
                        ' No partition carried the number, so the monthly row holding it is
                        ' stamped directly.
                        cmd.Parameters.AddWithValue("@NumSolicitacao", numSolicitacao)
                        cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
            End Using

        Catch ex As Exception
            Log($"[BD] AtualizaDownload: {ex.Message}")
        End Try
    End Sub

    ' ============================================================
    '  PARSE DE DATA dd/MM/yyyy
    ' ============================================================
    Private Shared Function ParseData(valor As String) As Object
        ' Blank input, or text not in the exact dd/MM/yyyy pattern, gives DBNull. Under the
        ' invariant culture "05/03/2024" parses to 5 March 2024, while "5/3/2024" fails and gives
        ' DBNull.
        If String.IsNullOrWhiteSpace(valor) Then Return DBNull.Value
        Dim dt As Date
        If Date.TryParseExact(valor, "dd/MM/yyyy",
                          Globalization.CultureInfo.InvariantCulture,
                          Globalization.DateTimeStyles.None, dt) Then
            Return dt
        End If
        Return DBNull.Value
    End Function

    Public Property PastaDownload As String
        Get
            ' The folder is resolved lazily from _cnpj and SiglaCliente on first read. Setting a
            ' blank value makes the next read resolve it again.
            If String.IsNullOrWhiteSpace(_pastaDownload) Then
                _pastaDownload = RpaPastas.CaminhoDestinoCNPJ(_cnpj, SiglaCliente)
            End If
            Return _pastaDownload
        End Get
        Set(value As String)
            _pastaDownload = value
        End Set
    End Property

End Class
