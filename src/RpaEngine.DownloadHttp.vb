' Downloads the portal's request files for one CNPJ using the session of a logged-in Selenium
' browser. CapturarSessao copies the browser's cookies and user agent into shared fields, and
' CriarHandlerHttp and AplicarCabecalhos turn those fields into HttpClient requests, so
' CapturarSessao must run first. ValidarSessaoHttp uses the same handler and headers to check that
' the session is still logged in. Pending requests come from the database through
' CarregarPedidosPendentes, as whole months or their partitions, and GravarSucessoDownload or
' GravarErroDownload write each outcome back to the table that ParticaoId selects. ConteudoEhHtml
' and ClassificarRespostaHtml classify content the portal returns, and BaixarPeloNavegador has the
' browser itself fetch a file into a folder.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Chromium

Partial Public Class RpaEngine

    ' ===========================================================
    ' ========================= DOWNLOAD ========================
    ' ===========================================================

    ' URL canonica de download de uma solicitacao do portal. E navegada
    ' pelo proprio navegador, com a sessao autenticada (cookies + SSO).
    Private Const URL_DOWNLOAD_PEDIDO As String =
        "https://www.esocial.gov.br/portal/Download/Pedido/Download?idPedido={0}"

    ' Pagina de referencia (Referer esperado pelo servidor antes do download).
    Private Const URL_REFERER_PORTAL As String =
        "https://www.esocial.gov.br/portal/download/Pedido/Consulta"

    ' Cookies extraidos do navegador logado.
    Private _cookieJar As CookieContainer

    ''' <summary>
    ''' The CNPJ this engine works for; it filters the pending-request query and starts every
    ''' downloaded file name.
    ''' </summary>
    Private ReadOnly _cnpj As String


    Private Function CapturarSessao(driver As IWebDriver) As Boolean
        Dim jar As New CookieContainer()
        Dim totalCookies = 0

        Try
            ' The CDP route is taken only for a ChromeDriver; Network.getAllCookies returns
            ' cookies for every domain, including the SSO ones that the current page's cookie API
            ' does not expose.
            Dim chrome = TryCast(driver, ChromeDriver)
            If chrome IsNot Nothing Then
                Dim resp = TryCast(chrome.ExecuteCdpCommand("Network.getAllCookies",
                                                            New Dictionary(Of String, Object)()),
                                   IDictionary(Of String, Object))

                If resp IsNot Nothing AndAlso resp.ContainsKey("cookies") Then
                    Dim itens = TryCast(resp("cookies"), IEnumerable)

                    If itens IsNot Nothing Then
                        For Each item In itens

                            Dim cookieData = TryCast(item, IDictionary(Of String, Object))

                            If cookieData IsNot Nothing Then

                                ' The domain comes back as text, and the filter below matches the
                                ' two gov.br hosts anywhere in it, so ".sso.acesso.gov.br" passes.
                                Dim dominio = ValorCdp(cookieData, "domain")

                                ' Filtro de seguranca: apenas cookies dos dominios gov.br
                                If dominio.IndexOf("esocial.gov.br", StringComparison.OrdinalIgnoreCase) >= 0 _
                                   OrElse dominio.IndexOf("acesso.gov.br", StringComparison.OrdinalIgnoreCase) >= 0 Then

                                    Dim nome = ValorCdp(cookieData, "name")

                                    ' A cookie without a name cannot be built, so it is skipped
                                    ' rather than counted.
                                    If nome.Length = 0 Then
                                        Continue For
                                    End If

                                    If AdicionarCookie(jar,
                                                               nome,
                                                               ValorCdp(cookieData, "value"),
                                                               dominio,
                                                               ValorCdp(cookieData, "path")) Then

                                        totalCookies += 1
                                    End If

                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' A CDP failure is only logged; the count stays where it was and the fallback below
            ' decides.
            Log($"[CDP] Network.getAllCookies indisponivel ({ex.Message}) — usando fallback.")
        End Try

        ' The fallback runs only when the CDP route added nothing; it reads the driver's cookies
        ' for the current page without the gov.br filter, defaulting a missing domain and path.
        If totalCookies = 0 Then
            Try
                For Each cookie In driver.Manage().Cookies.AllCookies
                    If AdicionarCookie(jar,
                                       cookie.Name,
                                       cookie.Value,
                                       If(cookie.Domain, "www.esocial.gov.br"),
                                       If(cookie.Path, "/")) Then

                        totalCookies += 1
                    End If
                Next
            Catch
            End Try
        End If

        ' With no cookies, the jar and the header are both cleared so later HTTP requests carry no
        ' earlier session, and the caller gets False.
        If totalCookies = 0 Then
            _cookieJar = Nothing
            _cookieHeader = ""
            Return False
        End If

        _cookieJar = jar

        Try
            ' This is the header string as it would be sent to the consultation page; it is the
            ' Cookie value used when no jar is installed in the handler.
            _cookieHeader = jar.GetCookieHeader(New Uri(URL_REFERER_PORTAL))
        Catch
            _cookieHeader = ""
        End Try

        Try
            ' The browser's user agent is copied so HTTP requests look like the same browser; on
            ' failure it is empty and AplicarCabecalhos uses a fixed default.
            _userAgent = Convert.ToString(
            CType(driver, IJavaScriptExecutor).ExecuteScript("return navigator.userAgent;")
        )
        Catch
            _userAgent = ""
        End Try

        Log($"[OK] Sessao capturada ({totalCookies} cookie(s) gov.br no cookie-jar).")

        Return True
    End Function

    ''' <summary>
    ''' Adds one normalised cookie to the jar and returns False instead of throwing when
    ''' System.Net.Cookie or the jar rejects it, so callers count only cookies that were really
    ''' added.
    ''' </summary>
    Private Shared Function AdicionarCookie(jar As CookieContainer,
                                            nome As String,
                                            valor As String,
                                            dominio As String,
                                            caminho As String) As Boolean
        Try
            Dim dom = (If(dominio, "")).Trim()

            ' A leading dot is removed, so ".esocial.gov.br" is stored as "esocial.gov.br"; an
            ' empty domain falls back to the portal host.
            If dom.StartsWith(".") Then
                dom = dom.Substring(1)
            End If

            If dom.Length = 0 Then
                dom = "www.esocial.gov.br"
            End If

            Dim path = (If(caminho, "")).Trim()

            If path.Length = 0 Then
                path = "/"
            End If

            Dim v = If(valor, "")

            ' System.Net.Cookie rejects an unquoted value containing a comma or semicolon, so such
            ' a value is wrapped in quotes unless it is already quoted at both ends: a,b becomes
            ' "a,b", and "a,b" stays as it is.
            If v.IndexOfAny(New Char() {","c, ";"c}) >= 0 AndAlso
               (Not v.StartsWith("""") OrElse Not v.EndsWith("""")) Then

                v = """" & v & """"
            End If

            jar.Add(New System.Net.Cookie(nome, v, path, dom))

            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads one CDP field as text; a missing key, a null value or a conversion error all give an
    ''' empty string, which callers treat as absent.
    ''' </summary>
    Private Shared Function ValorCdp(dic As IDictionary(Of String, Object),
                                 chave As String) As String
        Try
            If dic.ContainsKey(chave) AndAlso dic(chave) IsNot Nothing Then
                Return Convert.ToString(dic(chave))
            End If
        Catch
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Logs where the browser is and whether the request search screen is present; it only writes
    ''' to the log and swallows every error, so it can run on any failure path.
    ''' </summary>
    Private Sub DiagnosticarSessao(driver As IWebDriver)
        Try
            Log($"[DIAG] URL do navegador: {driver.Url}")
            Log($"[DIAG] Titulo da pagina: {driver.Title}")

            Dim temBusca = 0
            Try
                ' FindElements returns an empty list instead of throwing when the element is
                ' absent, so a count of zero means the search screen did not load.
                temBusca = driver.FindElements(By.Id("TipoConsulta")).Count
            Catch
            End Try

            Log("[DIAG] Tela de consulta de pedidos: " &
                $"{If(temBusca > 0, "carregada", "NAO carregada")}.")
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Each call builds a new handler; with a captured jar, the handler sends its cookies and
    ''' stores any cookies set by responses back into the same shared jar, so later requests see
    ''' refreshed session cookies.
    ''' </summary>
    Private Function CriarHandlerHttp() As HttpClientHandler
        Dim handler As New HttpClientHandler() With {
            .AllowAutoRedirect = True,
            .MaxAutomaticRedirections = 8,
            .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
        }

        If _cookieJar IsNot Nothing Then
            handler.UseCookies = True
            handler.CookieContainer = _cookieJar
        Else
            ' Without a jar, cookie handling is turned off so that the handler sends the manual
            ' Cookie header from AplicarCabecalhos as written instead of ignoring it.
            handler.UseCookies = False
        End If

        Return handler
    End Function

    ''' <summary>
    ''' Sets the default headers on a client built over CriarHandlerHttp; TryAddWithoutValidation
    ''' keeps browser-style values from being rejected by header parsing.
    ''' </summary>
    Private Sub AplicarCabecalhos(http As HttpClient)
        With http.DefaultRequestHeaders
            ' A manual Cookie header is added only when no jar is installed, so the two cookie
            ' sources are never combined.
            If _cookieJar Is Nothing AndAlso _cookieHeader.Length > 0 Then
                .TryAddWithoutValidation("Cookie", _cookieHeader)
            End If

            .TryAddWithoutValidation("User-Agent",
                                 If(String.IsNullOrEmpty(_userAgent),
                                    "Mozilla/5.0 (Windows NT 10.0; Win64; x64)",
                                    _userAgent))

            ' The server expects this Referer before it serves a download.
            .TryAddWithoutValidation("Referer", URL_REFERER_PORTAL)
            .TryAddWithoutValidation(
            "Accept",
            "text/html,application/xhtml+xml,application/xml;q=0.9," &
            "application/zip,application/octet-stream,*/*;q=0.8"
        )

            .TryAddWithoutValidation("Accept-Language", "pt-BR,pt;q=0.9,en;q=0.8")
            .TryAddWithoutValidation("Upgrade-Insecure-Requests", "1")
        End With
    End Sub


    ''' <summary>
    ''' Decides by lowercase substring tests whether a final URL is a login, certificate or
    ''' profile-selection page, or the bare portal root. For example, a redirect to the portal root
    ''' with a trailing "/" matches "gov.br/". A null URI counts as not login.
    ''' </summary>
    Private Shared Function UrlEhLogin(uri As Uri) As Boolean
        If uri Is Nothing Then Return False

        Dim u = uri.ToString().ToLowerInvariant()

        Return (u.Contains("sso.acesso.gov.br") OrElse
            u.Contains("/login") OrElse
            u.Contains("certificado") OrElse
            u.Contains("autentica") OrElse
            u.Contains("selecionar-perfil") OrElse
            u.Contains("/portal/index") OrElse
            u.EndsWith("gov.br/") OrElse
            u.EndsWith("esocial.gov.br"))
    End Function

    ''' <summary>
    ''' Checks the captured session by fetching the consultation page with the same handler and
    ''' headers that downloads use. It tests a redirect to login first, then the HTTP status, then
    ''' the page markers. Each failure, including exceptions and the 45 second timeout, returns
    ''' False with a log line.
    ''' </summary>
    Private Function ValidarSessaoHttp() As Boolean
        Try
            Using http As New HttpClient(CriarHandlerHttp())
                http.Timeout = TimeSpan.FromSeconds(45)

                AplicarCabecalhos(http)

                ' The request runs synchronously by blocking on the task, so this method holds the
                ' calling thread for the whole request.
                Using resp = http.GetAsync(URL_REFERER_PORTAL).GetAwaiter().GetResult()
                    Dim statusCode = CInt(resp.StatusCode)
                    ' After automatic redirects, the request message holds the last URI that was
                    ' followed, which is how a silent redirect to SSO is detected.
                    Dim uriResposta = UriFinal(resp)

                    If UrlEhLogin(uriResposta) Then
                        Log($"[DIAG] Validacao: redirecionado para login ({uriResposta}).")
                        Return False
                    End If

                    If Not resp.IsSuccessStatusCode Then
                        Log($"[DIAG] Validacao: HTTP {statusCode} {resp.ReasonPhrase}")
                        Return False
                    End If

                    Dim corpo = resp.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    ' A successful status is trusted only when the body contains a marker of the
                    ' consultation screen; an anonymous page that still returns 200 gives False.
                    If corpo.IndexOf("TipoConsulta", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   corpo.IndexOf("menuDownload", StringComparison.OrdinalIgnoreCase) >= 0 Then

                        Return True
                    End If

                    Log("[DIAG] Validacao: a consulta de pedidos nao veio autenticada.")
                    Return False
                End Using
            End Using
        Catch ex As Exception
            Log($"[DIAG] Validacao da sessao HTTP: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the URI of the request that produced the response, or Nothing if there is none;
    ''' UrlEhLogin treats Nothing as not login, so validation goes on to the status check.
    ''' </summary>
    Private Shared Function UriFinal(resp As HttpResponseMessage) As Uri
        Try
            If resp.RequestMessage IsNot Nothing Then
                Return resp.RequestMessage.RequestUri
            End If
        Catch
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Sorts an HTML body returned in place of a file into one of three outcomes by lowercase
    ''' substring tests, setting Status and Erro, and also PodeReciclar for two of them.
    ''' </summary>
    Private Sub ClassificarRespostaHtml(pedido As PedidoDownload, corpo As String)
        Dim c = (If(corpo, "")).ToLowerInvariant()

        Dim pareceExpirado = c.Contains("indispon") OrElse
                             c.Contains("expirad") OrElse
                             c.Contains("nao encontrado") OrElse
                             c.Contains("não encontrado") OrElse
                             c.Contains("nao esta disponivel") OrElse
                             c.Contains("não está disponível") OrElse
                             c.Contains("fora do prazo") OrElse
                             c.Contains("ja foi excluido") OrElse
                             c.Contains("já foi excluído")

        Dim pareceLogin = c.Contains("certificado") OrElse
                          c.Contains("gov.br/login") OrElse
                          c.Contains("sessao expirada") OrElse
                          c.Contains("sessão expirada") OrElse
                          c.Contains("nao autorizado") OrElse
                          c.Contains("não autorizado") OrElse
                          c.Contains("acesso negado") OrElse
                          c.Contains("selecione o perfil") OrElse
                          c.Contains("perfilacesso") OrElse
                          c.Contains("procuradorcnpj")

        ' Login signs take priority. A page saying "sessão expirada" also contains "expirad", but
        ' it lands in the SessaoExpirada branch, which sets _sessaoInvalida, instead of being
        ' marked recyclable.
        If pareceExpirado AndAlso Not pareceLogin Then
            pedido.Status = StatusPedido.Indisponivel
            pedido.Erro = "Pedido indisponivel/expirado no portal."
            pedido.PodeReciclar = True
        ElseIf pareceLogin Then
            pedido.Status = StatusPedido.SessaoExpirada
            pedido.Erro = "Portal devolveu a tela de login/perfil — " &
                      "sessao nao autenticada para este CNPJ."
            _sessaoInvalida = True
        Else
            ' HTML that matches neither list is still Indisponivel but is not recyclable, so the
            ' request keeps its number.
            pedido.Status = StatusPedido.Indisponivel
            pedido.Erro = "Portal devolveu HTML em vez do arquivo."
            pedido.PodeReciclar = False
        End If
    End Sub

    ''' <summary>
    ''' Reads at most maxBytes from the start of a file and decodes them as UTF-8; empty or missing
    ''' files and read errors give "". A multi-byte character cut at the limit decodes as a
    ''' replacement character, which does not affect prefix checks.
    ''' </summary>
    Private Shared Function LerTextoInicio(caminho As String, maxBytes As Integer) As String
        Try
            Using fs As New IO.FileStream(caminho, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                Dim n = CInt(Math.Min(CLng(maxBytes), fs.Length))

                If n <= 0 Then
                    Return ""
                End If

                Dim buf(n - 1) As Byte

                Dim leu = fs.Read(buf, 0, n)

                Return Text.Encoding.UTF8.GetString(buf, 0, leu)
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Tells whether a saved file is an HTML page rather than the expected archive by looking at
    ''' its first 400 bytes after leading whitespace. An empty or unreadable file counts as HTML, so
    ''' callers see it the same way as an error page.
    ''' </summary>
    Private Shared Function ConteudoEhHtml(caminho As String) As Boolean
        Dim ini = LerTextoInicio(caminho, 400).TrimStart().ToLowerInvariant()

        If ini.Length = 0 Then
            Return True
        End If

        Return ini.StartsWith("<!doctype") OrElse
           ini.StartsWith("<html") OrElse
           ini.StartsWith("<?xml version=""1.0"" encoding=""utf-8""?><!doctype") OrElse
           ini.Contains("<html")
    End Function

    ''' <summary>
    ''' Builds the local name from the CNPJ, the two-digit month, the year and the request number,
    ''' so Mes 3 gives "_03_". Only the extension comes from Content-Disposition, with filename*
    ''' preferred: a server name "folha.xml" gives ".xml", while no header or no extension keeps
    ''' ".zip".
    ''' </summary>
    Private Function NomeArquivoResposta(resp As HttpResponseMessage,
                                     pedido As PedidoDownload) As String
        Dim ext = ".zip"
        Try
            Dim disposicao = resp.Content.Headers.ContentDisposition
            Dim nomeHeader As String

            If disposicao Is Nothing Then
                nomeHeader = ""
            Else
                nomeHeader = If(disposicao.FileNameStar, disposicao.FileName)
            End If

            If Not String.IsNullOrWhiteSpace(nomeHeader) Then
                nomeHeader = nomeHeader.Trim(""""c).Trim()

                Dim e = IO.Path.GetExtension(nomeHeader)

                If Not String.IsNullOrWhiteSpace(e) Then
                    ext = e
                End If
            End If
        Catch
        End Try

        Dim nome = $"{_cnpj}_{pedido.Mes:00}_{pedido.Ano}_{pedido.NumSolicitacao}{ext}"

        ' Any character illegal in file names, whether it comes from the CNPJ, the request number
        ' or the header extension, becomes "_".
        For Each inv In IO.Path.GetInvalidFileNameChars()
            nome = nome.Replace(inv, "_"c)
        Next

        Return nome
    End Function

    ''' <summary>
    ''' In this fallback the browser navigates to the download URL with its own session, and the
    ''' file is expected to appear in pasta, so pasta has to be the browser's download folder.
    ''' </summary>
    Private Function BaixarPeloNavegador(driver As IWebDriver,
                                     pedido As PedidoDownload,
                                     pasta As String) As Boolean
        Dim url = String.Format(URL_DOWNLOAD_PEDIDO, pedido.NumSolicitacao)

        Try
            ' Existing files are snapshotted so that AguardarNovoArquivo can tell a file produced
            ' by this navigation from earlier ones.
            Dim antes As New HashSet(Of String)(IO.Directory.GetFiles(pasta))

            driver.Navigate().GoToUrl(url)

            ' A short pause gives the browser time to start the download before the wait begins.
            Thread.Sleep(1200)

            Dim arquivo = AguardarNovoArquivo(pasta, antes, TimeSpan.FromSeconds(90))

            Try
                ' The browser returns to the consultation page whether or not a file appeared, so
                ' the next request starts from the same screen; failures here are ignored.
                driver.Navigate().GoToUrl(URL_REFERER_PORTAL)
                AguardarPaginaCarregar(driver, T_CURTO)
            Catch
            End Try

            ' When no new file appears within 90 seconds, the portal is taken to no longer offer
            ' the request, and the request is marked recyclable.
            If String.IsNullOrEmpty(arquivo) Then
                pedido.Status = StatusPedido.Indisponivel
                pedido.Erro = "Nem o navegador produziu arquivo — pedido indisponivel no portal."
                pedido.PodeReciclar = True
                Return False
            End If

            Dim tamanho = New IO.FileInfo(arquivo).Length

            ' GravarSucessoDownload logs database errors instead of throwing, so Status becomes
            ' Sucesso even when the row update failed.
            GravarSucessoDownload(pedido, arquivo, tamanho)

            pedido.Status = StatusPedido.Sucesso

            ' The size is shown in whole KB by integer division, so 1536 bytes shows as 1 KB.
            Log($"[OK-NAV] {pedido.NumSolicitacao} ({pedido.Competencia()}) -> " &
            $"{IO.Path.GetFileName(arquivo)} ({tamanho \ 1024} KB)")

            Return True

        Catch ex As Exception
            ' Any exception, navigation failures included, is recorded as a network error, and
            ' GravarErroDownload never recycles this status.
            pedido.Status = StatusPedido.ErroRede
            pedido.Erro = $"Fallback navegador: {ex.Message}"

            Return False
        End Try
    End Function

    Private Const POLL_MS As Integer = 300

    ''' <summary>
    ''' Returns the first visible, non-empty message, trying the selectors from specific validation
    ''' and error classes down to generic alerts, and a fixed placeholder text when none match. An
    ''' error on one selector, such as an element going stale, moves on to the next selector.
    ''' </summary>
    Public Function LerMensagemPortal(driver As IWebDriver) As String
        Dim seletores As String() = {
            ".validation-summary-errors",
            ".field-validation-error",
            ".alert-danger",
            ".alert-warning",
            ".mensagem-erro",
            "#msgErro",
            ".alert",
            "[role='alert']"
        }

        For Each seletor In seletores
            Try
                For Each el In driver.FindElements(By.CssSelector(seletor))

                    If Not el.Displayed Then
                        Continue For
                    End If

                    Dim txt = el.Text.Trim()

                    If txt.Length = 0 Then
                        Continue For
                    End If

                    txt = txt.Replace(vbCrLf, " ") _
                         .Replace(vbLf, " ") _
                         .Replace(vbCr, " ")

                    ' The text is limited to 300 characters after line breaks are
                    ' flattened into spaces.
                    If txt.Length > 300 Then
                        txt = txt.Substring(0, 300)
                    End If

                    Return txt
                Next
            Catch
            End Try
        Next

        Return "sem mensagem visivel no portal"
    End Function

    ''' <summary>
    ''' Loads this CNPJ's requests that still need downloading: one row per whole month that has no
    ''' partitions, plus one row per partition, so a partitioned month is fetched only through its
    ''' parts. Whole months come back with ParticaoId 0; partitions carry their own Id in ParticaoId
    ''' and the parent's Id in Id.
    ''' </summary>
    Private Function CarregarPedidosPendentes() As List(Of PedidoDownload)
        Dim lista As New List(Of PedidoDownload)()

        ' Only these two fixed strings are interpolated into the SQL; ForcarRedownload lifts the
        ' not-yet-downloaded filter, so rows that were already downloaded come back again.
        Dim whereExtra = If(ForcarRedownload, "1=1", "t.DataDownload IS NULL")

        ' TRY_CAST turns non-numeric year or month text into NULL, and blank request numbers are
        ' excluded; rows are ordered by year, month and partition, and SQL Server sorts NULL years
        ' or months first.
        Dim sql = $"
SELECT Id, ParticaoId, NumSol, AnoI, MesI FROM (
    -- Competencias inteiras (sem particionamento proprio na fila:
    -- meses particionados baixam pelas particoes)
    SELECT f.Id,
           0 AS ParticaoId,
           LTRIM(RTRIM(f.NumSolicitacao)) AS NumSol,
           TRY_CAST(f.Ano AS INT)                          AS AnoI,
           TRY_CAST(NULLIF(LTRIM(RTRIM(f.Mes)),'') AS INT) AS MesI,
           f.DataDownload
      FROM ESOCIAL_FolhaSituacao f
     WHERE f.CNPJ = @CNPJ
       AND NULLIF(LTRIM(RTRIM(f.NumSolicitacao)),'') IS NOT NULL
       AND NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaParticao px
                        WHERE px.FolhaSituacaoId = f.Id)
    UNION ALL
    -- Particoes (cada uma com seu proprio numero e baixa)
    SELECT p.FolhaSituacaoId AS Id,
           p.Id AS ParticaoId,
           LTRIM(RTRIM(p.NumSolicitacao)) AS NumSol,
           TRY_CAST(p.Ano AS INT)                          AS AnoI,
           TRY_CAST(NULLIF(LTRIM(RTRIM(p.Mes)),'') AS INT) AS MesI,
           p.DataDownload
      FROM ESOCIAL_FolhaParticao p
     WHERE p.CNPJ = @CNPJ
       AND NULLIF(LTRIM(RTRIM(p.NumSolicitacao)),'') IS NOT NULL
) t
 WHERE {whereExtra}
 ORDER BY AnoI, MesI, ParticaoId"

        Using cn As New SqlConnection(ConnString)
            cn.Open()

            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.AddWithValue("@CNPJ", _cnpj)

                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        Dim p As New PedidoDownload() With {
                            .Id = Convert.ToInt32(dr("Id")),
                            .ParticaoId = Convert.ToInt32(dr("ParticaoId")),
                            .NumSolicitacao = Convert.ToString(dr("NumSol"))
                        }

                        ' A NULL year or month leaves the property at its default instead of
                        ' failing the conversion.
                        If Not IsDBNull(dr("AnoI")) Then
                            p.Ano = Convert.ToInt32(dr("AnoI"))
                        End If

                        If Not IsDBNull(dr("MesI")) Then
                            p.Mes = Convert.ToInt32(dr("MesI"))
                        End If

                        lista.Add(p)
                    End While
                End Using
            End Using
        End Using

        Return lista
    End Function

    ''' <summary>
    ''' Records a successful file: the path and size go to the partition row when ParticaoId is
    ''' positive and to the month row otherwise, and ErroDownload is cleared. Database failures are
    ''' logged, not thrown.
    ''' </summary>
    Private Sub GravarSucessoDownload(pedido As PedidoDownload,
                                  caminhoArquivo As String,
                                  tamanho As Long)
        ' This runs before the row update and receives only the request number.
        AtualizaDownload(pedido.NumSolicitacao)
        Dim sql As String
        Dim alvoId As Integer

        If pedido.ParticaoId > 0 Then
            sql = "
UPDATE ESOCIAL_FolhaParticao
   SET ArquivoDownload = @Arq,
       TamanhoDownload = @Tam,
       ErroDownload    = NULL
 WHERE Id = @Id"
            alvoId = pedido.ParticaoId
        Else
            sql = "
UPDATE ESOCIAL_FolhaSituacao
   SET ArquivoDownload = @Arq,
       TamanhoDownload = @Tam,
       ErroDownload    = NULL
 WHERE Id = @Id"
            alvoId = pedido.Id
        End If

        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@Arq", caminhoArquivo)
                    cmd.Parameters.AddWithValue("@Tam", tamanho)
                    cmd.Parameters.AddWithValue("@Id", alvoId)

                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            Log($"[BD] GravarSucessoDownload {pedido.NumSolicitacao}: {ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' Records a failed attempt by writing the error, cut to 500 characters in SQL, and adding one
    ''' to TentativasDownload, with NULL counted as 0. It returns True only when the request was
    ''' recycled and the updates succeeded.
    ''' </summary>
    Private Function GravarErroDownload(pedido As PedidoDownload) As Boolean
        ' Recycling needs the global setting, the request's own PodeReciclar flag and Indisponivel
        ' status together, so a SessaoExpirada or ErroRede result never recycles.
        Dim reciclar = ReciclarPedidosExpirados AndAlso
                   pedido.PodeReciclar AndAlso
                   pedido.Status = StatusPedido.Indisponivel

        ' The table name is always one of two literals, so interpolating it takes no outside
        ' input.
        Dim tabela = If(pedido.ParticaoId > 0,
                    "ESOCIAL_FolhaParticao",
                    "ESOCIAL_FolhaSituacao")

        Dim alvoId = If(pedido.ParticaoId > 0, pedido.ParticaoId, pedido.Id)

        Dim sql = $"
UPDATE {tabela}
   SET ErroDownload       = LEFT(@Erro,500),
       TentativasDownload = ISNULL(TentativasDownload,0) + 1
 WHERE Id = @Id"

        ' Recycling also clears NumSolicitacao and DataSolicitacao; with a blank number, the row
        ' drops out of CarregarPedidosPendentes until a new request number is stored.
        If reciclar Then
            sql = $"
UPDATE {tabela}
   SET ErroDownload       = LEFT(@Erro,500),
       TentativasDownload = ISNULL(TentativasDownload,0) + 1,
       NumSolicitacao     = NULL,
       DataSolicitacao    = NULL
 WHERE Id = @Id"
        End If

        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()

                Using cmd As New SqlCommand(sql, cn)
                    cmd.Parameters.AddWithValue("@Erro", If(pedido.Erro, ""))
                    cmd.Parameters.AddWithValue("@Id", alvoId)
                    cmd.ExecuteNonQuery()
                End Using

                ' For a partition, the parent month's DataSolicitacao is cleared as well, on the
                ' same connection after the partition update; if this step fails, the error is
                ' logged and False is returned, even though the partition row has already changed.
                If reciclar AndAlso pedido.ParticaoId > 0 Then
                    ' Limpa tambem a solicitacao da folha-pai.
                    Using cmd2 As New SqlCommand("
UPDATE ESOCIAL_FolhaSituacao SET DataSolicitacao = NULL
 WHERE Id = @FolhaId", cn)
                        cmd2.Parameters.AddWithValue("@FolhaId", pedido.Id)
                        cmd2.ExecuteNonQuery()
                    End Using
                End If
            End Using
        Catch ex As Exception
            Log($"[BD] GravarErroDownload {pedido.NumSolicitacao}: {ex.Message}")
            Return False
        End Try

        Return reciclar
    End Function


End Class
