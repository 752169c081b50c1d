' Drives Chrome through Selenium against the eSocial portal to file download requests for pending
' periods and to copy the request numbers shown on the portal's request list into the
' ESOCIAL_FolhaSituacao table. Both public methods open a new browser, check the eSocial window
' and company profile, and dispose the driver when they return, early returns included.
' RPASolicitaXML goes through the pending CompetenciaItem list, trying a direct POST first and
' falling back to filling the on-screen form up to twice; when nothing is pending it runs the same
' query-and-paginate flow as RPAConsultaSolicitacoes instead. The shared members _cancelado,
' _cnpj, _cbStatus and ConnString carry cancellation, the company filter, status text and the
' database connection, and the locator helpers at the end return Nothing instead of throwing so
' they can act as wait conditions.
Imports System.Text.Json
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI

Partial Public Class RpaEngine


#Region "SOLICITAÇOES ESOCIAL"
    ''' <summary>
    ''' Returns a result whose TotalProcessados counts requests confirmed by either the POST path or
    ''' the screen path, and whose TotalErros counts items that got no confirmation or failed both
    ''' screen attempts; a failure outside the per-item handling lands in the outer catch with only
    ''' MensagemErro filled.
    ''' </summary>
    Public Function RPASolicitaXML() As RPASolicitarResultado
        Dim resultado As New RPASolicitarResultado()
        Dim solicitados As Integer = 0
        Dim erros As Integer = 0
        ' Cancellation is only checked between items and between result pages, so a cancel takes
        ' effect after the current item or page finishes, never in the middle of one.
        _cancelado = False
        Try
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                ' With no implicit wait, each FindElement in ElementoClicavel and ElementoVisivel
                ' returns or throws at once, leaving all waiting to the explicit AteElemento
                ' conditions and their T_LONGO or T_CURTO limits.
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)
                GarantirJanelaEsocial(driver)
                ExigirPerfilEmpresa(driver)
                AguardarJQueryIdle(driver, T_LONGO)
                ' The count of this list decides the whole branch: zero pending items turns the
                ' run into a consultation of existing requests, otherwise each item is filed.
                Dim competencias As List(Of CompetenciaItem) = CarregarCompetenciasBanco()
                Dim urlTela As String
                Dim contador As Integer
                If competencias.Count = 0 Then
                    Log("[INFO] Nenhuma competencia pendente para solicitar.")
                    Log("[INFO] Verificando solicitacoes ja existentes no portal...")
                    Dim atualizados As Integer = 0
                    Dim errosConsulta As Integer = 0
                    ' Any error in the consultation flow is caught here and only logged, so the
                    ' method still reports Sucesso below with whatever was counted before the
                    ' failure.
                    Try
                        Dim menu As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("menuDownload")))
                        RolarAteElemento(driver, menu)
                        Call New Actions(driver).MoveToElement(menu).Click().Perform()
                        AteElemento(driver, T_CURTO, Function(d As IWebDriver) ElementoClicavel(d, By.CssSelector("a[href='/portal/download/Pedido/Consulta']"))).Click()
                        AguardarPaginaCarregar(driver, T_LONGO)
                        AguardarJQueryIdle(driver, T_LONGO)
                        Dim tipoConsulta As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("TipoConsulta")))
                        ' The option is picked before the date field is looked up, and the jQuery
                        ' idle wait after it lets the page's scripts finish reacting to the
                        ' change.
                        Call New SelectElement(tipoConsulta).SelectByValue("2")
                        AguardarJQueryIdle(driver, T_LONGO)
                        ' Today's date is only the default; the query below replaces it with the
                        ' oldest request date that still has no request number, in the same
                        ' dd/MM/yyyy format.
                        Dim dataConsulta As String = DateTime.Now.ToString("dd/MM/yyyy")
                        Try
                            Using cn As New SqlConnection(ConnString)
                                cn.Open()
                                Using cmd As New SqlCommand("SELECT TOP 1 FORMAT(DataSolicitacao,'dd/MM/yyyy')
                                 FROM ESOCIAL_FolhaSituacao
                                 WHERE CNPJ=@CNPJ AND DataSolicitacao IS NOT NULL
                                   AND NumSolicitacao IS NULL
                                 ORDER BY DataSolicitacao ASC", cn)
                                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                                    ' ExecuteScalar gives Nothing when no row matches and DBNull
                                    ' when the column is null; both keep today's date.
                                    Dim valor As Object = cmd.ExecuteScalar()
                                    If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                                        dataConsulta = valor.ToString().Trim()
                                    End If
                                End Using
                            End Using
                        Catch ex As Exception
                        End Try
                        Dim campoData As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("DataConsulta")))
                        RolarAteElemento(driver, campoData)
                        LimparEDigitar(driver, campoData, dataConsulta)
                        ' Tab moves focus out of the field, which fires its blur and change
                        ' handlers before the consult button is pressed.
                        campoData.SendKeys(OpenQA.Selenium.Keys.Tab)
                        AguardarJQueryIdle(driver, T_CURTO)
                        Dim botaoConsultar As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.CssSelector("input[type='submit'][value='Consultar']")))
                        ClicarComFallback(driver, botaoConsultar)
                        AguardarPaginaCarregar(driver, T_LONGO)
                        AguardarJQueryIdle(driver, T_LONGO)
                        AguardarTabela(driver, T_LONGO)
                        ' The page count read here bounds the loop; for example with 3 pages the
                        ' loop handles pages 1, 2 and 3 and stops when pagina reaches 3.
                        Dim totalPaginas As Integer = ContarPaginasTotal(driver)
                        Log(String.Format("[INFO] Consulta retornou {0} pagina(s)", totalPaginas))
                        _cbStatus.Invoke(String.Format("Processando {0} pagina(s)...", totalPaginas))
                        Dim pagina As Integer = 1
                        Do
                            If _cancelado Then
                                Exit Do
                            End If
                            AguardarTabela(driver, T_LONGO)
                            AguardarJQueryIdle(driver, T_CURTO)
                            Dim linhas As List(Of IWebElement) = ObterLinhas(driver)
                            ' An empty table ends the loop even if more pages were reported, so a
                            ' blank page never leads to navigation attempts.
                            If linhas.Count = 0 Then
                                Exit Do
                            End If
                            ' The rows are enumerated from a copy, so the loop does not depend on
                            ' the list ObterLinhas returned.
                            For Each linha As IWebElement In New List(Of IWebElement)(linhas)
                                Try
                                    Dim registro As RegistroSolicitacao = ExtrairLinha(linha)
                                    ' Rows that cannot be parsed or carry no request number are
                                    ' skipped without being counted as errors.
                                    If registro Is Nothing OrElse String.IsNullOrWhiteSpace(registro.NumeroSolicitacao) Then
                                        Continue For
                                    End If
                                    AtualizarSolicitacaoBanco(registro)
                                    atualizados += 1
                                    Log(String.Format("[OK] Atualizado N {0} ", registro.NumeroSolicitacao) & String.Format("({0} -> {1})", registro.DataInicio, registro.DataFim))
                                Catch ex As Exception
                                    errosConsulta += 1
                                    Log(String.Format("[ERRO linha] {0}", ex.Message))
                                End Try
                            Next
                            Log(String.Format("Pag {0}/{1} | Atualizados:{2} Erros:{3}", pagina, totalPaginas, atualizados, errosConsulta))
                            _cbStatus.Invoke(String.Format("Pag {0}/{1} — {2} atualizados", pagina, totalPaginas, atualizados))
                            ' The loop stops at the last reported page, when the next button is
                            ' disabled, or when moving to the next page fails, whichever comes
                            ' first; NavegarParaPagina is only called when the first two checks
                            ' pass.
                            If pagina >= totalPaginas OrElse BotaoNextDesabilitado(driver) OrElse Not NavegarParaPagina(driver, pagina + 1) Then
                                Exit Do
                            End If
                            pagina += 1
                        Loop
                    Catch ex As Exception
                        Log(String.Format("[ERRO] Consulta de solicitacoes existentes: {0}", ex.Message))
                    End Try
                    ' Nothing was requested in this branch, so TotalProcessados is zero,
                    ' ConsultaJaExecutada marks that the consultation already ran, and
                    ' MensagemErro carries the summary text with the number of updated rows.
                    resultado.Sucesso = True
                    resultado.TotalProcessados = 0
                    resultado.TotalErros = errosConsulta
                    resultado.ConsultaJaExecutada = True
                    resultado.MensagemErro = String.Format("Sem pendencias. {0} numero(s) atualizado(s) via consulta.", atualizados)
                    Log(String.Format("[INFO] {0}", resultado.MensagemErro))
                    Return resultado
                End If
                Log(String.Format("{0} competencia(s) pendente(s)", competencias.Count))
                ' urlTela starts empty, so the first item opens the request screen through
                ' AbrirTelaSolicitacao, and later items reuse urlTela for reloads while it holds a
                ' value.
                urlTela = ""
                contador = 0
                For Each item As CompetenciaItem In competencias
                    If _cancelado Then
                        Exit For
                    End If
                    ' The session check runs before every item, so a long list does not reach the
                    ' portal with an expired session.
                    RenovarSessaoSeNecessario(driver)
                    contador += 1
                    ' Browser memory and cache are cleared on every 10th item, for example
                    ' items 10, 20 and 30.
                    If contador > 1 AndAlso contador Mod 10 = 0 Then
                        LimparMemoriaV8(driver)
                        LimparCacheNavegador(driver)
                        Log("[HIGIENE] Memoria/cache do navegador limpos.")
                    End If
                    ' concluido stays False only when the POST path did not end in OK; it then
                    ' gates the screen fallback and, after that, the final error count.
                    Dim concluido As Boolean = False
                    Dim ultimoErro As String = ""
                    Try
                        ' The stopwatch is started before any reload, so the logged time includes
                        ' the screen opening and any POST retries.
                        Dim cronometro As Stopwatch = Stopwatch.StartNew()
                        If String.IsNullOrEmpty(urlTela) Then
                            AbrirTelaSolicitacao(driver, urlTela)
                        End If
                        ' SolicitarViaPost answers with a prefixed string; FORM and TOKEN each
                        ' trigger one screen reload and one new POST, and only an answer starting
                        ' with OK counts as done.
                        Dim retorno As String = SolicitarViaPost(driver, item.DataInicio, item.DataFim)
                        ' The checks run in sequence, so a FORM retry that answers TOKEN is then
                        ' handled by the TOKEN block, giving at most three POST calls for one
                        ' item.
                        If retorno.StartsWith("FORM") Then
                            driver.Navigate().GoToUrl(urlTela)
                            AguardarPaginaCarregar(driver, T_LONGO)
                            AguardarJQueryIdle(driver, T_LONGO)
                            retorno = SolicitarViaPost(driver, item.DataInicio, item.DataFim)
                        End If
                        If retorno.StartsWith("TOKEN") Then
                            Log("[POST] Token antiforgery renovado — recarregando tela...")
                            driver.Navigate().GoToUrl(urlTela)
                            AguardarPaginaCarregar(driver, T_LONGO)
                            AguardarJQueryIdle(driver, T_LONGO)
                            retorno = SolicitarViaPost(driver, item.DataInicio, item.DataFim)
                        End If
                        If retorno.StartsWith("OK") Then
                            GravarSolicitacaoBanco(item)
                            solicitados += 1
                            cronometro.Stop()
                            ' A positive ParticaoId marks an item that covers part of a month, so
                            ' its log line also shows the exact start and end dates.
                            If item.ParticaoId > 0 Then
                                Log(String.Format("[OK] {0}/{1} particao ", item.Mes, item.Ano) & String.Format("{0} -> {1} ", item.DataInicio, item.DataFim) & String.Format("({0:0.0}s via post)", cronometro.Elapsed.TotalSeconds))
                            Else
                                Log(String.Format("[OK] {0}/{1} ", item.Mes, item.Ano) & String.Format("({0:0.0}s via post)", cronometro.Elapsed.TotalSeconds))
                            End If
                            concluido = True
                        Else
                            Log(String.Format("[POST] {0}/{1}: {2} — ", item.Mes, item.Ano, retorno) & "usando o fluxo de tela como fallback.")
                        End If
                    Catch ex As Exception
                        Log(String.Format("[POST] {0}/{1}: {2} — ", item.Mes, item.Ano, ex.Message) & "usando o fluxo de tela como fallback.")
                    End Try
                    If Not concluido Then
                        ' The screen path gets two attempts; the first failure reloads the page
                        ' and tries again, and a second failure leaves concluido False so the item
                        ' is counted once below.
                        For tentativa As Integer = 1 To 2
                            Try
                                Dim cronometroTela As Stopwatch = Stopwatch.StartNew()
                                ' If the POST path never opened the screen, it is opened here;
                                ' otherwise the stored URL is reloaded so every attempt starts
                                ' from a fresh form.
                                If String.IsNullOrEmpty(urlTela) Then
                                    AbrirTelaSolicitacao(driver, urlTela)
                                Else
                                    driver.Navigate().GoToUrl(urlTela)
                                    AguardarPaginaCarregar(driver, T_LONGO)
                                    AguardarJQueryIdle(driver, T_LONGO)
                                End If
                                Dim tipoPedido As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoVisivel(d, By.Id("TipoPedido")))
                                ' The request type is chosen first because the date fields are
                                ' looked up only after the page's scripts react to this choice.
                                Call New SelectElement(tipoPedido).SelectByValue("1")
                                AguardarJQueryIdle(driver, T_CURTO)
                                Dim campoInicio As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("DataInicial")))
                                RolarAteElemento(driver, campoInicio)
                                LimparEDigitar(driver, campoInicio, item.DataInicio)
                                ' Tab after each date leaves the field so its handlers run before
                                ' the next field or the save button is used.
                                campoInicio.SendKeys(OpenQA.Selenium.Keys.Tab)
                                AguardarJQueryIdle(driver, T_CURTO)
                                Dim campoFim As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("DataFinal")))
                                RolarAteElemento(driver, campoFim)
                                LimparEDigitar(driver, campoFim, item.DataFim)
                                campoFim.SendKeys(OpenQA.Selenium.Keys.Tab)
                                AguardarJQueryIdle(driver, T_CURTO)
                                Dim botaoSalvar As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("btnSalvar")))
                                RolarAteElemento(driver, botaoSalvar)
                                botaoSalvar.Click()
                                ' Once save has been clicked, a missing confirmation counts as an
                                ' error but still sets concluido, so the same request is not
                                ' submitted a second time on the retry.
                                If AguardarConfirmacao(driver) Then
                                    GravarSolicitacaoBanco(item)
                                    solicitados += 1
                                    cronometroTela.Stop()
                                    If item.ParticaoId > 0 Then
                                        Log(String.Format("[OK] {0}/{1} particao ", item.Mes, item.Ano) & String.Format("{0} -> {1} ", item.DataInicio, item.DataFim) & String.Format("({0:0.0}s)", cronometroTela.Elapsed.TotalSeconds))
                                    Else
                                        Log(String.Format("[OK] {0}/{1} ({2:0.0}s)", item.Mes, item.Ano, cronometroTela.Elapsed.TotalSeconds))
                                    End If
                                Else
                                    erros += 1
                                    Log(String.Format("[SEM CONFIRM] {0}/{1} ", item.Mes, item.Ano) & String.Format("({0} -> {1})", item.DataInicio, item.DataFim))
                                End If
                                concluido = True
                                Exit For
                            Catch ex As Exception
                                ultimoErro = ex.Message
                                If tentativa = 1 Then
                                    Log(String.Format("[RETRY] {0}/{1}: {2} — ", item.Mes, item.Ano, ex.Message) & "recarregando tela e tentando novamente...")
                                    ' Failures during the reload are ignored, because the second
                                    ' attempt navigates to the screen again on its own.
                                    Try
                                        LimparMemoriaV8(driver)
                                        If Not String.IsNullOrEmpty(urlTela) Then
                                            driver.Navigate().GoToUrl(urlTela)
                                        Else
                                            ' With no stored URL the current page is refreshed
                                            ' instead, since there is nothing to navigate to.
                                            driver.Navigate().Refresh()
                                        End If
                                        AguardarPaginaCarregar(driver, T_LONGO)
                                        AguardarJQueryIdle(driver, T_LONGO)
                                    Catch exRecarga As Exception
                                    End Try
                                End If
                            End Try
                        Next
                    End If
                    ' Reached only when the POST path did not succeed and neither screen attempt
                    ' got as far as the save click, so each item adds at most one error.
                    If Not concluido Then
                        erros += 1
                        Log(String.Format("[ERRO] {0}/{1}: {2}", item.Mes, item.Ano, ultimoErro))
                    End If
                Next
                ' Sucesso here means the item loop finished or was cancelled; items that failed
                ' are reported through TotalErros, not through Sucesso.
                resultado.Sucesso = True
                resultado.TotalProcessados = solicitados
                resultado.TotalErros = erros
            End Using
        Catch ex As Exception
            ' Errors from driver start, the window and profile checks, or the database load of
            ' pending items end the run here, without the partial counts.
            resultado.MensagemErro = ex.Message
            Log(String.Format("[ERRO DRIVER] {0}", ex.Message))
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Runs only the consultation of existing requests: it opens the request list, queries by date,
    ''' and writes each row's request number to the database through AtualizarSolicitacaoBanco, page
    ''' by page.
    ''' </summary>
    Public Function RPAConsultaSolicitacoes() As RPAConsultaResultado
        Dim resultado As New RPAConsultaResultado()
        Dim capturados As Integer = 0
        Dim erros As Integer = 0
        Dim pagina As Integer = 1
        _cancelado = False
        Try
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)
                GarantirJanelaEsocial(driver)
                ExigirPerfilEmpresa(driver)
                Dim menu As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("menuDownload")))
                RolarAteElemento(driver, menu)
                Call New Actions(driver).MoveToElement(menu).Click().Perform()
                AteElemento(driver, T_CURTO, Function(d As IWebDriver) ElementoClicavel(d, By.CssSelector("a[href='/portal/download/Pedido/Consulta']"))).Click()
                AguardarPaginaCarregar(driver, T_LONGO)
                AguardarJQueryIdle(driver, T_LONGO)
                Dim tipoConsulta As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("TipoConsulta")))
                Call New SelectElement(tipoConsulta).SelectByValue("2")
                AguardarJQueryIdle(driver, T_LONGO)
                ' Unlike the query in RPASolicitaXML, this one takes the most recent request date
                ' whether or not a number is already stored, and keeps today's date if the lookup
                ' fails or finds nothing.
                Dim dataConsulta As String = DateTime.Now.ToString("dd/MM/yyyy")
                Try
                    Using cn As New SqlConnection(ConnString)
                        cn.Open()
                        Using cmd As New SqlCommand("SELECT TOP 1 FORMAT(DataSolicitacao,'dd/MM/yyyy')
                         FROM ESOCIAL_FolhaSituacao
                         WHERE CNPJ=@CNPJ AND DataSolicitacao IS NOT NULL
                         ORDER BY DataSolicitacao DESC", cn)
                            cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                            Dim valor As Object = cmd.ExecuteScalar()
                            If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                                dataConsulta = valor.ToString().Trim()
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                End Try
                Dim campoData As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.Id("DataConsulta")))
                RolarAteElemento(driver, campoData)
                LimparEDigitar(driver, campoData, dataConsulta)
                campoData.SendKeys(OpenQA.Selenium.Keys.Tab)
                AguardarJQueryIdle(driver, T_CURTO)
                Dim botaoConsultar As IWebElement = AteElemento(driver, T_LONGO, Function(d As IWebDriver) ElementoClicavel(d, By.CssSelector("input[type='submit'][value='Consultar']")))
                ClicarComFallback(driver, botaoConsultar)
                AguardarPaginaCarregar(driver, T_LONGO)
                AguardarJQueryIdle(driver, T_LONGO)
                AguardarTabela(driver, T_LONGO)
                Dim totalPaginas As Integer = ContarPaginasTotal(driver)
                Log(String.Format("Consulta — {0} pagina(s)", totalPaginas))
                _cbStatus.Invoke(String.Format("Processando {0} pagina(s)...", totalPaginas))
                Do
                    If _cancelado Then
                        Exit Do
                    End If
                    ' The session is checked before each result page, so paging through long lists
                    ' keeps the login alive.
                    RenovarSessaoSeNecessario(driver)
                    AguardarTabela(driver, T_LONGO)
                    AguardarJQueryIdle(driver, T_CURTO)
                    Dim linhas As List(Of IWebElement) = ObterLinhas(driver)
                    ' An empty table ends the loop at once and leaves pagina at the page where it
                    ' was found.
                    If linhas.Count = 0 Then
                        Exit Do
                    End If
                    For Each linha As IWebElement In New List(Of IWebElement)(linhas)
                        Try
                            Dim registro As RegistroSolicitacao = ExtrairLinha(linha)
                            If registro Is Nothing OrElse String.IsNullOrWhiteSpace(registro.NumeroSolicitacao) Then
                                Continue For
                            End If
                            AtualizarSolicitacaoBanco(registro)
                            capturados += 1
                        Catch ex As Exception
                            erros += 1
                        End Try
                    Next
                    Log(String.Format("Pag {0}/{1} | Cap:{2} Err:{3}", pagina, totalPaginas, capturados, erros))
                    _cbStatus.Invoke(String.Format("Pag {0}/{1} — {2} capturados", pagina, totalPaginas, capturados))
                    ' Same stop rule as in RPASolicitaXML: last reported page, disabled next
                    ' button, or failed navigation.
                    If pagina >= totalPaginas OrElse BotaoNextDesabilitado(driver) OrElse Not NavegarParaPagina(driver, pagina + 1) Then
                        Exit Do
                    End If
                    pagina += 1
                Loop
                resultado.Sucesso = True
                resultado.TotalCapturados = capturados
                resultado.TotalErros = erros
                ' TotalPaginas receives the number of the last page reached, not the count
                ' reported by the portal; for example a run that stops on an empty first page
                ' reports 1.
                resultado.TotalPaginas = pagina
            End Using
        Catch ex As Exception
            resultado.MensagemErro = ex.Message
            Log(String.Format("[ERRO DRIVER] {0}", ex.Message))
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Returns Nothing only when no element matches; any other exception from FindElement reaches
    ''' the caller.
    ''' </summary>
    Private Shared Function EncontrarElemento(driver As IWebDriver, locator As By) As IWebElement
        Try
            Return driver.FindElement(locator)
        Catch ex As NoSuchElementException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the element only when it is both displayed and enabled; any exception, stale or
    ''' missing element included, becomes Nothing so the AteElemento wait keeps polling instead of
    ''' failing.
    ''' </summary>
    Private Shared Function ElementoClicavel(driver As IWebDriver, locator As By) As IWebElement
        Try
            Dim elemento As IWebElement = driver.FindElement(locator)
            If elemento IsNot Nothing AndAlso elemento.Displayed AndAlso elemento.Enabled Then
                Return elemento
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks only visibility and not Enabled, which is enough for the TipoPedido select that is
    ''' filled through SelectElement.
    ''' </summary>
    Private Shared Function ElementoVisivel(driver As IWebDriver, locator As By) As IWebElement
        Try
            Dim elemento As IWebElement = driver.FindElement(locator)
            If elemento IsNot Nothing AndAlso elemento.Displayed Then
                Return elemento
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

End Class
