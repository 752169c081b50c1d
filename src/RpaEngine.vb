Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Core

Partial Public Class RpaEngine

    ' ── Propriedades públicas exigidas pela FormDownload ─────────────────────
    Public Property MaxDownloadsParalelos As Integer
    Public Property TimeoutDownloadMin As Integer
    Public Property MaxTentativasDownload As Integer
    Public Property ForcarRedownload As Boolean
    Public Property PausaEntrePedidosMs As Integer
    Public Property UsarFallbackNavegador As Boolean
    Public Property ReciclarPedidosExpirados As Boolean
    Public Property SubpastaPorCompetencia As Boolean

    ' ── Colunas de controle de download nas tabelas de situacao/particao ─────
    Public Sub GarantirEstruturaDownload()
        ' Each column is added only when COL_LENGTH finds it missing, so repeated runs are
        ' harmless. The partition table is touched only if it exists. Errors are logged and the
        ' run continues.
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                Using cmd As New SqlCommand("
IF COL_LENGTH('ESOCIAL_FolhaSituacao','ArquivoDownload')    IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD ArquivoDownload VARCHAR(400) NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','TamanhoDownload')    IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD TamanhoDownload BIGINT NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','ErroDownload')       IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD ErroDownload VARCHAR(500) NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','TentativasDownload') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD TentativasDownload INT NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','ArquivoDownload') < 400
    ALTER TABLE ESOCIAL_FolhaSituacao ALTER COLUMN ArquivoDownload VARCHAR(400) NULL;
-- Mesmas colunas de controle na tabela de PARTICOES (quando existir)
IF OBJECT_ID('dbo.ESOCIAL_FolhaParticao','U') IS NOT NULL
BEGIN
    IF COL_LENGTH('ESOCIAL_FolhaParticao','ArquivoDownload')    IS NULL
        ALTER TABLE ESOCIAL_FolhaParticao ADD ArquivoDownload VARCHAR(400) NULL;
    IF COL_LENGTH('ESOCIAL_FolhaParticao','TamanhoDownload')    IS NULL
        ALTER TABLE ESOCIAL_FolhaParticao ADD TamanhoDownload BIGINT NULL;
    IF COL_LENGTH('ESOCIAL_FolhaParticao','ErroDownload')       IS NULL
        ALTER TABLE ESOCIAL_FolhaParticao ADD ErroDownload VARCHAR(500) NULL;
    IF COL_LENGTH('ESOCIAL_FolhaParticao','TentativasDownload') IS NULL
        ALTER TABLE ESOCIAL_FolhaParticao ADD TentativasDownload INT NULL;
END", cn)
                    cmd.CommandTimeout = 60
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Log("[OK] Estrutura de controle de download verificada.")
        Catch ex As Exception
            Log($"[BD] GarantirEstruturaDownload: {ex.Message}")
        End Try
    End Sub

    Public Function RPADownloadDireto() As RPADownloadResultado
        Dim resultado As New RPADownloadResultado()
        ' Per-run state is reset so a previous cancel or invalid session does not affect this run.
        _cancelado = False
        _sessaoInvalida = False
        _dlFeitos = 0

        Try
            Try
                ' The Or adds TLS 1.2 while keeping the protocols already enabled. Any failure
                ' setting these two values is ignored.
                ServicePointManager.SecurityProtocol =
                    ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
                ServicePointManager.DefaultConnectionLimit = 10
            Catch
            End Try

            ' ── Pasta do cliente: Raiz\<CNPJ>_<SIGLA>\Folha XML\Download ──────
            Dim pasta As String = PrepararPastaDoCliente()
            resultado.PastaDestino = pasta
            GarantirTabelaParticao()
            GarantirEstruturaDownload()

            Dim pendentes = CarregarPedidosPendentes()
            ' With nothing pending, the run succeeds without starting Chrome.
            If pendentes.Count = 0 Then
                Log("[INFO] Nenhum pedido pendente — todos ja tem DataDownload.")
                resultado.Sucesso = True
                Return resultado
            End If
            ' _dlTotal is the denominator for the progress bar.
            _dlTotal = pendentes.Count
            Log($"[INFO] {pendentes.Count} pedido(s) pendente(s) de download.")

            Dim totalBaixados As Integer = 0

            ' ── PASSO 1-3: LOGIN + PERFIL (mesmo fluxo NCR do SOLICITAR) ─────
            ' Garante que estamos logados e com o perfil da empresa certa.
            ' A mesma sessao e usada para o download: comeca pela SONDA HTTP
            ' e, so se ela nao funcionar, cai no download pela grid (metodo
            ' seguro) — ambos partindo daqui, SEM refazer login/perfil.
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                ' With no implicit wait, FindElements returns immediately when nothing matches.
                ' Waiting is done explicitly through AteElemento and the Aguardar helpers.
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)
                PrepararSessaoDownload(driver)
                ' The download folder is set before any grid click, which expects new files to
                ' appear in pasta.
                ConfigurarPastaDownloadCDP(driver, pasta)

                ' ── PASSO 4: abre "Disponivel para baixar" ───────────────────
                ' Traz os pedidos com o botao de download.
                If Not AbrirConsultaDisponiveis(driver) Then
                    resultado.MensagemErro = "Nao foi possivel abrir a consulta 'Disponivel para baixar'. " &
                                             "Verifique se o login e o perfil PROCURADOR_PJ estao ativos."
                    Log($"[ERRO] {resultado.MensagemErro}")
                    ' Returning inside Using disposes the driver, which closes Chrome.
                    Return resultado
                End If

                ' ── SONDA: so arrisca HTTP quando a sessao esta COMPROVADAMENTE valida ──
                ' Se algum passo falha -> fallback pela grid.
                Dim httpFuncionou As Boolean = False
                ' AndAlso runs ValidarSessaoHttp only after CapturarSessao succeeds.
                If CapturarSessao(driver) AndAlso ValidarSessaoHttp() Then
                    Log("[OK] Sessao HTTP validada no portal.")
                    httpFuncionou = SondaHttp(pendentes, pasta)
                    If httpFuncionou Then
                        Dim baixadosHttp As Integer = 0
                        For Each p In pendentes
                            ' Only the probe order was tried here, so this adds at most 1.
                            If p.Status = StatusPedido.Sucesso Then baixadosHttp += 1
                        Next
                        totalBaixados += baixadosHttp
                        Log("[OK] Sonda HTTP baixou ZIP valido — usando download rapido para o restante.")
                    Else
                        Log("[INFO] Sonda HTTP nao retornou ZIP — usando o download pela grid (metodo padrao).")
                    End If
                Else
                    Log("[INFO] Sessao HTTP indisponivel — usando o download pela grid (metodo padrao).")
                End If

                ' ── DOWNLOAD HTTP: se a sonda funcionou, baixa o restante via HTTP ─
                If httpFuncionou AndAlso Not _cancelado Then
                    Dim aindaPendentes As New List(Of PedidoDownload)()
                    For Each p In pendentes
                        If p.Status <> StatusPedido.Sucesso Then aindaPendentes.Add(p)
                    Next
                    If aindaPendentes.Count > 0 Then
                        ' GetAwaiter().GetResult() blocks until all HTTP downloads finish and
                        ' rethrows the original exception rather than an AggregateException.
                        totalBaixados += ExecutarDownloadsAsync(aindaPendentes, pasta).GetAwaiter().GetResult()
                    End If
                End If

                ' ── FALLBACK: pedidos que o HTTP nao resolveu -> clique na grid ──
                ' Reseta o status dos que nao baixaram e tenta pela grid.
                Dim restantes As New List(Of PedidoDownload)()
                ' Every order not yet downloaded is reset before the grid pass, including HTTP
                ' errors and the probe's own result. From here on, an empty Erro means the grid
                ' never reached that order.
                For Each p In pendentes
                    If p.Status <> StatusPedido.Sucesso Then
                        p.Status = StatusPedido.Pendente
                        p.Erro = ""
                        p.PodeReciclar = False
                        restantes.Add(p)
                    End If
                Next

                If restantes.Count > 0 AndAlso Not _cancelado Then
                    Log($"[INFO] Baixando {restantes.Count} pedido(s) pela grid " &
                        $"(Por situacao -> Disponivel para baixar)...")
                    totalBaixados += BaixarPelaGrid(driver, restantes, pasta)
                End If

                ' Registra erro no banco para quem nao baixou (por grid ou expirado).
                Dim totalErros As Integer = 0
                Dim devolvidosFila As Integer = 0
                For Each p In pendentes
                    If p.Status <> StatusPedido.Sucesso Then
                        totalErros += 1
                        ' An empty error means the grid never showed this order. The grid sets an
                        ' error for a missing button and for a timeout, so only unseen orders are
                        ' relabelled as expired and recyclable.
                        If p.Erro.Length = 0 Then
                            p.Status = StatusPedido.Indisponivel
                            p.Erro = "Pedido nao apareceu na grid 'Disponivel para baixar' — provavelmente expirou."
                            p.PodeReciclar = True
                        End If
                        ' devolvidosFila counts only the orders for which GravarErroDownload
                        ' returns True.
                        If GravarErroDownload(p) Then devolvidosFila += 1
                        Log($"[ERRO] {p.NumSolicitacao} ({p.Competencia()}): {p.Erro}")
                    End If
                Next

                resultado.TotalBaixados = totalBaixados
                resultado.TotalErros = totalErros
                ' The run counts as successful even with failed orders. Failures are reported
                ' through TotalErros and MensagemErro.
                resultado.Sucesso = True

                ' Expirados -> devolvidos a fila de solicitacao.
                If devolvidosFila > 0 Then
                    Log($"[INFO] {devolvidosFila} pedido(s) expirado(s) devolvido(s) para a fila " &
                        $"de solicitacao — rode 'Solicitar XML' para pedir os periodos de novo.")
                End If
                If totalErros > 0 Then
                    resultado.MensagemErro = $"{totalErros} pedido(s) com falha — ver coluna ErroDownload."
                End If

            End Using

            _cbBarra?.Invoke(100)
            ' Explorer is opened only when at least one file was downloaded.
            If totalBaixados > 0 Then RpaPastas.AbrirNoExplorer(resultado.PastaDestino)

        Catch ex As Exception
            ' Reached only by errors outside the inner handlers. Using has already disposed the
            ' driver by then.
            resultado.Sucesso = False
            resultado.MensagemErro = ex.Message
            Log($"[ERRO CRITICO] {ex.Message}")
        End Try

        Return resultado
    End Function

    ' ── Navega ate "Ver pedidos disponiveis para baixar" ─────────────────────
    ' No menu Download, escolhe "Por situacao da Solicitacao" e seleciona
    ' "Disponivel para baixar". A grid resultante traz os pedidos COM o botao de
    ' download.
    Private Function AbrirConsultaDisponiveis(driver As IWebDriver) As Boolean
        Try
            _cbStatus?.Invoke("Abrindo consulta de pedidos disponiveis...")

            ' Menu "Download" no topo (aguarda a pagina renderizar)
            Dim menuDownload = AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.Id("menuDownload")))
            RolarAteElemento(driver, menuDownload)
            ' The pointer is moved onto the menu before clicking it.
            Call New Actions(driver).MoveToElement(menuDownload).Click().Perform()
            Log("Menu Download aberto")

            ' Submenu "Ver pedidos disponiveis para baixar"
            AteElemento(driver, T_CURTO,
                Function(d) ElementoClicavel(d, By.CssSelector(
                    "a[href='/portal/download/Pedido/Consulta']"))).Click()
            AguardarPaginaCarregar(driver, T_LONGO)
            AguardarJQueryIdle(driver, T_LONGO)
            Log("Tela de consulta carregada")

            ' Tipo de consulta = "Por situacao da Solicitacao" (value=3)
            Dim elTipo As IWebElement = AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.Id("TipoConsulta")))
            Dim selTipo As New SelectElement(elTipo)
            selTipo.SelectByValue("3")
            AguardarJQueryIdle(driver, T_LONGO)
            Log("Tipo: Por situacao da Solicitacao")

            ' Dropdown de situacao e seleciona "Disponivel para baixar" (value=2)
            Dim eleSituacao As IWebElement = AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.Id("Situacao")))
            Dim selSituacao As New SelectElement(eleSituacao)
            selSituacao.SelectByValue("2")
            AguardarJQueryIdle(driver, T_LONGO)
            Log("Situacao: Disponivel para baixar")

            ' Clica em Consultar
            Dim btnConsultar As IWebElement = AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.CssSelector(
                    "input[type='submit'][value='Consultar']")))
            ClicarComFallback(driver, btnConsultar)
            AguardarPaginaCarregar(driver, T_LONGO)
            AguardarJQueryIdle(driver, T_LONGO)
            ' True is returned only after the results table is present.
            AguardarTabela(driver, T_LONGO)
            Log("[OK] Grid de pedidos disponiveis carregada.")
            Return True

        Catch ex As Exception
            Log($"[ERRO] Consulta de disponiveis: {ex.Message}")
            ' Any failed step returns False, and the caller aborts the run.
            Return False
        End Try
    End Function

    Private Function SondaHttp(pendentes As List(Of PedidoDownload), pasta As String) As Boolean
        ' Tenta UM pedido com a sessao que o Chrome ja tem (cookies + user-agent).
        ' Devolve True so se o portal entrega um arquivo valido; qualquer sinal de
        ' bloqueio (sem cookie, HTML, rede) devolve False para cair no fallback.
        If pendentes.Count = 0 Then Return False
        Dim sonda As PedidoDownload = pendentes(0)
        Try
            Using client As New HttpClient(CriarHandlerHttp())
                ' A zero or negative TimeoutDownloadMin becomes 1 minute.
                client.Timeout = TimeSpan.FromMinutes(Math.Max(1, TimeoutDownloadMin))
                AplicarCabecalhos(client)
                ' The probe downloads only the first pending order.
                TentarBaixarAsync(client, sonda, pasta).GetAwaiter().GetResult()
            End Using
        Catch ex As Exception
            Log($"[DIAG] Sonda HTTP: {ex.Message}")
            Return False
        End Try
        If sonda.Status = StatusPedido.Sucesso Then Return True

        Log($"[DIAG] Sonda ({sonda.NumSolicitacao}): {sonda.Erro}")
        ' Only a probe that looks expired (Indisponivel and PodeReciclar) keeps its status and
        ' error. Any other failure goes back to Pendente with an empty error so it can be retried.
        If sonda.Status <> StatusPedido.Indisponivel OrElse Not sonda.PodeReciclar Then
            sonda.Status = StatusPedido.Pendente
            sonda.Erro = ""
        End If
        ' Clears the flag after a failed probe so that state from the HTTP attempt does not carry
        ' into the grid pass that follows.
        _sessaoInvalida = False
        Return False
    End Function

    Private Function BaixarPelaGrid(driver As IWebDriver, fila As List(Of PedidoDownload), pasta As String) As Integer
        ' Varre a consulta "Por situacao -> Disponivel para baixar" procurando cada
        ' pedido da fila pelo numero da solicitacao e clicando no botao de download.
        ' As linhas da grid tem o formato:
        '   Num. Sol. | Competencia Inicial | Competencia Final | Quantidade | Lote | [btn download]
        Dim porNum As New Dictionary(Of String, PedidoDownload)(StringComparer.Ordinal)
        For Each p In fila
            porNum(p.NumSolicitacao.Trim()) = p
        Next

        Dim baixados As Integer = 0
        Dim downloadsNaVisao As String =
            IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        If Not IO.Directory.Exists(downloadsNaVisao) Then downloadsNaVisao = pasta

        ' porNum.Count when this page was last read again after a grid reload (-1: not yet).
        Dim restavamNaReleitura As Integer = -1
        Try
            ' Reopens the query so the scan starts on page 1 of a fresh grid, whatever the HTTP
            ' pass left on screen.
            If Not AbrirConsultaDisponiveis(driver) Then Return 0

            Dim totalPag = ContarPaginasTotal(driver)
            Dim paginaAtual As Integer = 1
            Log($"[INFO] {totalPag} pagina(s) na grid de disponiveis")

            Do While Not _cancelado
                AguardarTabela(driver, T_LONGO)
                AguardarJQueryIdle(driver, T_CURTO)

                Dim linhas = ObterLinhas(driver)
                Log($"[INFO] Pag {paginaAtual}/{totalPag} — {linhas.Count} linha(s)")

                ' Iterates over a copy of the row list taken before any click.
                Dim recarregou As Boolean = False
                For Each linha In New List(Of IWebElement)(linhas)
                    ' Stops scanning the page once every queued order has been handled.
                    If _cancelado OrElse porNum.Count = 0 Then Exit For
                    Try
                        Dim cells = linha.FindElements(By.TagName("td"))
                        If cells.Count < 2 Then Continue For

                        Dim numSolCaptura As String = cells(0).Text.Trim()
                        ' Skips header, empty and non-numeric rows before the lookup.
                        If String.IsNullOrEmpty(numSolCaptura) OrElse Not IsNumeric(numSolCaptura) Then Continue For

                        Dim pedidoAlvo As PedidoDownload = Nothing
                        If Not porNum.TryGetValue(numSolCaptura, pedidoAlvo) Then Continue For

                        ' localiza botao de download na linha
                        Dim botao As IWebElement = LocalizarBotaoDownload(linha)
                        If botao Is Nothing Then
                            pedidoAlvo.Status = StatusPedido.Indisponivel
                            pedidoAlvo.Erro = "Linha na grid sem botao de download."
                            porNum.Remove(numSolCaptura)
                            Log($"[SKIP] {numSolCaptura} — botao nao encontrado")
                            Continue For
                        End If

                        Log($"Baixando {numSolCaptura} ({pedidoAlvo.Competencia()})...")

                        ' Snapshot dos arquivos antes do clique
                        Dim antesPasta As New HashSet(Of String)(IO.Directory.GetFiles(pasta))
                        Dim antesDl As New HashSet(Of String)(IO.Directory.GetFiles(downloadsNaVisao))

                        ' Clique no botao (com fallback JS)
                        Try
                            botao.Click()
                        Catch
                            CType(driver, IJavaScriptExecutor).ExecuteScript("arguments[0].click();", botao)
                        End Try

                        ' Aguarda novo arquivo aparecer na pasta do cliente
                        Dim novoArquivo As String = AguardarNovoArquivo(pasta, antesPasta, TimeSpan.FromSeconds(60))
                        ' Waits up to 60 s in the client folder, then 5 s more in the user's
                        ' Downloads folder, for at most 65 s. The second wait is skipped when
                        ' Downloads does not exist and already equals pasta.
                        If String.IsNullOrEmpty(novoArquivo) AndAlso
                           Not downloadsNaVisao.Equals(pasta, StringComparison.OrdinalIgnoreCase) Then
                            novoArquivo = AguardarNovoArquivo(downloadsNaVisao, antesDl, TimeSpan.FromSeconds(5))
                        End If

                        If String.IsNullOrEmpty(novoArquivo) Then
                            pedidoAlvo.Status = StatusPedido.ErroRede
                            pedidoAlvo.Erro = "Clique nao produziu arquivo em 60s."
                            ' Removing the order stops later pages from retrying it. Its non-empty
                            ' Erro keeps it from being relabelled as expired.
                            porNum.Remove(numSolCaptura)
                            Log($"[TIMEOUT] {numSolCaptura}")
                            Continue For
                        End If

                        Dim destino As String = MoverParaPastaCliente(novoArquivo, pasta, pedidoAlvo)
                        Dim tamanho As Long = New IO.FileInfo(destino).Length
                        GravarSucessoDownload(pedidoAlvo, destino, tamanho)
                        pedidoAlvo.Status = StatusPedido.Sucesso
                        porNum.Remove(numSolCaptura)
                        baixados += 1
                        SyncLock Me
                            _dlFeitos += 1
                            If _dlTotal > 0 Then
                                ' Example: 3 of 7 done gives 300 \ 7 = 42. CLng keeps the product
                                ' in Long, and the cap at 99 leaves 100 for the end of the run.
                                _cbBarra?.Invoke(Math.Min(99, CInt(CLng(_dlFeitos) * 100 \ _dlTotal)))
                            End If
                        End SyncLock
                        Log($"[OK] {numSolCaptura} -> {IO.Path.GetFileName(destino)} ({tamanho \ 1024} KB)")

                        ' Pauses between clicks on the same page.
                        Threading.Thread.Sleep(600)
                    Catch ex As StaleElementReferenceException
                        ' Grid recarregou durante iteracao; a pagina e lida de novo
                        recarregou = True
                        Exit For
                    Catch ex As Exception
                        Log($"[ERRO linha] {ex.Message}")
                    End Try
                Next

                ' A page whose grid reloaded is read again, unless that already happened with
                ' the same orders left (no download since), so a grid that keeps reloading ends.
                If recarregou AndAlso porNum.Count <> restavamNaReleitura Then
                    restavamNaReleitura = porNum.Count
                    Continue Do
                End If

                ' Stops when nothing is left to find, on the last counted page, or when Next is
                ' disabled.
                If porNum.Count = 0 OrElse paginaAtual >= totalPag OrElse
                   BotaoNextDesabilitado(driver) Then Exit Do
                ' If page navigation fails the scan ends. Orders left in porNum keep an empty Erro
                ' and are later recorded as expired.
                If Not NavegarParaPagina(driver, paginaAtual + 1) Then Exit Do
                paginaAtual += 1
                restavamNaReleitura = -1
            Loop

        Catch ex As Exception
            Log($"[ERRO GRID] {ex.Message}")
        End Try

        Return baixados
    End Function

    Private Function MoverParaPastaCliente(origem As String, pasta As String, pedido As PedidoDownload) As String
        ' Move / renomeia o ZIP na pasta do cliente com nome canonico:
        '   <Competencia>_<NumSolicitacao>.zip
        Dim nomeOriginal As String = IO.Path.GetFileName(origem)
        Dim nomeAlvo As String = nomeOriginal
        ' Naming rules. A file name lacking the request number becomes
        ' "<Competencia>_<NumSolicitacao>_<name>". One that has the number but does not start with
        ' the competency becomes "<Competencia>_<name>". Otherwise the name is kept.
        Dim prefixoComp As String = $"{pedido.Competencia()}_{pedido.NumSolicitacao}"
        If nomeOriginal.IndexOf(pedido.NumSolicitacao, StringComparison.OrdinalIgnoreCase) < 0 Then
            nomeAlvo = $"{prefixoComp}_{nomeOriginal}"
        ElseIf Not nomeOriginal.StartsWith(pedido.Competencia(), StringComparison.OrdinalIgnoreCase) Then
            nomeAlvo = $"{pedido.Competencia()}_{nomeOriginal}"
        End If

        ' Se a opcao de subpasta por competencia estiver ligada, joga cada periodo (AAAA-MM)
        ' numa subpasta do cliente; senao, tudo direto em \Download\.
        Dim pastaDestinoBase As String = pasta
        If SubpastaPorCompetencia Then
            pastaDestinoBase = IO.Path.Combine(pasta, pedido.Competencia())
            If Not IO.Directory.Exists(pastaDestinoBase) Then
                IO.Directory.CreateDirectory(pastaDestinoBase)
            End If
        End If
        Dim destino As String = IO.Path.Combine(pastaDestinoBase, nomeAlvo)
        ' When the computed path equals the source, the file is returned untouched; without this
        ' the Delete below would remove the only copy.
        If destino.Equals(origem, StringComparison.OrdinalIgnoreCase) Then Return origem
        Try
            ' An existing file of the same name is replaced.
            If IO.File.Exists(destino) Then IO.File.Delete(destino)
            IO.File.Move(origem, destino)
            Return destino
        Catch ex As Exception
            Log($"[AVISO] Nao consegui mover '{nomeOriginal}' para a pasta do cliente: {ex.Message}")
            ' On failure the file stays where it was, and the caller records that path and its
            ' size.
            Return origem
        End Try
    End Function

    Private Function PrepararPastaDoCliente() As String
        ' Raiz\<CNPJ>_<SIGLA>\Folha XML\Download\  (padrao oficial, espelha o ImportarXML)
        Dim cnpjNum As String = RpaPastas.SomenteDigitos(_cnpj)
        ' A Nothing PastaDownload is treated like an empty one.
        Dim destino As String = If(PastaDownload, "")
        If String.IsNullOrWhiteSpace(destino) Then
            destino = RpaPastas.CaminhoDestinoCNPJ(_cnpj, SiglaCliente)
        ElseIf cnpjNum.Length > 0 AndAlso destino.IndexOf(cnpjNum, StringComparison.OrdinalIgnoreCase) < 0 Then
            ' Pasta configurada "cega" (sem CNPJ_SIGLA): ancora no padrao oficial
            destino = IO.Path.Combine(destino, RpaPastas.NomePastaCliente(_cnpj, SiglaCliente))
        End If
        If Not IO.Directory.Exists(destino) Then
            IO.Directory.CreateDirectory(destino)
            Log($"[OK] Pasta criada: {destino}")
        End If
        ' Devolve o destino final (pode ter entrado a pasta CNPJ_SIGLA) para que o
        ' resultado (PastaDestino) aponte para a pasta certa de importacao.
        PastaDownload = destino
        Log($"[INFO] Destino ({RpaPastas.FormatarCnpj(_cnpj)}): {destino}")
        Return destino
    End Function

    ' Espelha o fluxo NCR de PrepararSessao(): garante o Chrome na janela do
    ' e-Social e exige o perfil EMPRESA antes do download.
    Private Sub PrepararSessaoDownload(driver As IWebDriver)
        ' The e-Social window is brought up before the company profile is required on it.
        GarantirJanelaEsocial(driver)
        ExigirPerfilEmpresa(driver)
        AguardarJQueryIdle(driver, T_LONGO)
    End Sub

End Class
