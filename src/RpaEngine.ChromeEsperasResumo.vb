Imports SeldaRen.WorkspaceManager
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports UglyToad.PdfPig
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.DevTools
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI                    ' SelectElement — dropdown <select> HTML nativo
Imports System.Net.Mail
Imports System.Net
Imports Microsoft.Data.SqlClient
Imports ClosedXML.Excel
Imports System.IO
Imports System.IO.Compression

Partial Public Class RpaEngine

    ' ── Estado interno ────────────────────────────────────────────────────────
    Private _cookieHeader As String = ""
    Private _userAgent As String = ""
    Private _sessaoInvalida As Boolean = False
    Private _dlTotal As Integer = 0
    Private _dlFeitos As Integer = 0
    Private ReadOnly _porta As Integer

    ' Cancelamento cooperativo: setado por Cancelar().
    Private _cancelado As Boolean = False
    Public Sub Cancelar()
        _cancelado = True
    End Sub

    ' ── Gerenciamento do processo Chrome externo ──────────────────────────────
    Private _chromeProcess   As Process
    Private _pidsChrome      As New List(Of Integer)
    Private _perfilChrome    As String = ""
    Private _pastaDownload   As String = ""

    Public Property SiglaCliente As String = ""

    ' ── Callbacks de UI ───────────────────────────────────────────────────────
    Private ReadOnly _cbLog    As Action(Of String)
    Private ReadOnly _cbPasso  As Action(Of Integer, String)
    Private ReadOnly _cbBotoes As Action

    ' ── Constantes de timeout ─────────────────────────────────────
    ' T_CURTO (5s elemento leve), T_LONGO (10s aguardar página/elemento pesado) e POLL_MS
    ' (intervalo entre as tentativas dos loops de espera).
    Private Const T_CURTO As Integer = 5

    ' ── Renovação automática de sessão ────────────────────────────────────────
    ' O sistema exibe periodicamente um modal "Mensagem de Expiração" com
    ' <button id="btnRenovarSessao" onclick="Renovar(this);">OK</button>.
    ' Os loops de espera detectam o modal e clicam em OK, mantendo a sessão viva.
    Private _ultimaVerifSessao As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Detecta o modal de expiração de sessão (id btnRenovarSessao visível) e clica
    ''' em OK para renovar a sessão, liberando os demais elementos da janela.
    ''' Chamada pelos loops de espera. Throttle de 5s para não sobrecarregar.
    ''' Retorna True se um modal foi detectado e renovado.
    ''' </summary>
    Private Function RenovarSessaoSeNecessario(driver As IWebDriver) As Boolean
        ' Every error is swallowed, including a closed window or a navigation in progress. The
        ' method then simply reports that no modal was handled.
        Try
            If driver Is Nothing Then Return False
            ' Throttle: verifica no máximo 1x a cada 5 segundos
            If (DateTime.Now - _ultimaVerifSessao).TotalSeconds < 5 Then Return False
            _ultimaVerifSessao = DateTime.Now

            ' offsetParent is null for an element hidden with display:none, so a button that
            ' exists but is hidden is not clicked.
            Dim js = TryCast(driver, IJavaScriptExecutor)
            If js Is Nothing Then Return False

            ' Procura pelo botão de renovação (visível) e clica nele via JS
            Dim clicou = js.ExecuteScript(
                "var b = document.getElementById('btnRenovarSessao');" &
                "if (b && b.offsetParent !== null) { b.click(); return true; }" &
                "return false;")

            If clicou IsNot Nothing AndAlso CBool(clicou) Then
                _cbLog?.Invoke("[SESSAO] Modal de expiracao detectado — sessao renovada automaticamente (OK).")
                Threading.Thread.Sleep(1000)
                Return True
            End If
        Catch
        End Try
        Return False
    End Function

#Region " Utilitários de espera — padrão único do script "

    ' ════════════════════════════════════════════════════════════════════════════
    '  ESPERAS POR POLLING.
    '
    '  Os três padrões base (AteBooleano / AteElemento / AteListaElementos) recebem
    '  um timeout único em SEGUNDOS e um predicado. Entre as tentativas renovam a
    '  sessão (RenovarSessaoSeNecessario) e aguardam Thread.Sleep(POLL_MS).
    ' ════════════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Espera booleana — repete o predicado até retornar True.
    ''' Usa Thread.Sleep(POLL_MS) quando o predicado retorna False, renovando a sessão.
    ''' Lança WebDriverTimeoutException ao estourar o timeout.
    ''' </summary>
    Private Sub AteBooleano(driver As IWebDriver, timeoutSeg As Integer,
                            predBooleano As Func(Of IWebDriver, Boolean))
        ' If timeoutSeg is zero or negative, the loop body never runs and the method throws
        ' immediately without calling the predicate. Exceptions thrown by the predicate count as
        ' "not yet".
        Dim limite As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        Do While DateTime.Now < limite
            RenovarSessaoSeNecessario(driver)
            Try
                If predBooleano(driver) Then Exit Sub
            Catch
            End Try
            Thread.Sleep(POLL_MS)
        Loop
        Throw New WebDriverTimeoutException($"Timeout ({timeoutSeg}s) aguardando condicao.")
    End Sub

    ''' <summary>
    ''' Espera booleana silenciosa — se estourar o timeout apenas segue,
    ''' sem lançar exceção. Evita a repetição de try/catch em cada chamada.
    ''' </summary>
    Private Sub AteBooleanoOuIgnora(driver As IWebDriver, timeoutSeg As Integer,
                                    predBooleano As Func(Of IWebDriver, Boolean))
        ' Only the timeout is swallowed. AteBooleano catches predicate exceptions itself, so in
        ' practice this call never throws.
        Try
            AteBooleano(driver, timeoutSeg, predBooleano)
        Catch ex As WebDriverTimeoutException
        End Try
    End Sub

    ''' <summary>
    ''' Espera elemento único — predElemento retorna o IWebElement (null/exceção = ainda
    ''' não apareceu). Assim que o elemento é encontrado, retorna-o. Renova a sessão
    ''' entre as tentativas.
    ''' </summary>
    Private Function AteElemento(driver As IWebDriver, timeoutSeg As Integer,
                                 predElemento As Func(Of IWebDriver, IWebElement)) As IWebElement
        Dim limite As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        Do While DateTime.Now < limite
            RenovarSessaoSeNecessario(driver)
            Try
                Dim el = predElemento(driver)
                If el IsNot Nothing Then Return el
            Catch
            End Try
            Thread.Sleep(POLL_MS)
        Loop
        Throw New WebDriverTimeoutException($"Timeout ({timeoutSeg}s) aguardando elemento.")
    End Function

    ''' <summary>
    ''' Espera lista — predLista retorna uma IReadOnlyList(Of IWebElement). Assim que
    ''' a lista tiver pelo menos 1 elemento, retorna-a. Renova a sessão entre as
    ''' tentativas.
    ''' </summary>
    Private Function AteListaElementos(driver As IWebDriver, timeoutSeg As Integer,
                                       predLista As Func(Of IWebDriver, IReadOnlyList(Of IWebElement))) _
                             As IReadOnlyList(Of IWebElement)
        Dim limite As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        Do While DateTime.Now < limite
            RenovarSessaoSeNecessario(driver)
            Try
                Dim els = predLista(driver)
                If els IsNot Nothing AndAlso els.Count > 0 Then Return els
            Catch
            End Try
            Thread.Sleep(POLL_MS)
        Loop
        ' Unlike AteBooleano and AteElemento, this method does not throw on timeout. It returns an
        ' empty list, so callers must check Count.
        Return New List(Of IWebElement)()
    End Function

#End Region


    ' =========================================================================
    '  GERENCIAMENTO DE PROCESSOS CHROME
    ' =========================================================================

    Public Sub AbrirChrome(urlInicial As String)
        ' Calling this again while the launched process is alive does nothing, and the existing
        ' session is kept.
        If _chromeProcess IsNot Nothing AndAlso Not _chromeProcess.HasExited Then
            Log($"[INFO] Chrome ja aberto nesta sessao (porta {_porta}) — ignorando.")
            Return
        End If
        ' This is a bind test on loopback. It only shows the port was free at that moment; another
        ' process could still take it before Chrome starts.
        If Not PortaLivreNoSO(_porta) Then
            Throw New InvalidOperationException(
                $"A porta {_porta} ja esta ocupada — provavelmente por um Chrome de " &
                $"execucao anterior que nao foi encerrado. Feche o Chrome do robo (ou " &
                $"finalize chrome.exe no Gerenciador de Tarefas) e tente novamente.")
        End If

        ' The profile folder is keyed by port, so robots running on different ports never share a
        ' profile directory.
        _perfilChrome = $"C:\Selenium\ChromeProfile\P{_porta}"
        If Not Directory.Exists(_perfilChrome) Then Directory.CreateDirectory(_perfilChrome)

        ' Leftover Chrome processes on this profile are killed before LimparLocksPerfil runs, so
        ' no process from this profile is alive during that step.
        EncerrarChromesDoPerfil(_perfilChrome)
        LimparLocksPerfil(_perfilChrome)

        ' A blank or Nothing URL opens about:blank. Otherwise the trimmed URL is passed quoted as
        ' the last argument.
        Dim urlAlvo As String = If(String.IsNullOrWhiteSpace(urlInicial), "about:blank",
                                   urlInicial.Trim())
        ' This snapshot lets the code after startup keep only the chrome.exe processes that
        ' appeared during this launch. Any unrelated Chrome started in the same window is included
        ' as well.
        Dim pidsAntes As New HashSet(Of Integer)(
            Process.GetProcessesByName("chrome").Select(Function(p) p.Id))

        ' The profile path is quoted so a folder name with spaces stays one argument. The debug
        ' port here is the one AguardarPortaAtiva waits on.
        Dim psi As New ProcessStartInfo With {
            .FileName        = LocalizarChromeExe(),
            .Arguments       = String.Join(" ",
                $"--remote-debugging-port={_porta}",
                $"--user-data-dir=""{_perfilChrome}""",
                "--start-maximized", "--no-first-run", "--no-default-browser-check",
                "--disable-notifications",
                "--disable-blink-features=AutomationControlled",
                $"""{urlAlvo}"""),
            .UseShellExecute = False
        }
        _chromeProcess = Process.Start(psi)
        ' Timeout de boot resiliente: em maquinas lentas o Chrome pode demorar mais de 20s
        ' para ativar a porta de debug. Antes de relancar o Chrome (que gerava 2 janelas
        ' de navegador concorrentes), aguarda mais 4s uma unica vez; se o boot terminou
        ' nessa espera extra, adota o navegador da 1a tentativa sem limpar o perfil.
        ' So relanca se o Chrome de fato nao subir.
        Try
            ' Worst-case wait before failing is 20 s, then 4 s, then 1.5 s, then another 20 s. If
            ' the second 20 s wait also fails, the exception reaches the caller.
            AguardarPortaAtiva("127.0.0.1", _porta, 20000)
        Catch ex As Exception
            Dim bootTardio As Boolean = False
            Try
                AguardarPortaAtiva("127.0.0.1", _porta, 4000)
                bootTardio = True
                Log($"[CHROME] Porta {_porta} ativou apos a espera — " &
                    $"navegador da 1a tentativa adotado (sem relancar).")
            Catch
            End Try
            If Not bootTardio Then
                Log($"[CHROME] Porta {_porta} nao abriu ({ex.Message}) — " &
                    $"limpando o perfil e relancando o Chrome...")
                EncerrarChromesDoPerfil(_perfilChrome)
                LimparLocksPerfil(_perfilChrome)
                Thread.Sleep(1500)
                _chromeProcess = Process.Start(psi)
                AguardarPortaAtiva("127.0.0.1", _porta, 20000)
            End If
        End Try

        ' The half-second pause lets Chrome start its child processes before the PID list is
        ' taken.
        Thread.Sleep(500)
        _pidsChrome = Process.GetProcessesByName("chrome") _
                             .Select(Function(p) p.Id) _
                             .Where(Function(id) Not pidsAntes.Contains(id)) _
                             .ToList()

        Log($"Chrome aberto (porta {_porta}, perfil P{_porta}, " &
            $"{_pidsChrome.Count} processo(s)) em {urlAlvo}")
    End Sub

    Public Sub FecharChrome()
        Try
            ' The main window is asked to close first, with up to 3 s to exit, before the process
            ' is killed.
            If _chromeProcess IsNot Nothing AndAlso Not _chromeProcess.HasExited Then
                _chromeProcess.CloseMainWindow()
                If Not _chromeProcess.WaitForExit(3000) Then _chromeProcess.Kill()
            End If
        Catch
        End Try
        For Each pid In _pidsChrome
            Try
                Dim proc = Process.GetProcessById(pid)
                ' In this single-line If, both Kill and WaitForExit run only when the process is
                ' still alive. Processes that are already gone throw and are skipped.
                If Not proc.HasExited Then proc.Kill() : proc.WaitForExit(2000)
            Catch
            End Try
        Next
        _pidsChrome.Clear()
        _chromeProcess = Nothing
    End Sub

    Private Function PortaLivreNoSO(porta As Integer) As Boolean
        Try
            Dim l As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, porta)
            l.Start() : l.Stop()
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Limpeza pontual: mata só os chromes que bloqueiam o perfil DESTE robô
    ''' (identificados pela linha de comando). Nunca retira chromes de outras sessões —
    ''' isso seria um "fechamento em massa" indevido por parte do robô.</summary>
    Private Sub EncerrarChromesDoPerfil(perfil As String)
        Try
            ' This matches any chrome.exe whose command line contains the profile path and
            ' force-stops it. Errors for individual processes are silenced.
            Dim cmd = "Get-CimInstance Win32_Process -Filter \""Name='chrome.exe'\"" | " &
                      "Where-Object { $_.CommandLine -like '*" & perfil &
                      "*' } | ForEach-Object { Stop-Process -Id $_.ProcessId -Force " &
                      "-ErrorAction SilentlyContinue }"
            Dim psi As New ProcessStartInfo("powershell.exe",
                "-NoProfile -ExecutionPolicy Bypass -Command """ & cmd & """") With {
                    .UseShellExecute = False, .CreateNoWindow = True}
            Using p = Process.Start(psi)
                ' The result of WaitForExit is not checked. After 8 s the method continues even if
                ' PowerShell is still running.
                p.WaitForExit(8000)
            End Using
        Catch ex As Exception
            Log($"[CHROME] Limpeza de remanescentes: {ex.Message}")
        End Try
    End Sub


    ' =========================================================================
    '  ESTADO DOS INDICADORES (TOTALIZADORES) NA ESOCIAL_FolhaSituacao
    ' -------------------------------------------------------------------------
    '  As colunas de data e de print da fase ativa (ColunaDataFase /
    '  ColunaPrintFase) registram a captura de cada competencia.
    ' =========================================================================

    ''' <summary>Competencia (ano+mes) pronta para extracao de resumo financeiro.</summary>
    Private Class CompetenciaTotalizador
        ''' <summary>
        ''' Mes holds 1..12 for monthly competencies and 13 for the annual one.
        ''' </summary>
        Public Id  As Integer
        Public Ano As Integer
        Public Mes As Integer
    End Class

    ''' <summary>
    ''' Define a FAIXA do Periodo de Implementacao, marcando FlagImplementacao = 1
    ''' nas competencias da tabela-do-meio ESOCIAL_FolhaSituacao entre o mes/ano
    ''' inicial e o mes/ano final informados.
    ''' </summary>
    ''' <param name="limparAnterior">TRUE = remove flags antigas antes de marcar
    '''   (ressincroniza a selecao atual). FALSE = soma sem remover.</param>
    ''' <param name="reprocessar">TRUE (padrao) = exclui o resumo ja gravado da fase
    '''   no periodo e limpa as colunas de data/print da fase nas competencias
    '''   marcadas, para que sejam capturadas novamente. FALSE = apenas marca.</param>
    ''' <returns>Quantidade de linhas marcadas.</returns>
    Public Function DefinirPeriodoImplementacao(anoInicio As Integer, mesInicio As Integer,
                                                anoFim As Integer, mesFim As Integer,
                                                Optional limparAnterior As Boolean = True,
                                                Optional reprocessar As Boolean = True) As Integer
        ' Competencia codificada como AAAAMM (ex.: 201903) p/ facilitar BETWEEN.
        Dim iniCodigo As Integer = anoInicio * 100 + mesInicio
        ' Example: 03/2019 gives 2019*100+3 = 201903. This ordering matches chronological order,
        ' so BETWEEN works across years.
        Dim fimCodigo As Integer = anoFim * 100 + mesFim
        ' After the swap, iniCodigo <= fimCodigo always holds, so the BETWEEN clauses below never
        ' see an empty range because the order was inverted.
        If iniCodigo > fimCodigo Then
            ' Tolerante a inversao acidental (usuario colocou o periodo de tras pra
            ' frente) — em vez de pular silenciosamente tudo, normalizamos no codigo.
            Dim troca = iniCodigo : iniCodigo = fimCodigo : fimCodigo = troca
        End If

        Dim marcados As Integer = 0
        ' The statements run without a transaction. An error midway leaves the earlier updates
        ' applied; it is logged, and the count accumulated so far is returned.
        Try
            Using conn As New SqlConnection(ConnString)
                conn.Open()
                ' This resets the flag on every competency of the CNPJ, not only those inside the
                ' range. It runs before the marking so that afterwards only the new range is
                ' flagged.
                If limparAnterior Then
                    Using cmd As New SqlCommand(
                        "UPDATE ESOCIAL_FolhaSituacao
                            SET FlagImplementacao = 0
                          WHERE CNPJ = @CNPJ", conn)
                        cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmd.ExecuteNonQuery()
                    End Using
                End If
                ' Ano and Mes are converted with TRY_CAST. A non-numeric or blank value excludes
                ' that row instead of failing the whole UPDATE. Only months 1..12 are matched
                ' here; annual rows are handled by the next statement.
                Using cmd As New SqlCommand(
                    "UPDATE ESOCIAL_FolhaSituacao
                        SET FlagImplementacao = 1
                      WHERE CNPJ = @CNPJ
                        AND TRY_CAST(Ano AS INT) IS NOT NULL
                        AND TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT) BETWEEN 1 AND 12
                        AND (TRY_CAST(Ano AS INT) * 100 +
                             TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT))
                                BETWEEN @Ini AND @Fim", conn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    cmd.Parameters.AddWithValue("@Ini", iniCodigo)
                    cmd.Parameters.AddWithValue("@Fim", fimCodigo)
                    marcados += cmd.ExecuteNonQuery()
                End Using

                ' 13o SALARIO: as linhas anuais (Mes vazio, 0 ou 13) sao marcadas quando
                ' a competencia (Ano, 12) esta dentro do intervalo. Se nenhuma linha
                ' anual for encontrada, registramos um aviso de diagnostico.
                Using cmd13 As New SqlCommand(
                    "UPDATE ESOCIAL_FolhaSituacao
                        SET FlagImplementacao = 1
                      WHERE CNPJ = @CNPJ
                        AND TRY_CAST(Ano AS INT) IS NOT NULL
                        AND (TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT) IS NULL
                             OR TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT) IN (0, 13))
                        AND (TRY_CAST(Ano AS INT) * 100 + 12)
                                BETWEEN @Ini AND @Fim", conn)
                    cmd13.Parameters.AddWithValue("@CNPJ", _cnpj)
                    cmd13.Parameters.AddWithValue("@Ini", iniCodigo)
                    cmd13.Parameters.AddWithValue("@Fim", fimCodigo)
                    Dim marcadosAnuais = cmd13.ExecuteNonQuery()
                    marcados += marcadosAnuais
                    ' This warning fires only when no annual row was marked. The two extra
                    ' conditions compare the December codes of the given start and end years
                    ' against the normalized range, which may have been swapped above.
                    If marcadosAnuais = 0 AndAlso (anoInicio * 100 + 12 >= iniCodigo) AndAlso
                       (anoFim    * 100 + 12 <= fimCodigo + 100) Then
                        Log("[DIAG] Nenhuma linha anual (13o) encontrada para " &
                            "flagar no periodo — verifique se a competencia anual existe " &
                            "na ESOCIAL_FolhaSituacao.")
                    End If
                End Using

                ' REPROCESSAR: marca as competencias do periodo para captura NOVAMENTE
                ' na próxima execução:
                ' 1. Exclui de ESOCIAL_FolhaResumo as linhas da fase ativa no periodo
                '    (incluindo o 13o, Mes = 13, pela competencia (Ano, 12)).
                ' 2. Limpa as colunas de data e de print da fase ativa nas competencias
                '    marcadas de ESOCIAL_FolhaSituacao.
                If reprocessar Then
                    ' Limpa as linhas correspondentes no relatório de resumo da competência
                    Using cmdRes As New SqlCommand(
                        "DELETE r
                           FROM ESOCIAL_FolhaResumo r
                          WHERE r.CNPJ = @CNPJ
                            AND r.Fase = @Fase
                            AND ( (r.Ano * 100 + r.Mes) BETWEEN @Ini AND @Fim
                                  OR (r.Mes = 13 AND (r.Ano * 100 + 12)
                                          BETWEEN @Ini AND @Fim) )", conn)
                        cmdRes.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmdRes.Parameters.AddWithValue("@Fase", FaseAtual)
                        cmdRes.Parameters.AddWithValue("@Ini", iniCodigo)
                        cmdRes.Parameters.AddWithValue("@Fim", fimCodigo)
                        Dim excluidos = cmdRes.ExecuteNonQuery()
                        If excluidos > 0 Then
                            Log($"[OK] {excluidos} registro(s) da fase {FaseAtual} " &
                                $"excluidos de ESOCIAL_FolhaResumo para reinsercao.")
                        End If
                    End Using
                    ' This clears every row of the CNPJ that is currently flagged, not just the
                    ' ones in this range. With limparAnterior = False, competencies flagged
                    ' earlier outside the range are reopened as well.
                    Using cmdDesbloq As New SqlCommand(
                        $"
                        UPDATE ESOCIAL_FolhaSituacao
                            SET {ColunaDataFase} = NULL,
                                {ColunaPrintFase} = NULL
                          WHERE CNPJ = @CNPJ
                            AND FlagImplementacao = 1", conn)
                        cmdDesbloq.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmdDesbloq.ExecuteNonQuery()
                    End Using
                End If
            End Using
            Log("[OK] Periodo de implementacao definido: " &
                $"{mesInicio:00}/{anoInicio} a {mesFim:00}/{anoFim} " &
                $"— {marcados} competencia(s) marcada(s) (incluindo 13o quando aplicavel).")
        Catch ex As Exception
            Log($"[BD] DefinirPeriodoImplementacao: {ex.Message}")
        End Try
        Return marcados
    End Function

    ''' <summary>Lista as competências com FlagImplementacao = 1 do CNPJ.
    ''' Por padrão, retorna APENAS as ausentes (coluna de data da fase IS NULL).
    ''' Com ForcarTotalizador=True, retorna TODAS as com flag.</summary>
    Private Function CarregarCompetenciasTotalizador() As List(Of CompetenciaTotalizador)
        ' There is no Try here. Connection or query errors propagate to the caller.
        Dim lista As New List(Of CompetenciaTotalizador)()
        ' ForcarTotalizador=True  -> pega TODAS as com flag.
        ' ForcarTotalizador=False -> pega só as que ainda nao tem data na coluna da fase ativa.
        Dim filtroDownload = If(ForcarTotalizador, "1=1", $"{ColunaDataFase} IS NULL")
        ' Rows whose Mes is not 1..12 come back as MesI = 13. ORDER BY then places the annual
        ' competency after December of the same year, and the resumo is stored under Mes = 13,
        ' which is the value the reprocess DELETE looks for.
        Dim sql = $"
SELECT Id,
       TRY_CAST(Ano AS INT) AS AnoI,
       CASE WHEN TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT) BETWEEN 1 AND 12
            THEN TRY_CAST(NULLIF(LTRIM(RTRIM(Mes)),'') AS INT)
            ELSE 13 END AS MesI
  FROM ESOCIAL_FolhaSituacao
 WHERE CNPJ = @CNPJ
   AND FlagImplementacao = 1
   AND TRY_CAST(Ano AS INT) IS NOT NULL
   AND {filtroDownload}
 ORDER BY AnoI, MesI"
        Using conn As New SqlConnection(ConnString)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        lista.Add(New CompetenciaTotalizador With {
                            .Id  = Convert.ToInt32(rd("Id")),
                            .Ano = Convert.ToInt32(rd("AnoI")),
                            .Mes = Convert.ToInt32(rd("MesI"))})
                    End While
                End Using
            End Using
        End Using
        Return lista
    End Function

    ' ---- Registro do print ----------------------------------------------------
    ''' <summary>Grava SYSDATETIME na coluna de data da fase e o caminho do print na
    ''' coluna de print da fase.</summary>
    Private Sub MarcarTotalizadorCapturado(comp As CompetenciaTotalizador,
                                           caminhoPrint As String)
        Dim sql = $"
UPDATE ESOCIAL_FolhaSituacao
   SET {ColunaDataFase}  = SYSDATETIME(),
       {ColunaPrintFase} = @Print
 WHERE Id = @Id"
        ' Errors are logged and swallowed. A failed mark leaves the date column NULL, so the
        ' competency is selected again on the next run.
        Try
            Using conn As New SqlConnection(ConnString)
                conn.Open()
                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.AddWithValue("@Print", caminhoPrint)
                    cmd.Parameters.AddWithValue("@Id", comp.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Log($"[BD] MarcarTotalizadorCapturado: {ex.Message}")
        End Try
    End Sub

    ' =========================================================================
    '  RESUMO FINANCEIRO DA FOLHA — extracao em banco
    ' -------------------------------------------------------------------------
    '  Leitura das tres tabelas do relatorio "Resumo da Folha de Pagamento"
    '  do eSocial e gravacao na tabela-do-meio ESOCIAL_FolhaResumo.
    '  - Bases de Calculo          : 1 coluna de valor
    '  - Contribuicoes do Segurado : 2 colunas de valor
    '  - Deducoes                  : 1 coluna de valor
    '  Um reprocessamento LIMPA o resumo da competencia
    '  (DELETE WHERE CNPJ, Ano, Mes, Fase) antes de inserir novamente.
    ' =========================================================================

    Private Function ExtrairEGravarResumo(driver As IWebDriver,
                                          comp As CompetenciaTotalizador) As Integer
        ' Each item is {Grupo, Descricao, ValorPrincipal, ValorSecundario}, in the order the
        ' INSERT below reads them by index.
        Dim todos As New List(Of Object())
        ' [not(.//table)] selects a table that contains no nested table, and [1] takes the first
        ' match after the heading. An outer layout table that wraps the real one is skipped.
        ExtrairTabelaResumo(driver,
            "//h2[contains(normalize-space(.),'Resumo da Folha de Pagamento')]/following::" &
            "table[.//th[normalize-space(.)='Bases de Cálculo']][not(.//table)][1]",
            "BasesCalculo", False, todos)
        ExtrairTabelaResumo(driver,
            "//h2[contains(normalize-space(.),'Resumo da Folha de Pagamento')]/following::" &
            "table[.//th[normalize-space(.)='Contribuições do Segurado']][not(.//table)][1]",
            "ContribuicoesSegurado", True, todos)
        ExtrairTabelaResumo(driver,
            "//h2[contains(normalize-space(.),'Resumo da Folha de Pagamento')]/following::" &
            "table[.//th[normalize-space(.)='Deduções']][not(.//table)][1]",
            "Deducoes", False, todos)
        ' If no table yields a row, the existing resumo of the competency is kept untouched. A
        ' page that did not render therefore never erases data captured earlier.
        If todos.Count = 0 Then Return 0
        Using conn As New SqlConnection(ConnString)
            conn.Open()
            ' The DELETE and the INSERTs share one transaction. If any insert fails, disposing the
            ' transaction without Commit rolls back, and the previous resumo survives.
            Using tx As SqlTransaction = conn.BeginTransaction()
                Using cmdDel As New SqlCommand(
                    "DELETE FROM ESOCIAL_FolhaResumo " &
                    " WHERE CNPJ=@CNPJ AND Ano=@Ano AND Mes=@Mes AND Fase=@Fase",
                    conn, tx)
                    cmdDel.Parameters.AddWithValue("@CNPJ", _cnpj)
                    cmdDel.Parameters.AddWithValue("@Ano", comp.Ano)
                    cmdDel.Parameters.AddWithValue("@Mes", comp.Mes)
                    cmdDel.Parameters.AddWithValue("@Fase", FaseAtual)
                    cmdDel.ExecuteNonQuery()
                End Using
                For Each item As Object() In todos
                    Using cmd As New SqlCommand(
                        "INSERT INTO ESOCIAL_FolhaResumo " &
                        "   (CNPJ, Ano, Mes, Fase, Grupo, Descricao, " &
                        "    ValorPrincipal, ValorSecundario) " &
                        "VALUES (@CNPJ,@Ano,@Mes,@Fase,@Grupo,@Desc,@V1,@V2)", conn, tx)
                        cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                        cmd.Parameters.AddWithValue("@Ano", comp.Ano)
                        cmd.Parameters.AddWithValue("@Mes", comp.Mes)
                        cmd.Parameters.AddWithValue("@Fase", FaseAtual)
                        cmd.Parameters.AddWithValue("@Grupo", item(0))
                        cmd.Parameters.AddWithValue("@Desc", item(1))
                        cmd.Parameters.AddWithValue("@V1", item(2))
                        cmd.Parameters.AddWithValue("@V2", item(3))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Using
        Return todos.Count
    End Function

    Private Sub ExtrairTabelaResumo(driver As IWebDriver,
                                    xpathTabela As String,
                                    grupo As String,
                                    duasColunasValor As Boolean,
                                    itens As List(Of Object()))
        Dim tabela As IWebElement
        Try
            ' FindElements returns an empty list instead of throwing when nothing matches. A
            ' missing table therefore adds no items and logs nothing.
            tabela = driver.FindElements(By.XPath(xpathTabela)).FirstOrDefault
            If tabela Is Nothing Then Return
            For Each tr As IWebElement In tabela.FindElements(By.XPath("./tbody/tr"))
                Dim celulas = tr.FindElements(By.XPath("./td"))
                If celulas.Count < 2 Then Continue For
                ' Apenas linhas de folha (sem tabela aninhada); evita duplicar o
                ' cabecalho da competencia em nested tables.
                If celulas(0).FindElements(By.TagName("table")).Count > 0 Then Continue For
                Dim rotulo As String = celulas(0).Text.Trim()
                If String.IsNullOrWhiteSpace(rotulo) Then Continue For
                If rotulo.Length > 300 Then rotulo = rotulo.Substring(0, 300)
                Dim v1 = ParseValorPt(celulas(1).Text)
                Dim v2 As Object = DBNull.Value
                ' Only the contributions table supplies a second value. The other groups, and rows
                ' with fewer than three cells, store DBNull in ValorSecundario.
                If duasColunasValor AndAlso celulas.Count >= 3 Then
                    v2 = ParseValorPt(celulas(2).Text)
                End If
                itens.Add(New Object() {grupo, rotulo, v1, v2})
            Next
        Catch ex As Exception
            Log($"[AVISO] Tabela {grupo}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Parses with pt-BR rules, so "1.234,56" becomes 1234.56. Blank text, "-", and anything
    ''' NumberStyles.Number rejects (such as a currency symbol) become DBNull rather than zero.
    ''' </summary>
    Private Shared Function ParseValorPt(texto As String) As Object
        If String.IsNullOrWhiteSpace(texto) Then Return DBNull.Value
        Dim t = texto.Trim()
        If t = "-" Then Return DBNull.Value

        Dim v As Decimal
        If Decimal.TryParse(t, Globalization.NumberStyles.Number, New Globalization.CultureInfo("pt-BR"), v) Then
            Return v
        End If
        Return DBNull.Value
    End Function

#Region " Conexao com banco de dados — override por cliente "

    ' Connection string manual: tem prioridade maxima se preenchida.
    ' Quando vazia, resolvemos automaticamente pelo workspace do CNPJ
    ' (WorkspaceManager.BuscarWorkspace) e guardamos em cache.
    Private _connStringManual As String = ""
    Private _connStringCliente As String = ""

    Public Property ConnString As String
        Get
            ' 1. Override manual (nunca sobrescrito).
            If Not String.IsNullOrEmpty(_connStringManual) Then Return _connStringManual
            ' 2. Cache: ja resolvemos do cliente neste CNPJ.
            If Not String.IsNullOrEmpty(_connStringCliente) Then Return _connStringCliente
            ' 3. Resolve automaticamente pelo workspace do CNPJ.
            Try
                ' A result is cached only after a successful lookup. If the lookup fails or finds
                ' nothing, the fallback is returned and WorkspaceManager is queried again on the
                ' next access.
                Dim ws = WorkspaceManager.BuscarWorkspace(_cnpj)
                If ws IsNot Nothing AndAlso ws.Encontrado AndAlso
                   Not String.IsNullOrEmpty(ws.ConnStringCliente) Then
                    _connStringCliente = ws.ConnStringCliente
                    Return _connStringCliente
                End If
            Catch : End Try
            ' 4. Fallback final: conexao robo padrao.
            Return "Data Source=203.0.113.10\sqlexpress,1433;" &
                   "Initial Catalog=<DATABASE>;User ID=<DB_USER>;Password=<DB_PASSWORD>;" &
                   "TrustServerCertificate=False;Encrypt=False;" &
                   "Connect Timeout=15;"
        End Get
        Set(value As String)
            ' Assigning an empty string brings back automatic resolution. The cached client value
            ' from earlier is still used once it exists.
            _connStringManual = value
        End Set
    End Property

    Public Sub New(porta As Integer, cnpj As String,
                   cbLog    As Action(Of String),
                   cbPasso  As Action(Of Integer, String),
                   cbBarra  As Action(Of Integer),
                   cbStatus As Action(Of String),
                   cbBotoes As Action)
        _porta    = porta
        _cnpj     = cnpj
        _cbLog    = cbLog
        _cbPasso  = cbPasso
        _cbBarra  = cbBarra
        _cbStatus = cbStatus
        _cbBotoes = cbBotoes
    End Sub


#End Region

End Class
