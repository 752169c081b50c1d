' Automates the eSocial portal's bulk-download screen through a ChromeDriver session. It opens the
' Download > Consulta menu, filters requests by situation, then walks the result table page by
' page, clicking each row's download control. For each row it waits for the new file in
' PastaDownload, renames it with the request number and calls AtualizaDownload. If the file is not
' there, it looks in the user's Downloads folder and moves it over. The shared _cancelado flag is
' checked between rows and pages, and the helpers below highlight, click and select elements and
' locate download buttons.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI

Partial Public Class RpaEngine


    ' ══════════════════════════════════════════════════════════════
    '  RPADownloadArquivosEsocial
    '
    '  Estratégia de download:
    '  1. CDP (Chrome DevTools Protocol) — configura pasta diretamente
    '  2. Fallback DOM — clica no ícone, monitora downloads e MOVE para destino
    '
    '  Se CDP não funcionar, muda para fallback automaticamente.
    ' ══════════════════════════════════════════════════════════════

    Public Function RPADownloadArquivosEsocial() As RPADownloadResultado

        ' The counters only feed the result object at the end, and _cancelado is cleared so a
        ' cancellation from an earlier run does not end this one before it starts.
        Dim resultado As New RPADownloadResultado()
        Dim totalBaixados As Integer = 0
        Dim totalErros As Integer = 0
        _cancelado = False

        ' The folder must exist before the loop, because Directory.GetFiles on it is called for
        ' every row to take the before-click snapshot and would throw on a missing path.
        If Not Directory.Exists(PastaDownload) Then
            Directory.CreateDirectory(PastaDownload)
            Log($"Pasta criada: {PastaDownload}")
        End If

        Log($"[INFO] Pasta de download: {PastaDownload}")

        Try
            ' The Using block disposes the driver, which closes the browser both on normal
            ' completion and when an exception jumps to the outer Catch.
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                ' A zero implicit wait makes FindElements return an empty collection at once.
                ' LocalizarBotaoDownload depends on this, since it tries ten selectors per row and
                ' each miss would otherwise wait out the implicit timeout.
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)

                ' ── CDP: configurar pasta de download via DevTools Protocol ──
                ConfigurarPastaDownloadCDP(driver, PastaDownload)

                GarantirJanelaEsocial(driver)
                ExigirPerfilEmpresa(driver)
                ' Some waits come after a plain jQuery-idle check, because the portal's menus and
                ' combos can be updated by script rather than by a full page load.
                AguardarJQueryIdle(driver, T_LONGO)

                ' 1. Menu Download → Consulta
                Log("[NAV] Navegando pelo menu de Download...")
                Dim menuDownload = AteElemento(driver, T_LONGO,
                    Function(d) ElementoClicavel(d, By.Id("menuDownload")))
                ClicarMostrando(driver, menuDownload, "Menu 'Download'")

                Dim submenuConsulta = AteElemento(driver, T_CURTO,
                    Function(d) ElementoClicavel(d,
                        By.CssSelector("a[href='/portal/download/Pedido/Consulta']")))
                ClicarMostrando(driver, submenuConsulta, "Submenu 'Consulta'")

                AguardarPaginaCarregar(driver, T_LONGO)
                AguardarJQueryIdle(driver, T_LONGO)

                ' 2. Página de Consulta — configurar filtros
                Dim selectTipo = AteElemento(driver, T_LONGO,
                    Function(d) ElementoClicavel(d, By.Id("TipoConsulta")))
                ' SelectByValue matches the option's value attribute, not its visible text; the
                ' label in the description is only for the log.
                SelecionarMostrando(driver, selectTipo, "3", "Combo 'Tipo de Consulta' = Por Situacao")
                AguardarJQueryIdle(driver, T_LONGO)

                Dim selectSituacao = AteElemento(driver, T_LONGO,
                    Function(d) ElementoClicavel(d, By.Id("Situacao")))
                SelecionarMostrando(driver, selectSituacao, "2", "Combo 'Situacao' = Disponivel")
                AguardarJQueryIdle(driver, T_LONGO)

                Dim btnConsultar = AteElemento(driver, T_LONGO,
                    Function(d) ElementoClicavel(d,
                        By.CssSelector("input[type='submit'][value='Consultar']")))
                ClicarMostrando(driver, btnConsultar, "Botao 'Consultar'")

                AguardarPaginaCarregar(driver, T_LONGO)
                AguardarJQueryIdle(driver, T_LONGO)
                AguardarTabela(driver, T_LONGO)

                ' The page count is read once, right after the first query, and together with the
                ' next-button state it bounds the pagination loop below.
                Dim totalPaginas As Integer = ContarPaginasTotal(driver)
                Dim paginaAtual As Integer = 1
                Dim temMaisPaginas As Boolean = True

                Log($"[INFO] {totalPaginas} pagina(s) de arquivos disponiveis")

                ' Cancellation is checked here and again before each row, so a cancel takes effect
                ' after the current row's download wait ends, not in the middle of it.
                While temMaisPaginas AndAlso Not _cancelado
                    RenovarSessaoSeNecessario(driver)
                    AguardarTabela(driver, T_LONGO)
                    AguardarJQueryIdle(driver, T_CURTO)

                    Dim linhas As List(Of IWebElement) = ObterLinhas(driver)
                    Log($"[INFO] Pag {paginaAtual}/{totalPaginas} — {linhas.Count} linha(s)")

                    ' Iteration runs over a copy of the row list, so the set of rows handled on
                    ' this page is fixed before any click runs.
                    For Each linha As IWebElement In New List(Of IWebElement)(linhas)
                        If _cancelado Then Exit For
                        RenovarSessaoSeNecessario(driver)

                        Try
                            Dim colunas As ReadOnlyCollection(Of IWebElement) = linha.FindElements(By.TagName("td"))
                            ' Rows with fewer than five cells are skipped without counting as
                            ' errors, and so are rows whose first cell is empty or not numeric.
                            If colunas.Count < 5 Then Continue For

                            Dim numSolicitacao As String = colunas(0).Text.Trim()
                            If String.IsNullOrEmpty(numSolicitacao) OrElse Not IsNumeric(numSolicitacao) Then Continue For

                            Dim btnDownload As IWebElement = LocalizarBotaoDownload(linha)
                            If btnDownload Is Nothing Then
                                Log($"[SKIP] {numSolicitacao} — botao nao encontrado")
                                ' Diagnostico: mostrar HTML da linha
                                Try
                                    ' Math.Min keeps Substring in range when the row HTML is
                                    ' shorter than 200 characters; the empty Catch keeps this
                                    ' diagnostic from turning a skip into an error.
                                    Log($"[DIAG] HTML linha: {linha.GetAttribute("innerHTML").Substring(0, Math.Min(200, linha.GetAttribute("innerHTML").Length))}")
                                Catch
                                End Try
                                Continue For
                            End If

                            Log($"Baixando {numSolicitacao}...")

                            ' Snapshot ANTES — captura o estado da pasta de download
                            Dim arquivosAntes As New HashSet(Of String)(Directory.GetFiles(PastaDownload))
                            Dim pastaSistema As String = Path.Combine(
                                Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                                "Downloads")
                            ' Snapshot of the user's Downloads folder before the click, so only
                            ' files that appear after this point count as the new download in
                            ' the fallback below. If that folder is missing, the target folder is
                            ' listed instead.
                            Dim arquivosDownloads As New HashSet(Of String)(
                                Directory.GetFiles(If(Directory.Exists(pastaSistema), pastaSistema, PastaDownload)))

                            ' Clicar
                            ClicarMostrando(driver, btnDownload, $"Botao 'Download' da solicitacao {numSolicitacao}")

                            ' Aguardar arquivo novo aparecer
                            Dim arquivoNovo As String = AguardarNovoArquivo(PastaDownload, arquivosAntes, TimeSpan.FromSeconds(60))

                            ' A non-empty path means a new file showed up in PastaDownload within
                            ' 60 seconds. Only then is the row counted as downloaded and
                            ' AtualizaDownload called with the request number.
                            If Not String.IsNullOrEmpty(arquivoNovo) Then
                                ' ── CDP funcionou: arquivo foi salvo direto na pasta de destino ──
                                arquivoNovo = RenomearArquivoDownload(arquivoNovo, numSolicitacao)
                                totalBaixados += 1
                                AtualizaDownload(numSolicitacao)
                                Log($"[OK] {numSolicitacao} -> {Path.GetFileName(arquivoNovo)}")
                            Else
                                ' ── CDP não configurou: monitorar Downloads e MOVER ──

                                Dim arquivoDetectado As String = AguardarNovoArquivo(pastaSistema, arquivosDownloads, TimeSpan.FromSeconds(3))

                                ' This second check runs only after the 60-second wait has failed,
                                ' so a row can take up to about 63 seconds before it is logged as
                                ' a timeout.
                                If Not String.IsNullOrEmpty(arquivoDetectado) Then
                                    ' The destination keeps the file's original name. File.Move
                                    ' throws if a file with that name already exists in
                                    ' PastaDownload, and the Catch then counts the row as an
                                    ' error.
                                    Dim destino As String = Path.Combine(PastaDownload, Path.GetFileName(arquivoDetectado))
                                    Try
                                        File.Move(arquivoDetectado, destino)
                                        destino = RenomearArquivoDownload(destino, numSolicitacao)
                                        totalBaixados += 1
                                        AtualizaDownload(numSolicitacao)
                                        Log($"[OK-MOV] {numSolicitacao} movido de Downloads " &
                                            $"-> {Path.GetFileName(destino)}")
                                    Catch ex As Exception
                                        totalErros += 1
                                        Log($"[ERRO-MOV] {numSolicitacao}: {ex.Message}")
                                    End Try
                                Else
                                    totalErros += 1
                                    Log($"[TIMEOUT] {numSolicitacao} — nao detectado em {PastaDownload}")
                                End If
                            End If

                            ' The short pause between rows spaces out the clicks sent to the
                            ' portal.
                            Thread.Sleep(800)

                        Catch ex As StaleElementReferenceException
                        Catch ex As Exception
                            totalErros += 1
                            Log($"[ERRO linha] {ex.Message}")
                        End Try
                    Next

                    ' Pagination stops at the counted last page, when the next button reports
                    ' disabled, or when NavegarParaPagina returns False. paginaAtual advances only
                    ' on a successful navigation.
                    If paginaAtual >= totalPaginas OrElse BotaoNextDesabilitado(driver) Then
                        temMaisPaginas = False
                    Else
                        Log($"[CLICK] Proxima pagina ({paginaAtual + 1}/{totalPaginas})")
                        If NavegarParaPagina(driver, paginaAtual + 1) Then
                            paginaAtual += 1
                        Else
                            temMaisPaginas = False
                        End If
                    End If
                End While

                ' Sucesso is set to True only when the whole browser session finishes. After a
                ' critical exception only MensagemErro is filled, and the counts gathered so far
                ' are not copied into the result.
                resultado.Sucesso = True
                resultado.TotalBaixados = totalBaixados
                resultado.TotalErros = totalErros
                resultado.PastaDestino = PastaDownload

            End Using

        Catch ex As Exception
            resultado.MensagemErro = ex.Message
            Log($"[ERRO CRITICO] {ex.Message}")
        End Try

        Return resultado

    End Function

    ' ══════════════════════════════════════════════════════════════
    '  HELPERS INTERATIVOS
    ' ══════════════════════════════════════════════════════════════

    Private Sub DestacarElemento(driver As IWebDriver, el As IWebElement)
        ' The element's current style is saved in a data attribute before the outline and
        ' background are applied, then put back after 600 ms. An element with no style ends up
        ' with an empty style attribute. Any script error is swallowed, so highlighting never
        ' blocks the click that follows.
        Try
            Dim js = CType(driver, IJavaScriptExecutor)
            js.ExecuteScript(
                "var e=arguments[0];e.setAttribute('data-rpa-style', e.getAttribute('style')||'');" &
                "e.style.outline='3px solid red';e.style.backgroundColor='#fff3a0';e.style.transition='none';", el)
            Thread.Sleep(600)
            js.ExecuteScript(
                "var e=arguments[0];e.setAttribute('style', e.getAttribute('data-rpa-style')||'');" &
                "e.removeAttribute('data-rpa-style');", el)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The click is tried three ways in order: an Actions move-and-click, then a native Click, then
    ''' a JavaScript click. Each is used only if the one before it threw, and only an exception from
    ''' the JavaScript click reaches the caller.
    ''' </summary>
    Private Sub ClicarMostrando(driver As IWebDriver, el As IWebElement, descricao As String)
        RolarAteElemento(driver, el)
        DestacarElemento(driver, el)
        Log($"[CLICK] {descricao}")
        Try
            Dim actions As New Actions(driver)
            actions.MoveToElement(el).Click().Perform()
        Catch
            Try
                el.Click()
            Catch
                CType(driver, IJavaScriptExecutor).ExecuteScript("arguments[0].click();", el)
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' This has no fallback. If the combo has no option with the given value, Selenium's
    ''' SelectByValue throws, and the exception ends the whole run through the outer Catch.
    ''' </summary>
    Private Sub SelecionarMostrando(driver As IWebDriver, el As IWebElement, valor As String, descricao As String)
        RolarAteElemento(driver, el)
        DestacarElemento(driver, el)
        Log($"[CLICK] {descricao}")
        Dim selectEl As New SelectElement(el)
        selectEl.SelectByValue(valor)
    End Sub

    ' ══════════════════════════════════════════════════════════════
    '  Configurar pasta de download via Chrome DevTools Protocol
    ' ══════════════════════════════════════════════════════════════
    Private Sub ConfigurarPastaDownloadCDP(driver As IWebDriver, pasta As String)
        ' Browser.setDownloadBehavior with behavior allow points Chrome's downloads at the given
        ' folder. A failure is only logged, and the per-row check of the user's Downloads folder
        ' then acts as the fallback.
        Try
            Dim chromeDriver = TryCast(driver, ChromeDriver)
            If chromeDriver IsNot Nothing Then
                Dim cdpParams As New Dictionary(Of String, Object) From {
                    {"behavior", "allow"},
                    {"downloadPath", pasta}
                }
                chromeDriver.ExecuteCdpCommand("Browser.setDownloadBehavior", cdpParams)
                Log($"[CDP] Pasta configurada: {pasta}")
            Else
                Log("[CDP] ChromeDriver nao disponivel — pasta padrao sera usada")
            End If
        Catch ex As Exception
            Log($"[CDP] Falhou ({ex.Message}) — fallback: mover arquivos apos download")
        End Try
    End Sub

    ' ══════════════════════════════════════════════════════════════
    '  Localizar botao de download na linha (tentar multiplas estrategias)
    ' ══════════════════════════════════════════════════════════════
    Private Function LocalizarBotaoDownload(linha As IWebElement) As IWebElement

        ' Selectors run from the class-based ones to attribute matches. The trailing i flag makes
        ' the attribute substring match case-insensitive, so a title of "BAIXAR" or "Baixar" both
        ' contain "ixar".
        Dim seletores As String() = {
            "a.icone-baixar",
            "span.icone-baixar",
            "button.icone-baixar",
            ".icone-baixar",
            "a[title*='ixar' i]",
            "a[title*='ownload' i]",
            "button[title*='ixar' i]",
            "a[href*='DownloadArquivo' i]",
            "a[href*='baixar' i]",
            "a[href*='/portal/download/Pedido/' i]"
        }

        For Each sel As String In seletores
            Try
                Dim els = linha.FindElements(By.CssSelector(sel))
                ' Only the first match of each selector is tried, and only if it is displayed. A
                ' hidden first match sends the search on to the next selector, and a selector the
                ' browser rejects is skipped by the empty Catch.
                If els.Count > 0 AndAlso els(0).Displayed Then Return els(0)
            Catch
            End Try
        Next

        ' Fallback: buscar na ultima celula (coluna "Baixar")
        Try
            ' As a last resort the last cell of the row is searched, trying an anchor before a
            ' button and again using only the first displayed one. Nothing returns Nothing, which
            ' the caller logs as a skip.
            Dim tds = linha.FindElements(By.TagName("td"))
            If tds.Count > 0 Then
                Dim ultimaCelula = tds(tds.Count - 1)
                Dim links = ultimaCelula.FindElements(By.TagName("a"))
                If links.Count > 0 AndAlso links(0).Displayed Then Return links(0)
                Dim btns = ultimaCelula.FindElements(By.TagName("button"))
                If btns.Count > 0 AndAlso btns(0).Displayed Then Return btns(0)
            End If
        Catch
        End Try

        Return Nothing
    End Function

    Private Enum StatusPedido
        Pendente
        Sucesso
        Indisponivel
        SessaoExpirada
        ErroRede
        Indefinido
    End Enum

    Private Class PedidoDownload
        Public Property Id As Integer
        ''' <summary>
        ''' ParticaoId defaults to 0, and a new request starts as Pendente with an empty error text
        ''' and PodeReciclar False.
        ''' </summary>
        Public Property ParticaoId As Integer = 0
        Public Property NumSolicitacao As String
        Public Property Ano As Integer
        Public Property Mes As Integer
        Public Property Status As StatusPedido = StatusPedido.Pendente
        Public Property Erro As String = ""
        Public Property PodeReciclar As Boolean = False

        ''' <summary>
        ''' Builds a year-month label. Ano of 0 or less gives "SEM-COMPETENCIA". A positive Ano with
        ''' Mes outside 1 to 12, such as 0 or 13, gives "{Ano}-13". Mes 3 gives "{Ano}-03",
        ''' zero-padded by the 00 format.
        ''' </summary>
        Public Function Competencia() As String
            If Ano <= 0 Then
                Return "SEM-COMPETENCIA"
            ElseIf Mes < 1 OrElse Mes > 12 Then
                Return $"{Ano}-13"
            Else
                Return $"{Ano}-{Mes:00}"
            End If
        End Function
    End Class

    ''' <summary>
    ''' Unlike PedidoDownload, year and month are kept here as strings, and the period bounds are
    ''' strings as well.
    ''' </summary>
    Private Class CompetenciaItem
        Public Property Id As Integer
        Public Property Ano As String
        Public Property Mes As String
        Public Property DataInicio As String
        Public Property DataFim As String
        Public Property ParticaoId As Integer = 0
    End Class

    ''' <summary>
    ''' Every property starts as an empty string, so reading a field that was never assigned yields
    ''' "" rather than Nothing.
    ''' </summary>
    Private Class RegistroSolicitacao
        Public Property NumeroSolicitacao As String = ""
        Public Property Solicitante As String = ""
        Public Property Tipo As String = ""
        Public Property DataInicio As String = ""
        Public Property DataFim As String = ""
        Public Property Situacao As String = ""
        Public Property DataHoraSolicitacao As String = ""
    End Class

End Class
