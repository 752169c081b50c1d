Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient

Partial Public Class RpaEngine
    Private Const URL_GESTAO_FOLHA As String = "https://www.esocial.gov.br/portal/FolhaPagamento/GestaoFolha/"
    Private Const ANO_LENTO As Integer = 2021

    Private Sub LimparLocksPerfil(perfil As String)
        For Each lockFile In {"SingletonLock", "SingletonCookie", "SingletonSocket", "lockfile"}
            ' Each lock file is deleted on its own, so one file that cannot be removed does not
            ' stop the rest.
            Try
                Dim p = IO.Path.Combine(perfil, lockFile)
                If IO.File.Exists(p) Then IO.File.Delete(p)
            Catch
                Continue For
            End Try
        Next
    End Sub

    Private Function LocalizarChromeExe() As String
        Dim candidatos As String() = {
            "C:\Program Files\Google\Chrome\Application\chrome.exe",
            "C:\Program Files (x86)\Google\Chrome\Application\chrome.exe",
            IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                            "Google\Chrome\Application\chrome.exe"),
            "/usr/bin/chromium"
        }
        For Each c In candidatos
            If IO.File.Exists(c) Then Return c
        Next
        ' Reached only when none of the three standard install paths exist.
        Throw New IO.FileNotFoundException(
            "chrome.exe nao encontrado nos caminhos padrao. " +
            "Informe o caminho manualmente em LocalizarChromeExe().")
    End Function

    ' ACESSAR COMO PROCURADOR DE OUTRO CNPJ
    Public Sub PreencherCNPJNoPortal()
        Log("Conectando ao Chrome...")
        ' Disposing the driver at the end of Using closes this Chrome session.
        Using driver As IWebDriver = New ChromeDriver(CriarOptions())
            ' Zero implicit wait keeps FindElements immediate, so only the explicit waits decide
            ' how long each step may take.
            driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
            If Not driver.Url.Contains("esocial.gov.br") Then
                Log("Navegando para o portal e-Social...")
                driver.Navigate().GoToUrl("https://login.esocial.gov.br/Login.aspx")
                AguardarPaginaCarregar(driver, T_LONGO)
            End If
            GarantirJanelaEsocial(driver)

            Dim perfilSelect As IWebElement
            Try
                perfilSelect = AteElemento(driver, T_LONGO,
                    Function(d) EncontrarElemento(d, By.Id("perfilAcesso")))
                Dim sel As New SelectElement(perfilSelect)
                sel.SelectByValue("PROCURADOR_PJ")
                Log("Perfil PROCURADOR_PJ selecionado")
            Catch ex As WebDriverTimeoutException
                Log("[AVISO] perfilAcesso nao encontrado — usuario ja na home")
                ' A missing profile selector is taken to mean the user is already signed in, so
                ' the CNPJ is never entered.
                Return
            End Try

            Dim campoCNPJ = AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.Id("procuradorCnpj")))
            RolarAteElemento(driver, campoCNPJ)
            PreencherCampoRapido(driver, campoCNPJ, _cnpj)
            Log($"CNPJ {_cnpj} preenchido")

            AteElemento(driver, T_CURTO,
                Function(d) ElementoClicavel(d, By.Id("btn-verificar-procuracao-cnpj"))).Click()
            Log("Botao Verificar clicado")

            Dim btnGeral As IWebElement
            Try
                btnGeral = AteElemento(driver, T_LONGO,
                    Function(d) EncontrarBotaoGeral(d))
            Catch ex As WebDriverTimeoutException
                Log("[ERRO] Botao 'Geral' nao apareceu — confira se a procuracao " +
                    $"para o CNPJ {_cnpj} esta vigente/valida no portal.")
                ' Without the module button nothing else can be done, so the method returns
                ' without clicking.
                Return
            End Try
            RolarAteElemento(driver, btnGeral)
            Try
                btnGeral.Click()
            Catch ex As Exception When TypeOf ex Is ElementClickInterceptedException OrElse TypeOf ex Is ElementNotInteractableException
                ' A JavaScript click avoids the overlay or visibility checks that blocked the
                ' native click.
                CType(driver, IJavaScriptExecutor).ExecuteScript("arguments[0].click();", btnGeral)
            End Try
            Log("Modulo 'Geral' clicado — assumindo acesso na empresa")
        End Using
    End Sub

    Private Function EncontrarBotaoGeral(d As IWebDriver) As IWebElement
        ' The visible element with id "geral" wins. The XPath over module cards is only a
        ' fallback. Returns Nothing when neither is visible.
        Dim byId = d.FindElements(By.Id("geral")).FirstOrDefault(Function(e) e.Displayed)
        If byId IsNot Nothing Then Return byId
        Dim xpath = "//div[contains(@class,'modulo')][span[normalize-space()='Geral']]"
        Return d.FindElements(By.XPath(xpath)).FirstOrDefault(Function(e) e.Displayed)
    End Function

    Public Function RPAResumoFolha() As RPAResultado
        Return RPAResumoFolhaNavegador()
    End Function

    Public Function RPAResumoFolhaNavegador() As RPAResultado
        Dim res As New RPAResultado()
        ' Clears any earlier cancel request so this run does not stop at the first check.
        _cancelado = False

        Try
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)

                GarantirJanelaEsocial(driver)
                ExigirPerfilEmpresa(driver)

                ' Pula menu+submenu e vai direto para URL conhecida.
                Dim navOk = False
                Try
                    driver.Navigate().GoToUrl(URL_GESTAO_FOLHA)
                    AguardarPaginaCarregar(driver, T_LONGO)
                    AguardarJQueryIdle(driver, T_LONGO)
                    ' Direct navigation counts as working only if year selectors are present. Any
                    ' exception here is swallowed and the menu path is used instead.
                    navOk = driver.FindElements(By.CssSelector("a.seletorAno")).Count > 0
                    If navOk Then Log("Gestao de Folha (via URL direta)")
                Catch
                End Try

                If Not navOk Then
                    Log("[NAV] URL direta indisponivel — navegando pelos menus...")
                    ClicarBotaoComWait(driver, By.Id("menuFolhaPagamento"), T_LONGO)
                    Log("Menu Folha")
                    ClicarBotaoComWait(driver, By.Id("menuGestaoFolha"), T_LONGO)
                    Log("Gestao de Folha")
                End If

                ' This wait covers both paths. A timeout here is caught by the outer Catch and
                ' ends the whole run with MensagemErro set.
                AteBooleano(driver, T_LONGO,
                    Function(d) d.FindElements(By.CssSelector("a.seletorAno")).Count > 0)

                ' Coleta os anos disponiveis (mais recente em cima).
                Dim anos = ColetarAtributos(driver, T_CURTO, "a.seletorAno", "data-ano")
                Log($"Anos: {String.Join(", ", anos)}")

                ' Períodos já mapeados no banco de dados são carregados para consulta rápida.
                Dim periodosMapeados = CarregarPeriodosMapeados()
                Log($"[INFO] {periodosMapeados.Count} periodo(s) ja mapeado(s) no banco" &
                    If(AtualizarJaMapeados, " — AtualizarJaMapeados=True: serao reconsultados.", " — serao pulados."))

                ' Estrutura do loop: anos (externo) e meses (interno).
                ' Para cada ano, faz seleção do ano e coleta o atributo do data-mes de cada mês.
                For i = 0 To anos.Count - 1
                    If _cancelado Then Exit For
                    RenovarSessaoSeNecessario(driver)
                    Dim ano = anos(i)
                    ' Anos a partir de ANO_LENTO exigem um tempo de espera maior.
                    Dim anoInt As Integer = 0
                    ' If the year does not parse, anoInt stays 0. The year then gets the short
                    ' waits, and its keys use year 0.
                    Integer.TryParse(ano, anoInt)
                    ' Slow years get T_LONGO for every month wait and click. Older years use
                    ' T_CURTO (5 seconds).
                    Dim tMes As Integer = If(anoInt >= ANO_LENTO, T_LONGO, T_CURTO)
                    ' Força GC do V8 entre anos — JS acumula memória ao navegar mesma sessão
                    LimparMemoriaV8(driver)

                    ' Counts every year that is attempted, including years whose click fails or
                    ' that have no months.
                    res.TotalAnos += 1
                    ' Clica no ano e verifica os meses disponíveis
                    If ClicarPorAtributo(driver, T_CURTO, "a.seletorAno", "data-ano", ano) Then
                        ' Espera o loading do seletor de meses sumir — sinal de que o JS terminou de popular meses
                        ' Para anos recentes (2021 em diante), precisa verificar meses carregados para não clicar, pois há lentidão no sistema. 
                        If anoInt >= ANO_LENTO Then AguardarLoadingDesaparecer(driver, T_LONGO)
                        AguardarMesesCarregarem(driver, tMes)
                        Dim meses = ColetarAtributos(driver, tMes, "div.containerMeses div.mes a.data-mes", "data-mes")
                        ' A year with no months is skipped without logging and without moving the
                        ' progress bar.
                        If meses.Count = 0 Then Continue For
                        Log($"Ano {ano}: {meses.Count} mes(es)")

                        Dim pulados = 0
                        For j = 0 To meses.Count - 1
                            If _cancelado Then Exit For
                            Dim mes = meses(j)

                            ' Pula mês já processado (banco de dados) a menos que AtualizarJaMapeados seja True.
                            Dim mesInt As Integer = 0
                            Integer.TryParse(mes, mesInt)
                            If Not AtualizarJaMapeados AndAlso
                               periodosMapeados.Contains($"{anoInt}|{mesInt}") Then
                                pulados += 1
                                Continue For
                            End If

                            ' Coleta situação! ================================================================================
                            ' Se não houver resposta, tenta re-clicar o mês até 2x antes de gravar.

                            Dim situacao As String = ""

                            ' Se os meses sumiram, re-seleciona o ano antes de clicar no mês.
                            If Not MesesDisponiveis(driver) Then
                                ClicarPorAtributo(driver, T_CURTO, "a.seletorAno", "data-ano", ano)
                                If anoInt >= ANO_LENTO Then AguardarLoadingDesaparecer(driver, T_LONGO)
                                AguardarMesesCarregarem(driver, tMes)
                            End If

                            ' Limpa situação anterior ANTES do click no mes, senão JS pode ler o estado antigo.
                            ' Dentro do loop 1..2 pois tenta 2x no máximo.
                            Dim tentativa As Integer = 1
                            Do
                                ' Reset on every attempt, not once per month, so the second
                                ' attempt cannot be satisfied by a change left over from the first
                                ' click.
                                PrepararLeituraSituacao(driver)
                                ClicarPorAtributo(driver, tMes, "div.containerMeses div.mes a.data-mes", "data-mes", mes)

                                ' Para anos mais recentes, esperar caso o loading ainda apareça (sistema lento)
                                If anoInt >= ANO_LENTO Then AguardarLoadingDesaparecer(driver, T_LONGO)

                                ' AguardaSituacao: só retorna quando a situação mudar pela 1ª vez desde PrepararLeituraSituacao().
                                ' Corrige race condition: JS escreve "Processando..." ms depois do click — AguardarSituacaoEstavel
                                ' leria o valor antigo de "ProcessadoComSucesso" antes do JS atualizar.
                                If AguardarRespostaSituacao(driver, ano, mes, tMes) Then
                                    situacao = CapturarSituacao(driver, tMes)
                                    Exit Do
                                End If

                                Log($"[RETRY] {mes}/{ano} — sem resposta (tentativa {tentativa}/2)")
                                tentativa += 1
                            Loop While tentativa <= 2

                            ' Aceita o que estiver no elemento após útlima tentativa.
                            If String.IsNullOrWhiteSpace(situacao) Then
                                situacao = CapturarSituacao(driver, tMes)
                                Log($"[AVISO] {mes}/{ano} — lido sem confirmacao: '{situacao}'")
                            End If
                            GravarStatusBanco(mes, ano, situacao)
                            Log($"[MAP] {mes}/{ano} = {situacao}")
                            res.TotalMeses += 1
                            ' Per-year share plus the month's fraction of that share, both in
                            ' integer percent. Example: i=1, 4 years, j=3 of 12 months gives (100
                            ' + 25) \ 4 = 31. It is capped at 99 so 100 is sent only once the loop
                            ' ends.
                            Dim p = (i * 100 + (j * 100 \ meses.Count)) \ anos.Count
                            _cbBarra(Math.Min(p, 99))
                        Next
                        If pulados > 0 Then Log($"[SKIP] Ano {ano}: {pulados} mes(es) ja mapeado(s) — pulado(s)")
                    End If
                Next

                ' A cancelled run reports failure even though the months already saved stay in the
                ' database.
                res.Sucesso = Not _cancelado
                _cbBarra(100)
            End Using
        Catch ex As Exception
            res.MensagemErro = ex.Message
            Log($"[ERRO] RPAResumoFolha: {ex.Message}")
        End Try

        Return res
    End Function

End Class
