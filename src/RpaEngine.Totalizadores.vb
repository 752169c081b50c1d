Imports System.Data.Common
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Chromium
Imports OpenQA.Selenium.Interactions
Imports OpenQA.Selenium.Support.UI

Partial Public Class RpaEngine

    Private Const T_LONGO As Integer = 10

    Private ReadOnly _cbBarra As Action(Of Integer)
    Private ReadOnly _cbStatus As Action(Of String)

    '' --------------------------------------------------------------------------
    ''  Lista as competências (Ano, Mês) do CNPJ em ESOCIAL_FolhaSituacao que
    ''  ainda precisam ser mapeadas (ou todas, quando AtualizarJaMapeados = True).
    '' --------------------------------------------------------------------------
    Private Function CarregarCompetenciasParaMapear() As List(Of Tuple(Of String, String))
        Dim resultado As New List(Of Tuple(Of String, String))
        Try
            Using _conn As New SqlConnection(ConnString)
                _conn.Open()
                ' Only rows whose Mes converts to an integer from 1 to 13 are returned, so month
                ' 13 is included and non-numeric months are skipped. Rows are ordered by the
                ' numeric value, which puts "10" after "9" rather than after "1".
                Using cmd As New SqlCommand("
SELECT LTRIM(RTRIM(Ano)) AS Ano, LTRIM(RTRIM(Mes)) AS Mes
  FROM ESOCIAL_FolhaSituacao
 WHERE CNPJ = @CNPJ
   AND TRY_CAST(Mes AS INT) BETWEEN 1 AND 13
   AND ( @Forcar = 1
         OR Situacao IS NULL
         OR LTRIM(RTRIM(Situacao)) = ''
         OR Situacao IN ('ADD','Situacao nao encontrada','Falha apos retries') )
 ORDER BY TRY_CAST(Ano AS INT), TRY_CAST(Mes AS INT)", _conn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    ' With @Forcar = 1 every row of the CNPJ is returned whatever its Situacao;
                    ' with 0 only blank, null or the three listed retry states come back.
                    cmd.Parameters.AddWithValue("@Forcar", If(AtualizarJaMapeados, 1, 0))
                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        While dr.Read()
                            resultado.Add(Tuple.Create(dr("Ano").ToString(), dr("Mes").ToString()))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' A database error is logged, not thrown. Rows read before the failure stay in the
            ' list, so the caller may get a partial or empty list.
            Log($"[BD] CarregarCompetenciasParaMapear: {ex.Message}")
        End Try
        Return resultado
    End Function

    ''  Replica a requisição GET ObterMeses?ano=NNNN do portal e lê os meses
    ''  (1-13) daquele ano direto da resposta HTML.
    ''  Read-only: não clica, não altera o combo.
    ''  Procura o marcador data-mes="N" e, como fallback, números entre aspas
    ''  aceitando apenas meses 1-13.
    Private Function ObterMesesHttp(http As HttpClient, ano As String) As List(Of String)
        Dim meses As New List(Of String)
        Try
            Dim url As String = "https://www.esocial.gov.br/portal/FolhaPagamento/GestaoFolha/ObterMeses?ano=" & ano
            ' This blocks the calling thread until the response arrives.
            Using resp As HttpResponseMessage = http.GetAsync(url).GetAwaiter().GetResult()

                ' Endpoint redirecionou para o login - ignora
                If UrlEhLogin(resp.RequestMessage?.RequestUri) Then Return meses
                ' A failed status gives the same empty list as a year with no months, so the
                ' caller cannot tell the two apart.
                If Not resp.IsSuccessStatusCode Then Return meses

                Dim html As String = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                ' Marcador data-mes=N, com ou sem aspas
                For Each m As Match In Regex.Matches(html, "data-mes\s*=\s*[""']?(\d{1,2})")
                    Dim v As String = m.Groups(1).Value
                    ' Repeated markers are dropped, keeping first-seen order. Values here are
                    ' taken as written, without the 1-13 check the fallback applies.
                    If Not meses.Contains(v) Then meses.Add(v)
                Next

                ' Fallback: números de 1 ou 2 dígitos entre aspas
                If meses.Count = 0 Then
                    ' This only runs when no data-mes marker was found. The raw text is stored, so
                    ' a quoted "07" is added as "07", not "7".
                    For Each m As Match In Regex.Matches(html, "[""'](\d{1,2})[""']")
                        Dim v As Integer = 0
                        If Integer.TryParse(m.Groups(1).Value, v) AndAlso v >= 1 AndAlso v <= 13 Then
                            Dim s As String = m.Groups(1).Value
                            If Not meses.Contains(s) Then meses.Add(s)
                        End If
                    Next
                End If
            End Using
        Catch
            ' Falha silenciosa nesse ano; o chamador segue para o próximo
        End Try
        ' Any exception also ends up here as an empty list.
        Return meses
    End Function

    ''  Extrai o texto do elemento marcado com data-situacao no HTML.
    Private Shared Function ExtrairSituacaoHtml(html As String) As String
        If String.IsNullOrEmpty(html) Then Return ""
        ' This matches the first tag whose class attribute contains data-situacao. Capture stops
        ' at the first closing tag, so text after a nested element is cut off.
        Dim m As Match = Regex.Match(
            html,
            "class\s*=\s*[""'][^""']*data-situacao[^""']*[""'][^>]*>(.*?)</",
            RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Return ""
        ' This strips inner tags, decodes entities and collapses whitespace. For example, "
        ' Fechada &amp;  enviada " becomes "Fechada & enviada".
        Return Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(m.Groups(1).Value, "<[^>]+>", " ")), "\s+", " ").Trim()
    End Function
    '' ================================================================================
    '' CAPTURA DE TOTALIZADORES (Contribuição Previdenciária)
    ''
    '' Tela "Folha de Pagamento > Totalizadores > Empregador > Contribuição
    ''   Previdenciária" do portal e-Social: salva o print da tela por
    ''   competência e grava o resumo da folha.
    '' ================================================================================
    Public Property PastaPrints As String       '' Pasta de gravação dos prints
    Public Property ForcarTotalizador As Boolean  ''informado por parâmetro
    Public Property FaseCaptura As String   ''ANTES/DEPOIS

    ''' <summary>
    ''' Comparison trims and ignores case, so " depois " also selects DEPOIS. Null, blank or any
    ''' other text falls back to ANTES.
    ''' </summary>
    Private ReadOnly Property FaseAtual As String
        Get
            '' Retorna "DEPOIS" apenas se pedido; qualquer outro valor vira "ANTES".
            If FaseCaptura IsNot Nothing AndAlso
               FaseCaptura.Trim().ToUpperInvariant() = "DEPOIS" Then
                Return "DEPOIS"
            End If
            Return "ANTES"
        End Get
    End Property

    Private ReadOnly Property ColunaDataFase As String
        Get
            ' Each phase writes to its own columns, so a DEPOIS run leaves the ANTES date and
            ' print untouched.
            If FaseAtual = "DEPOIS" Then Return "DataTotalizadorDepois"
            Return "DataTotalizador"
        End Get
    End Property
    Private ReadOnly Property ColunaPrintFase As String
        Get
            If FaseAtual = "DEPOIS" Then Return "PrintTotalizadorDepois"
            Return "PrintTotalizador"
        End Get
    End Property

    ''  Cria as colunas, a tabela e a view dos totalizadores no
    ''  banco (ESOCIAL_FolhaSituacao e ESOCIAL_FolhaResumo) quando faltarem.
    Public Sub GarantirEstruturaTotalizador()
        Try
            Using _conn As New SqlConnection(ConnString)
                _conn.Open()
                ' Every statement is guarded by COL_LENGTH or OBJECT_ID, so this batch can run on
                ' every start. Added NOT NULL columns take their defaults on existing rows:
                ' FlagImplementacao 0 and Fase 'ANTES'. In the view a missing phase counts as 0 in
                ' Diferenca; ANTES 100.00 with no DEPOIS row gives -100.00. MAX keeps only the
                ' largest value when a Grupo/Descricao repeats within a phase.
                Using cmd As New SqlCommand("
IF COL_LENGTH('ESOCIAL_FolhaSituacao','DataTotalizador') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD DataTotalizador DATETIME2 NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','PrintTotalizador') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD PrintTotalizador VARCHAR(400) NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','DataTotalizadorDepois') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD DataTotalizadorDepois DATETIME2 NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','PrintTotalizadorDepois') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD PrintTotalizadorDepois VARCHAR(400) NULL;
IF COL_LENGTH('ESOCIAL_FolhaSituacao','FlagImplementacao') IS NULL
    ALTER TABLE ESOCIAL_FolhaSituacao ADD FlagImplementacao BIT NOT NULL
        CONSTRAINT DF_FolhaSituacao_FlagImplementacao DEFAULT(0);
IF OBJECT_ID('ESOCIAL_FolhaResumo','U') IS NULL
BEGIN
    CREATE TABLE ESOCIAL_FolhaResumo (
        Id              INT IDENTITY(1,1) PRIMARY KEY,
        CNPJ            VARCHAR(14)  NOT NULL,
        Ano             INT          NOT NULL,
        Mes             INT          NOT NULL,
        Fase            VARCHAR(10)  NOT NULL DEFAULT 'ANTES',
        Grupo           VARCHAR(40)  NOT NULL,
        Descricao       VARCHAR(300) NOT NULL,
        ValorPrincipal  DECIMAL(18,2) NULL,
        ValorSecundario DECIMAL(18,2) NULL,
        DataCaptura     DATETIME2 NOT NULL DEFAULT SYSDATETIME()
    );
    CREATE INDEX IX_FolhaResumo_Comp
        ON ESOCIAL_FolhaResumo (CNPJ, Ano, Mes, Fase);
END
IF COL_LENGTH('ESOCIAL_FolhaResumo','Fase') IS NULL
    ALTER TABLE ESOCIAL_FolhaResumo ADD Fase VARCHAR(10) NOT NULL
        CONSTRAINT DF_FolhaResumo_Fase DEFAULT('ANTES');
IF OBJECT_ID('VW_FolhaResumo_Comparativo','V') IS NULL
    EXEC('CREATE VIEW VW_FolhaResumo_Comparativo AS
        SELECT CNPJ, Ano, Mes, Grupo, Descricao,
               MAX(CASE WHEN Fase = ''ANTES''  THEN ValorPrincipal  END) AS ValorAntes,
               MAX(CASE WHEN Fase = ''DEPOIS'' THEN ValorPrincipal  END) AS ValorDepois,
               ISNULL(MAX(CASE WHEN Fase = ''DEPOIS'' THEN ValorPrincipal END), 0)
             - ISNULL(MAX(CASE WHEN Fase = ''ANTES''  THEN ValorPrincipal END), 0)
                                                                        AS Diferenca,
               MAX(CASE WHEN Fase = ''ANTES''  THEN ValorSecundario END) AS ValorSecAntes,
               MAX(CASE WHEN Fase = ''DEPOIS'' THEN ValorSecundario END) AS ValorSecDepois
          FROM ESOCIAL_FolhaResumo
         GROUP BY CNPJ, Ano, Mes, Grupo, Descricao');", _conn)
                    cmd.CommandTimeout = 60
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Log("[OK] Estrutura de totalizadores verificada.")
        Catch ex As Exception
            ' Errors are only logged; callers go on as if the structure exists.
            Log($"[BD] GarantirEstruturaTotalizador: {ex.Message}")
        End Try
    End Sub

    ''  Retorno: RPAConsultaResultado para seguir o mesmo contrato das rotinas
    ''           principais (MensagemErro + TotalCapturados/TotalErros).
    Public Function RPACapturarTotalizadores() As RPAConsultaResultado
        Dim resultado As New RPAConsultaResultado()
        Dim capturados As Integer = 0
        Dim erros As Integer = 0
        ' This clears a cancel left over from an earlier run, so that cancel does not stop this
        ' one.
        _cancelado = False

        Try
            '' Pasta de prints separada por CNPJ.
            Dim basePrints As String = PastaPrints
            If String.IsNullOrWhiteSpace(basePrints) Then
                basePrints = Path.Combine(If(String.IsNullOrWhiteSpace(PastaDownload), "C:\Downloads\Esocial", PastaDownload), "Totalizadores")
            End If
            ' Only digits go into the folder name, so "12.345.678/0001-90" becomes
            ' "12345678000190". If there are no digits the raw value is used.
            Dim cnpjNum As String = New String(_cnpj.Where(AddressOf Char.IsDigit).ToArray())
            If String.IsNullOrWhiteSpace(cnpjNum) Then cnpjNum = _cnpj
            Dim pastaPrintsCnpj As String = Path.Combine(basePrints, cnpjNum)
            Directory.CreateDirectory(pastaPrintsCnpj)

            '' (1) — apenas as competências que a aplicação ainda não capturou.
            Dim comps As List(Of CompetenciaTotalizador) = CarregarCompetenciasTotalizador()
            ' An empty list counts as success with zero captured.
            If comps.Count = 0 Then
                Log("[INFO] Nenhuma competencia pendente no periodo de implementacao. " &
                    "Use DefinirPeriodoImplementacao (ou marque FlagImplementacao=1) para indicar o periodo dos prints.")
                resultado.Sucesso = True
                Return resultado
            End If
            Log($"[INFO] {comps.Count} competencia(s) para capturar totalizadores " &
                $"— fase: {FaseAtual}.")

            '' Navega para a tela de Totalizadores.
            Using driver As IWebDriver = New ChromeDriver(CriarOptions())
                ' Waits are done by explicit polling. A nonzero implicit wait would make every
                ' FindElements miss in the selector lists block for that long.
                driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
                driver.Manage().Timeouts().PageLoad = TimeSpan.FromSeconds(60)

                GarantirJanelaEsocial(driver)
                ExigirPerfilEmpresa(driver)

                If Not NavegarParaContribuicaoPrevidenciaria(driver) Then
                    resultado.MensagemErro = "Nao foi possivel abrir Folha de Pagamento > " &
                        "Totalizadores > Empregador > Contribuicao Previdenciaria."
                    ' This returns before Sucesso and the counters are set.
                    Return resultado
                End If

                Dim total As Integer = comps.Count
                Dim processados As Integer = 0
                '' (2)  (3)  (4) por competencia; (5) barra apos cada.
                For Each comp In comps
                    ' Cancel is checked only between periods; AguardarResultadoTotalizador also
                    ' checks it while waiting.
                    If _cancelado Then Exit For
                    processados += 1
                    '' 13o Salario: o campo "Período de Apuração" recebe o ano puro
                    ''   ("AAAA"); demais meses "MM/AAAA".
                    Dim is13 As Boolean = (comp.Mes = 13)
                    ' Mes 3 of 2023 gives "03/2023". Mes 13 gives "2023", with the label
                    ' "13/2023".
                    Dim mesAno As String = If(is13, comp.Ano.ToString(), $"{comp.Mes:00}/{comp.Ano}")
                    Dim rotulo As String = If(is13, $"13/{comp.Ano}", mesAno)
                    _cbStatus?.Invoke($"Totalizador {rotulo} ({processados}/{total})...")

                    Try
                        '' (2) Informa a competência no campo de pesquisa e executa.
                        If Not PesquisarPeriodoApuracao(driver, mesAno) Then
                            erros += 1
                            Log($"[ERRO] {rotulo}: campo/botao de pesquisa nao encontrado.")
                            ' Continue For skips the progress update at the end of the loop. The
                            ' bar catches up on the next period because processados was already
                            ' incremented.
                            Continue For
                        End If

                        '' (3) Aguarda o resumo carregar e salva o print. Em anos
                        ''   sem folha fechada o totalizador nao aparece na tela:
                        ''   gravamos o print do estado real (demonstracao sem
                        ''   informacao) mas NAO marcamos a competencia como
                        ''   capturada, para ser retentada numa proxima passagem.
                        Dim resumoCarregado As Boolean = AguardarResultadoTotalizador(driver)
                        Dim faseRotulo As String =
                            If(FaseAtual = "DEPOIS", "AposRetificacao", "Antes")
                        Dim nomePrint As String
                        If is13 Then
                            '' Um print por fase; o status identifica o estado.
                            nomePrint = $"{cnpjNum}_{comp.Ano}_13Salario_" &
                                $"ContribPrevidenciaria_{faseRotulo}.png"
                        Else
                            '' Um print por fase; o status identifica o estado.
                            nomePrint = $"{cnpjNum}_{comp.Ano}{comp.Mes:00}_" &
                                $"ContribPrevidenciaria_{faseRotulo}.png"
                        End If
                        Dim caminhoPrint As String = Path.Combine(pastaPrintsCnpj, nomePrint)
                        ' The print is saved before the result check so the empty screen is also
                        ' on record. The name depends only on period and phase, so a rerun
                        ' overwrites the earlier file.
                        SalvarPrint(driver, caminhoPrint)

                        ' The period counts as an error and is not marked, but its print file
                        ' stays.
                        If Not resumoCarregado Then
                            erros += 1
                            Log($"[AVISO] {rotulo}: sem resumo na tela (folha nao fechada?). " &
                                "Print salvo; competencia NAO marcada — sera retentada.")
                            Continue For
                        End If

                        '' (4) Extrai o resumo da folha e grava as linhas na tabela.
                        Dim qtLinhas As Integer = ExtrairEGravarResumo(driver, comp)
                        '' (5) Marca a competência como capturada no BD.
                        MarcarTotalizadorCapturado(comp, caminhoPrint)
                        capturados += 1
                        Log($"[OK] {rotulo}: {qtLinhas} item(ns) do resumo gravados | {nomePrint}")
                    Catch ex As Exception
                        erros += 1
                        Log($"[ERRO] {rotulo}: {ex.Message}")
                    End Try

                    '' (5) Atualiza a barra de progresso
                    _cbBarra?.Invoke(CInt(processados * 100L \ total))
                Next
            End Using

            ' Sucesso is True even if every period failed; TotalErros carries the failures.
            resultado.Sucesso = True
            resultado.TotalCapturados = capturados
            resultado.TotalErros = erros
        Catch ex As Exception
            resultado.Sucesso = False
            resultado.MensagemErro = ex.Message
            Log($"[ERRO TOTALIZADOR] {ex.Message}")
        End Try

        Return resultado
    End Function

    ''  Abre: Folha de Pagamento > Totalizadores > aba Empregador >
    ''   link "Contribuição Previdenciária".
    ''
    Private Function NavegarParaContribuicaoPrevidenciaria(driver As IWebDriver) As Boolean
        '' -- Tentativa rápida pelo href do link, quando já presente na página ---
        Try
            ' This is the quick path. Any exception, a javascript: href, or a missing field after
            ' loading falls through to the menu path.
            Dim direto As IWebElement = driver.FindElements(
                By.XPath("//a[contains(normalize-space(.),'Contribuição Previdenciária')]")).FirstOrDefault()
            If direto IsNot Nothing Then
                Dim href As String = direto.GetAttribute("href")
                If Not String.IsNullOrWhiteSpace(href) AndAlso Not href.ToLower().Contains("javascript") Then
                    driver.Navigate().GoToUrl(href)
                    AguardarPaginaCarregar(driver, T_LONGO)
                    AguardarJQueryIdle(driver, T_LONGO)
                    If CampoPeriodoApuracao(driver) IsNot Nothing Then Return True
                End If
            End If
        Catch : End Try

        '' --- Fallback pelo menu ------------------------
        Try
            Dim linkFolha As IWebElement = AteElemento(driver, T_LONGO, Function(d) ElementoClicavel(d, By.XPath("//a[contains(normalize-space(.),'Folha de Pagamento')]")))
            RolarAteElemento(driver, linkFolha)
            ' Each hover opens the next submenu; the 600 ms pauses give it time to appear before
            ' the next lookup.
            Call New Actions(driver).MoveToElement(linkFolha).Perform()
            Thread.Sleep(600)
            Dim linkTotalizadores As IWebElement = AteElemento(driver, T_CURTO, Function(d) ElementoClicavel(d, By.XPath("//a[contains(normalize-space(.),'Totalizadores')]")))
            Call New Actions(driver).MoveToElement(linkTotalizadores).Perform()
            Thread.Sleep(600)
            Dim linkEmpregador As IWebElement = AteElemento(driver, T_CURTO, Function(d) ElementoClicavel(d, By.XPath("//a[contains(normalize-space(.),'Empregador')]")))
            Call New Actions(driver).MoveToElement(linkEmpregador).Perform()
            Thread.Sleep(600)
            Dim linkContrib As IWebElement = AteElemento(driver, T_CURTO, Function(d) ElementoClicavel(d, By.XPath("//a[contains(normalize-space(.),'Contribuição Previdenciária')]")))
            ClicarComFallback(driver, linkContrib)
            AguardarPaginaCarregar(driver, T_LONGO)
            AguardarJQueryIdle(driver, T_LONGO)
            ' Success means only that the period field is now visible and enabled.
            Return CampoPeriodoApuracao(driver) IsNot Nothing
        Catch ex As Exception
            Log($"[ERRO] Navegacao totalizadores: {ex.Message}")
            Return False
        End Try
    End Function

    ''  Localiza o campo "Período de Apuração"; retorna o primeiro visível e habilitado.
    Private Function CampoPeriodoApuracao(driver As IWebDriver) As IWebElement
        ' Selectors are tried in this order, and the first displayed and enabled match wins.
        Dim seletores As By() = {
            By.XPath("//input[@placeholder='MM/AAAA ou AAAA']"),
            By.Id("PeriodoApuracao"),
            By.XPath("//label[contains(normalize-space(.),'Período de Apuração')]/following::input[1]")}
        For Each sel In seletores
            Try
                Dim el As IWebElement = driver.FindElements(sel).FirstOrDefault(
                    Function(e2) e2.Displayed AndAlso e2.Enabled)
                If el IsNot Nothing Then Return el
            Catch : End Try
        Next
        Return Nothing
    End Function

    ''  Digita o período no campo e clica no botão "Pesquisar".
    Private Function PesquisarPeriodoApuracao(driver As IWebDriver, periodo As String) As Boolean
        Dim campo As IWebElement = CampoPeriodoApuracao(driver)
        If campo Is Nothing Then Return False
        RolarAteElemento(driver, campo)
        LimparEDigitar(driver, campo, periodo)

        Dim botao As IWebElement = Nothing
        For Each sel In {
            By.XPath("//button[contains(normalize-space(.),'Pesquisar')]"),
            By.XPath("//input[@type='submit' and @value='Pesquisar']"),
            By.Id("botaoPesquisa")}
            Try
                botao = driver.FindElements(sel).FirstOrDefault(Function(e2) e2.Displayed AndAlso e2.Enabled)
                If botao IsNot Nothing Then Exit For
            Catch : End Try
        Next
        If botao Is Nothing Then Return False

        ' True means only that the search was clicked; whether a result appeared is checked by
        ' AguardarResultadoTotalizador.
        ClicarComFallback(driver, botao)
        AguardarPaginaCarregar(driver, T_LONGO)
        AguardarJQueryIdle(driver, T_LONGO)
        Return True
    End Function

    ''  Aguarda até 10 s o resumo do totalizador aparecer.
    ''  Em anos sem folha fechada o cabeçalho "RazaoSocial" não aparece e o
    ''  totalizador não é disponibilizado; nesse caso retorna False
    ''  (o print é salvo mesmo assim pelo chamador).
    Private Function AguardarResultadoTotalizador(driver As IWebDriver) As Boolean
        ' The deadline is 10 s of local clock time, polled every 400 ms.
        Dim fim As Date = Date.Now.AddSeconds(10)
        While Date.Now < fim
            ' A cancel returns False, so the caller logs the period as an error after saving its
            ' print.
            If _cancelado Then Return False
            Try
                '' 1) cabeçalho "Razão Social" da demonstração carregou?
                If driver.FindElements(By.Id("RazaoSocial")).Any(Function(e) e.Displayed) Then
                    Return True
                End If
                '' 2) OU o título "Resumo da Folha de Pagamento" está exibido?
                If driver.FindElements(
                        By.XPath("//h2[contains(normalize-space(.),'Resumo da Folha de Pagamento')]")
                    ).Any(Function(e) e.Displayed) Then
                    Return True
                End If
            Catch : End Try
            Thread.Sleep(400)
        End While
        Return False
    End Function

    ''  Salva o print da tela no caminho informado.
    Private Sub SalvarPrint(driver As IWebDriver, caminho As String)
        '' Rola ao topo para a captura começar pela tabela.
        Try
            ' Scrolling to the top first makes the capture start at the table.
            DirectCast(driver, IJavaScriptExecutor).ExecuteScript("window.scrollTo(0,0);")
            Thread.Sleep(POLL_MS)
        Catch : End Try

        '' --- (A) Print full-page via CDP (Chrome): página inteira ---
        Try
            Dim cdpDriver = TryCast(driver, ChromeDriver)
            If cdpDriver IsNot Nothing Then
                ' captureBeyondViewport makes Chrome render the whole page, not just the visible
                ' area.
                Dim capPage As New Dictionary(Of String, Object) From {
                    {"format", "png"},
                    {"captureBeyondViewport", True},
                    {"fromSurface", True}}
                Dim cdpRes As Object = cdpDriver.ExecuteCdpCommand("Page.captureScreenshot", capPage)
                Dim resDict As Dictionary(Of String, Object) =
                    TryCast(cdpRes, Dictionary(Of String, Object))
                ' A result with no data falls through to the viewport capture without a log entry.
                If resDict IsNot Nothing AndAlso resDict.ContainsKey("data") Then
                    Dim b64 As String = Convert.ToString(resDict("data"))
                    If Not String.IsNullOrEmpty(b64) Then
                        File.WriteAllBytes(caminho, Convert.FromBase64String(b64))
                        ' Returning here skips the viewport fallback.
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            Log($"[AVISO] Print full-page (CDP) falhou, usando viewport: {ex.Message}")
        End Try

        '' --- (B) Fallback: screenshot só do viewport ---
        Try
            ' This captures only the visible area. A failure is logged and thrown, so the
            ' caller does not mark the period with a missing print.
            Dim shot As Screenshot = DirectCast(driver, ITakesScreenshot).GetScreenshot()
            shot.SaveAsFile(caminho)
        Catch ex As Exception
            Log($"[AVISO] Falha ao salvar print: {ex.Message}")
            Throw
        End Try
    End Sub

End Class
