' Drives a logged-in Selenium browser on the e-CAC PER/DCOMP listing. It maps every grid row into
' RegistroPERDCOMP records, downloads each record's receipt PDF and writes a CSV summary.
' ProcessarTodoGrid is the entry point: it checks its inputs, compares the active e-CAC profile
' with the requested CNPJ, chooses an output subfolder, finds the frame that holds the grid, then
' pages through it collecting records before any download starts. Downloads are fetch calls run
' inside the page, so they share the session cookies. They go in batches with bounded concurrency
' and return base64 data URLs that are decoded and written to disk. Driver, output folder, frame
' path, record list and cancel flag are fields set at the start of each run, and ReentrarIframe
' must replay the frame path after anything that leaves the grid's frame.
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports OpenQA.Selenium

''' <summary>
''' Each call to ProcessarTodoGrid overwrites the run state held in the fields below, so one
''' instance carries one run at a time.
''' </summary>
Public Class ProcessadorPERDCOMP

    ' Intervalos de polling
    Private Const POLL_PDF_MS As Integer = 200
    Private Const POLL_JANELA_MS As Integer = 200
    Private Const POLL_RESIDUAL_MS As Integer = 250
    ''' <summary>
    ''' Used as the settle pause after each frame switch in EntrarIframe and as the first five
    ''' polling intervals in AguardarLinhas.
    ''' </summary>
    Private Const POLL_GRID_MS As Integer = 300

    ' Sleeps estáticos
    Private Const SLEEP_POS_CLIQUE_MS As Integer = 400
    Private Const SLEEP_ENTRE_LINHAS_MS As Integer = 150
    ''' <summary>
    ''' AguardarLinhas only checks that some row exists, so this fixed pause after a page click
    ''' keeps the previous page's rows from satisfying it and being read a second time.
    ''' </summary>
    Private Const SLEEP_ENTRE_PAGINAS_MS As Integer = 800

    ' Timeouts de polling
    Private Const TIMEOUT_JANELA_S As Integer = 6
    Private Const TIMEOUT_PDF_S As Integer = 20
    Private Const TIMEOUT_RESIDUAL_S As Integer = 15

    ' Download via API de cópia (mesma sessão/cookies do e-CAC)
    Private Const API_COPIA_BASE As String = "https://www3.cav.receita.fazenda.gov.br/perdcomp-web/rest/api/documento-enviado/copia/"
    ''' <summary>
    ''' Applied as the driver's async script timeout before downloads start. A whole batch of up to
    ''' DOWNLOAD_TAMANHO_LOTE fetches must report back within it, otherwise ExecuteAsyncScript
    ''' throws and the batch falls back to one-by-one downloads.
    ''' </summary>
    Private Const TIMEOUT_FETCH_S As Integer = 90

    ' Download em lotes paralelos dentro do browser (Promise.all com limite de
    ' concorrência).
    Private Const DOWNLOAD_CONCORRENCIA As Integer = 5
    ''' <summary>
    ''' Records sent per ExecuteAsyncScript call. For example, 23 valid records give batches of 10,
    ''' 10 and 3.
    ''' </summary>
    Private Const DOWNLOAD_TAMANHO_LOTE As Integer = 10

    ''' <summary>
    ''' Set only by ProcessarTodoGrid. Every helper assumes it is non-null and reads from whatever
    ''' frame the driver is currently in.
    ''' </summary>
    Private _driver As IWebDriver = Nothing
    ''' <summary>
    ''' Starts as the caller's folder and is replaced by the CNPJ subfolder when that can be
    ''' created. PDFs and the CSV are written here.
    ''' </summary>
    Private _pastaSaida As String = ""
    ''' <summary>
    ''' Checked between pages, between batches and between single fallback downloads. A batch
    ''' already handed to the browser runs to its end.
    ''' </summary>
    Private _cancelar As Boolean = False
    ''' <summary>
    ''' Cleared in place at the start of each run and returned itself to the caller. The list a
    ''' caller got from one run is therefore emptied by the next run on the same instance.
    ''' </summary>
    Private _registros As New List(Of RegistroPERDCOMP)
    ''' <summary>
    ''' -1 means the grid is in the top document. Otherwise this is the index of a top-level frame.
    ''' When the grid sits in a nested frame, _subIframeIdx holds its index inside that frame, so
    ''' ReentrarIframe lands in the nested frame.
    ''' </summary>
    Private _iframeIdx As Integer = -1
    ''' <summary>
    ''' EntrarIframe resets this to -1 before each search, so a stale nested index from an earlier
    ''' run is not replayed.
    ''' </summary>
    Private _subIframeIdx As Integer = -1
    ''' <summary>
    ''' Resolved in order from the browser's default-profile preferences, then the user's Downloads
    ''' folder, then the caller's folder.
    ''' </summary>
    Private _pastaDownloadChrome As String = ""

    ''' <summary>
    ''' Log prefixes every message with a local HH:mm:ss timestamp. Handlers run synchronously on
    ''' the thread executing the run, which is the same thread blocked by the Sleep calls.
    ''' </summary>
    Public Event LogEvent(mensagem As String)

    Private Sub Log(msg As String)
        RaiseEvent LogEvent("[" & DateTime.Now.ToString("HH:mm:ss") & "] " & msg)
    End Sub

    ''' <summary>
    ''' Meant to be called while ProcessarTodoGrid runs. The flag is reset to False at the start of
    ''' each run, so calling this before a run starts has no effect on it.
    ''' </summary>
    Public Sub Cancelar()
        _cancelar = True
    End Sub

    ''' <summary>
    ''' Returns a new empty list on any setup failure: no driver, no folder, a folder that cannot be
    ''' created, an unresponsive driver, or no grid found. Otherwise it returns _registros even when
    ''' mapping or downloading stopped part way. A profile mismatch throws out of this method
    ''' instead of returning.
    ''' </summary>
    Public Function ProcessarTodoGrid(driver As IWebDriver, pastaSaida As String, Optional cnpjCliente As String = "") As List(Of RegistroPERDCOMP)
        If driver Is Nothing Then
            Log("ERRO: driver não fornecido.")
            Return New List(Of RegistroPERDCOMP)()
        End If
        If String.IsNullOrWhiteSpace(pastaSaida) Then
            Log("ERRO: pasta de saída não informada.")
            Return New List(Of RegistroPERDCOMP)()
        End If
        ' Creating the base folder first means the fallback used when the CNPJ subfolder fails can
        ' still write into an existing folder.
        If Not Directory.Exists(pastaSaida) Then
            Try
                Directory.CreateDirectory(pastaSaida)
            Catch ex As Exception
                Log("ERRO ao criar pasta: " & ex.Message)
                Return New List(Of RegistroPERDCOMP)()
            End Try
        End If

        _driver = driver
        _pastaSaida = pastaSaida
        _cancelar = False
        _registros.Clear()
        _iframeIdx = -1

        ' Reading Url is one cheap round trip that confirms the browser still answers before any
        ' longer work begins.
        Try
            Log("URL atual: " & _driver.Url)
        Catch ex As Exception
            Log("ERRO: driver não responsivo — " & ex.Message)
            Return New List(Of RegistroPERDCOMP)()
        End Try

        ' Runs against the top document and may throw, which aborts the run before any folder or
        ' frame work. With an empty cnpjCliente it returns at once.
        ValidarPerfilContraCnpj(cnpjCliente)

        Dim cnpjPasta = SomenteDigitos(cnpjCliente)
        If cnpjPasta.Length = 0 Then
            cnpjPasta = DetectarCnpjPagina()
            If cnpjPasta.Length > 0 Then Log("CNPJ detectado na página: " & cnpjPasta)
        End If
        If cnpjPasta.Length = 0 Then Log("AVISO: CNPJ não informado/detectado — pasta sem CNPJ.")
        ' For example, cnpjCliente "12.345.678/0001-90" yields the folder
        ' eCac_PERDCOMP12345678000190. With nothing given or detected, the folder name is just
        ' eCac_PERDCOMP.
        Dim pastaCnpj = Path.Combine(pastaSaida, "eCac_PERDCOMP" & cnpjPasta)
        Try
            If Not Directory.Exists(pastaCnpj) Then Directory.CreateDirectory(pastaCnpj)
            _pastaSaida = pastaCnpj
        Catch ex As Exception
            ' A subfolder that cannot be created does not stop the run; output goes to the
            ' caller's folder instead.
            Log("AVISO: falha ao criar '" & pastaCnpj & "' (" & ex.Message & "). Gravando em: " & pastaSaida)
            _pastaSaida = pastaSaida
        End Try
        Log("Pasta de gravação: " & _pastaSaida)

        ' Passes the caller's original folder, not the CNPJ subfolder, as the last fallback.
        _pastaDownloadChrome = DetectarPastaDownloadChrome(pastaSaida)
        Log("Pasta monitorada para downloads: " & _pastaDownloadChrome)
        If _pastaDownloadChrome <> pastaSaida Then Log("(PDFs serão movidos para: " & _pastaSaida & ")")

        ' Must succeed before paging, because ObterTotalPaginas and the row readers search only
        ' the driver's current frame.
        If Not EntrarIframe() Then
            Log("ERRO: iframe do grid não encontrado.")
            Return New List(Of RegistroPERDCOMP)()
        End If

        ' Read once before the loop. When no paginator is found this is 1, and mapping stops after
        ' the first page.
        Dim totalPags As Integer = ObterTotalPaginas()
        Log("Total de páginas detectado: " & totalPags)

        Dim paginaAtual As Integer = 1

        ' ── FASE 1: MAPEAMENTO ──────────────────────────────────────────────
        Try
            ' Leaves the loop on cancel, after the page whose number reaches totalPags, or when no
            ' enabled next-page control is found, whichever happens first.
            Do
                If _cancelar Then Exit Do

                Log("══ [Mapeamento] Página " & paginaAtual & " / " & totalPags & " ══")

                ' Waits up to about 20 seconds but carries on after a timeout, so a page with no
                ' rows simply maps zero records.
                AguardarLinhas()
                If _cancelar Then Exit Do

                Dim linhas = LerLinhasPagina()
                Log(linhas.Count & " registro(s) mapeado(s) nesta página.")

                For Each reg In linhas
                    _registros.Add(reg)
                    Log("  • " & reg.NumeroPERDCOMP & " | " & reg.DataEntrega & " | " & reg.TipoCredito & " | " & reg.PeriodoApuracao & " | " & reg.OrigRetif)
                Next

                ' Tested before clicking next, so the last page never triggers a search for, or a
                ' click on, a next control.
                If paginaAtual >= totalPags Then
                    Log("Última página (" & paginaAtual & ") mapeada.")
                    Exit Do
                End If

                ' Puts the driver back in the grid frame before looking for the paginator. Errors
                ' inside are swallowed, so a lost frame shows up here as ProximaPagina finding
                ' nothing.
                ReentrarIframe()
                If Not ProximaPagina() Then
                    Log("Botão próxima página não disponível — encerrando mapeamento.")
                    Exit Do
                End If

                paginaAtual += 1
                Thread.Sleep(SLEEP_ENTRE_PAGINAS_MS)
            Loop

        Catch ex As Exception
            Log("ERRO CRÍTICO (mapeamento): " & ex.Message & Environment.NewLine & ex.StackTrace)
        Finally
            Try
                ' Returns to the top document whatever happened, so the download phase starts from
                ' a known context; a failure here is ignored.
                _driver.SwitchTo().DefaultContent()
            Catch
            End Try
        End Try

        Log("──────────────────────────────────────────")
        Log("Mapeamento concluído: " & _registros.Count & " número(s) de DCOMP coletado(s).")

        ' ── FASE 2: DOWNLOAD ─────────────────────────────────────────────────
        Dim sucessosPDF As Integer = 0

        ' Must run before any ExecuteAsyncScript call, because both fetch scripts wait for their
        ' done callback within this timeout.
        ConfigurarTimeoutAsyncJS()

        Try
            ' The fetch scripts run in the grid's frame, the same context that BaixarLoteViaAPI
            ' re-enters before each batch.
            ReentrarIframe()

            ' Filtra registros válidos e os agrupa em lotes
            Dim validos As New List(Of Integer)()
            For i As Integer = 0 To _registros.Count - 1
                ' A record qualifies when its number contains at least one digit. Formatting is
                ' dropped, so "12.34-5" becomes "12345" in the URL.
                If SomenteDigitos(_registros(i).NumeroPERDCOMP).Length > 0 Then
                    validos.Add(i)
                Else
                    Log("  ✘ [" & (i + 1) & "] Registro sem número válido — pulando.")
                End If
            Next

            Log("Iniciando download de " & validos.Count & " recibo(s) em lotes de " &
                DOWNLOAD_TAMANHO_LOTE & " (concorrência " & DOWNLOAD_CONCORRENCIA & ").")

            Dim lote As Integer = 0
            Dim posicao As Integer = 0
            ' posicao grows by the slice size whether or not anything downloads, so the loop
            ' always ends after every valid position has been sent once.
            Do While posicao < validos.Count
                If _cancelar Then Exit Do
                lote += 1
                ' For example, with 23 valid positions, posicao goes 0, 10, 20, 23, and the last
                ' slice holds three positions.
                Dim fatia = validos.Skip(posicao).Take(DOWNLOAD_TAMANHO_LOTE).ToList()
                posicao += fatia.Count
                Log("══ [Lote " & lote & "] " & fatia.Count & " recibo(s) (" &
                    posicao & "/" & validos.Count & ") ══")

                Dim sw = System.Diagnostics.Stopwatch.StartNew()
                Dim baixados = BaixarLoteViaAPI(fatia)
                sw.Stop()
                ' BaixarLoteViaAPI already flags each saved record as downloaded; only the count
                ' is added here.
                sucessosPDF += baixados
                Log("  Lote " & lote & ": " & baixados & "/" & fatia.Count &
                    " baixado(s) em " & sw.Elapsed.TotalSeconds.ToString("0.0") & "s")
            Loop

        Catch ex As Exception
            Log("ERRO CRÍTICO (download): " & ex.Message & Environment.NewLine & ex.StackTrace)
        Finally
            Try
                _driver.SwitchTo().DefaultContent()
            Catch
            End Try
        End Try

        Log("════════════════════════════════════════")
        Log("Total: " & _registros.Count & " registros | " & sucessosPDF & " downloads")

        ' Runs even after cancellation or a critical error, writing whatever was mapped so far.
        GerarCSV()
        Return _registros
    End Function

    ' ── Snapshot de pasta ─────────────────────────────────────────────────────
    Private Function TirarSnapshotPasta(pasta As String) As HashSet(Of String)
        Try
            Return New HashSet(Of String)(Directory.GetFiles(pasta, "*.pdf"), StringComparer.OrdinalIgnoreCase)
        Catch
            Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        End Try
    End Function

    ' ── Aguardar downloads residuais terminarem ───────────────────────────────
    Private Sub AguardarDownloadsResiduais(pasta As String, timeout As TimeSpan)
        Dim ini = DateTime.Now
        Do
            Thread.Sleep(POLL_RESIDUAL_MS)
            Try
                Dim temp As String() = Directory.GetFiles(pasta, "*.crdownload").Concat(Directory.GetFiles(pasta, "*.part")).ToArray()
                If temp.Length = 0 Then Return
            Catch
                Return
            End Try
        Loop While DateTime.Now.Subtract(ini) < timeout
        Log("    [AVISO] Timeout aguardando finalização de downloads residuais.")
    End Sub

    ' ── Fase 1: Leitura do grid ───────────────────────────────────────────────
    Private Function ObterTotalPaginas() As Integer
        Try
            Dim seletoresPaginacao() As String = {
                "ngb-pagination li a",
                ".pagination li a",
                "ul.pagination a"
            }
            For Each sel In seletoresPaginacao
                Try
                    Dim links = _driver.FindElements(By.CssSelector(sel))
                    Dim maxPag As Integer = 0
                    For Each lk In links
                        Dim n As Integer
                        If Integer.TryParse(lk.Text.Trim(), n) AndAlso n > maxPag Then maxPag = n
                    Next
                    If maxPag > 0 Then Return maxPag
                Catch
                End Try
            Next
            Return 1
        Catch
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Searches top-level frames in order, then one nesting level inside each, and finally the top
    ''' document, stopping at the first context where TemGrid matches. It records that path in
    ''' _iframeIdx and _subIframeIdx and leaves the driver inside it. Frames are addressed by index,
    ''' so ReentrarIframe depends on the page keeping the same frame order.
    ''' </summary>
    Private Function EntrarIframe() As Boolean
        Try
            _driver.SwitchTo().DefaultContent()
            _subIframeIdx = -1

            ' Polls for up to 20 seconds for any frame to appear. If none appears, the frame loop
            ' is skipped and only the top document is tested.
            Dim deadline = DateTime.Now.AddSeconds(20)
            Do
                Thread.Sleep(POLL_GRID_MS)
            Loop While _driver.FindElements(By.TagName("iframe")).Count <= 0 AndAlso DateTime.Now < deadline

            Dim total = _driver.FindElements(By.TagName("iframe")).Count
            Log("Iframes na página: " & total)

            For i As Integer = 0 To total - 1
                Try
                    ' Switching to the top document before each index keeps Frame(i) relative to
                    ' the page rather than to the frame visited last.
                    _driver.SwitchTo().DefaultContent()
                    _driver.SwitchTo().Frame(i)
                    Thread.Sleep(POLL_GRID_MS)

                    Dim src = ""
                    Try
                        src = DirectCast(_driver, IJavaScriptExecutor).ExecuteScript("return document.location.href;").ToString()
                    Catch
                    End Try
                    Log("  iframe[" & i & "] = " & src)

                    If TemGrid() Then
                        Log("  Grid encontrado no iframe " & i & ".")
                        _iframeIdx = i
                        Return True
                    End If

                    Dim subTotal = _driver.FindElements(By.TagName("iframe")).Count
                    For j = 0 To subTotal - 1
                        Try
                            ' Frame(j) is relative to outer frame i. ParentFrame after a miss
                            ' returns to i for the next j, and the Catch rebuilds that position
                            ' from the top when a switch fails.
                            _driver.SwitchTo().Frame(j)
                            Thread.Sleep(200)
                            If TemGrid() Then
                                Log("  Grid em sub-iframe " & j & ".")
                                ' Stores the outer index i and the nested index j, so later
                                ' re-entries go back into the nested frame.
                                _iframeIdx = i
                                _subIframeIdx = j
                                Return True
                            End If
                            _driver.SwitchTo().ParentFrame()
                        Catch
                            Try
                                _driver.SwitchTo().DefaultContent()
                                _driver.SwitchTo().Frame(i)
                            Catch
                            End Try
                        End Try
                    Next
                Catch ex As Exception
                    Log("  AVISO iframe " & i & ": " & ex.Message)
                    Try
                        _driver.SwitchTo().DefaultContent()
                    Catch
                    End Try
                End Try
            Next

            ' The top document is tested last, so when a matching element exists both there and in
            ' a frame, the frame wins.
            _driver.SwitchTo().DefaultContent()
            If TemGrid() Then
                Log("Grid no contexto principal.")
                _iframeIdx = -1
                Return True
            End If

            Return False
        Catch ex As Exception
            Log("ERRO EntrarIframe: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replays the path saved by EntrarIframe, starting from the top document. Any failure is
    ''' swallowed and leaves the driver wherever the failed switch left it, so callers learn of it
    ''' only when their own lookups return nothing.
    ''' </summary>
    Private Sub ReentrarIframe()
        Try
            _driver.SwitchTo().DefaultContent()
            If _iframeIdx >= 0 Then _driver.SwitchTo().Frame(_iframeIdx)
            If _subIframeIdx >= 0 Then _driver.SwitchTo().Frame(_subIframeIdx)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Matches the collapsible-block layout, a gs-container, or any table body row. Any exception,
    ''' such as a frame that went away, counts as no grid.
    ''' </summary>
    Private Function TemGrid() As Boolean
        Try
            Return _driver.FindElements(By.CssSelector("simple-collapsible, .gs-container, table tbody tr")).Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Polls every POLL_GRID_MS for the first five tries, about 1.5 seconds, then every 600 ms
    ''' until any row-like element appears or 20 seconds pass. A timeout only logs; it never throws.
    ''' </summary>
    Private Sub AguardarLinhas()
        Dim deadline = DateTime.Now.AddSeconds(20)
        Dim tentativas As Integer = 0
        Do
            Dim espera = POLL_GRID_MS
            If tentativas >= 5 Then espera = 600
            Thread.Sleep(espera)
            tentativas += 1
            Try
                If _driver.FindElements(By.CssSelector("simple-collapsible, table tbody tr, .gs-row:not(.gs-header)")).Count > 0 Then Return
            Catch
            End Try
        Loop While DateTime.Now < deadline
        Log("  [AVISO] Timeout aguardando linhas.")
    End Sub

    ''' <summary>
    ''' Prefers the collapsible layout. If any simple-collapsible exists, every block becomes a
    ''' record even when its number came out empty. Only when there are none does it read table
    ''' rows, and then it keeps just the rows that yielded a number. Empty-number records are later
    ''' skipped by the download filter.
    ''' </summary>
    Private Function LerLinhasPagina() As List(Of RegistroPERDCOMP)
        Dim lista As New List(Of RegistroPERDCOMP)()

        Dim divs = _driver.FindElements(By.CssSelector("simple-collapsible"))
        If divs.Count > 0 Then
            For Each div In divs
                Dim reg As New RegistroPERDCOMP()
                LerLinhaAngular(div, reg)
                lista.Add(reg)
            Next
            Return lista
        End If

        Dim linhas = _driver.FindElements(By.CssSelector("table tbody tr"))
        For Each linha In linhas
            Dim reg As New RegistroPERDCOMP()
            LerLinhaTabela(linha, reg)
            If Not String.IsNullOrEmpty(reg.NumeroPERDCOMP) Then lista.Add(reg)
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Fills reg in place. Each field is read in its own Try, so a missing element leaves that
    ''' field unset while the other fields are still read.
    ''' </summary>
    Private Sub LerLinhaAngular(bloco As IWebElement, reg As RegistroPERDCOMP)
        Try
            Dim cab As IWebElement
            Try
                ' FindElement throws when there is no sc-header child, and the whole block is then
                ' searched instead.
                cab = bloco.FindElement(By.CssSelector("[sc-header]"))
            Catch
                cab = bloco
            End Try

            Try
                ' The class string is tested in a fixed order, compensation first. Anything
                ' unmatched, or a missing icon, gets the generic PER/DCOMP label.
                Dim cls = cab.FindElement(By.CssSelector("i.tipoDocumento")).GetAttribute("class")
                If cls.Contains("DeclaraCompensacao") Then
                    reg.Tipo = "DCOMP"
                ElseIf cls.Contains("Restituicao") Then
                    reg.Tipo = "PER-REST"
                ElseIf cls.Contains("Ressarcimento") Then
                    reg.Tipo = "PER-RESSA"
                ElseIf cls.Contains("Reembolso") Then
                    reg.Tipo = "PER-REEMB"
                Else
                    reg.Tipo = "PER/DCOMP"
                End If
            Catch
                reg.Tipo = "PER/DCOMP"
            End Try

            Try
                For Each el In cab.FindElements(By.CssSelector(".gs-col1 #tooltip"))
                    Dim v = el.Text.Trim()
                    ' Takes the first tooltip text of exactly ten characters that contains a
                    ' slash, which skips other tooltip texts in the same column.
                    If v.Length = 10 AndAlso v.Contains("/") Then
                        reg.DataEntrega = v
                        Exit For
                    End If
                Next
            Catch
            End Try

            Try
                ' Prefers the nested number cell; when it is absent, the whole third column's text
                ' is used.
                reg.NumeroPERDCOMP = cab.FindElement(By.CssSelector(".gs-col3 .gs-col12")).Text.Trim()
            Catch
                Try
                    reg.NumeroPERDCOMP = cab.FindElement(By.CssSelector(".gs-col3")).Text.Trim()
                Catch
                End Try
            End Try

            Try
                For Each col2 In cab.FindElements(By.CssSelector(".gs-col2"))
                    Try
                        Dim v = col2.FindElement(By.CssSelector("span#tooltip")).Text.Trim()
                        ' Texts of three characters or fewer are skipped, and the first longer
                        ' tooltip in any gs-col2 is taken as the credit type.
                        If v.Length > 3 Then
                            reg.TipoCredito = v
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            Catch
            End Try

            Try
                For Each gc In cab.FindElements(By.CssSelector(".gs-col12"))
                    Dim v = gc.Text.Trim()
                    ' Takes the first gs-col12 text longer than 10 characters that contains " de
                    ' ". This is how it passes over other gs-col12 cells, such as the nested
                    ' number cell read above.
                    If v.Contains(" de ") AndAlso v.Length > 10 Then
                        reg.PeriodoApuracao = v
                        Exit For
                    End If
                Next
            Catch
            End Try

            Try
                For Each sp In cab.FindElements(By.CssSelector("span.sc-clickable"))
                    Dim v = sp.Text.Trim()
                    ' Accepts only the single letters O, R or C. When none appears, OrigRetif
                    ' keeps whatever value the record already had.
                    If v = "O" OrElse v = "R" OrElse v = "C" Then
                        reg.OrigRetif = v
                        Exit For
                    End If
                Next
            Catch
            End Try

        Catch ex As Exception
            Log("    [AVISO] LerLinhaAngular: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Relies on a fixed column order: type, delivery date, number, credit type, period, then the
    ''' O/R/C flag. A row with fewer than six cells returns with reg untouched, and LerLinhasPagina
    ''' then drops it for its empty number.
    ''' </summary>
    Private Sub LerLinhaTabela(linha As IWebElement, reg As RegistroPERDCOMP)
        Try
            Dim tds = linha.FindElements(By.TagName("td"))
            If tds.Count < 6 Then Return

            Try
                Dim img = tds(0).FindElement(By.TagName("img"))
                ' Uses the image's alt attribute when it is present and falls back to the cell
                ' text only when the attribute is Nothing, so an empty alt is kept as is. A
                ' missing img throws and also lands on the cell text.
                reg.Tipo = If(img.GetAttribute("alt"), tds(0).Text.Trim())
            Catch
                reg.Tipo = tds(0).Text.Trim()
            End Try

            reg.DataEntrega = tds(1).Text.Trim()
            reg.NumeroPERDCOMP = tds(2).Text.Trim()
            reg.TipoCredito = tds(3).Text.Trim()
            reg.PeriodoApuracao = tds(4).Text.Trim()
            reg.OrigRetif = tds(5).Text.Trim()

        Catch ex As Exception
            Log("    [AVISO] LerLinhaTabela: " & ex.Message)
        End Try
    End Sub

    ' ── Fase 2: Baixar PDF por clique ─────────────────────────────────────────
    Private Function ClicarImprimirLinha(indice As Integer, reg As RegistroPERDCOMP, snapshotAntes As HashSet(Of String)) As Boolean
        Try
            Dim js = DirectCast(_driver, IJavaScriptExecutor)
            Dim handleOrigem = _driver.CurrentWindowHandle
            Dim handlesAntes = _driver.WindowHandles.ToList()

            Dim btn As IWebElement = Nothing

            Try
                Dim icones = _driver.FindElements(By.CssSelector("i.icon-print, i[class*='icon-print']"))
                If indice < icones.Count Then btn = icones(indice)
            Catch
            End Try

            If btn Is Nothing Then
                Try
                    Dim divs = _driver.FindElements(By.CssSelector("simple-collapsible"))
                    If indice < divs.Count Then
                        Dim iconesBloco = divs(indice).FindElements(By.CssSelector("i.icon-print, i[class*='icon-print']"))
                        If iconesBloco.Count > 0 Then btn = iconesBloco(iconesBloco.Count - 1)
                    End If
                Catch
                End Try
            End If

            If btn Is Nothing Then
                Try
                    Dim linhas = _driver.FindElements(By.CssSelector("table tbody tr"))
                    If indice < linhas.Count Then
                        Dim acoes = linhas(indice).FindElements(By.TagName("a"))
                        For Each acao In acoes.Reverse()
                            Dim t = acao.GetAttribute("title")
                            If t Is Nothing Then t = ""
                            Dim cls = If(acao.GetAttribute("class"), "")
                            If t.ToLower().Contains("imprim") OrElse cls.ToLower().Contains("print") Then
                                btn = acao
                                Exit For
                            End If
                        Next
                        If btn Is Nothing AndAlso acoes.Count > 0 Then btn = acoes(acoes.Count - 1)
                    End If
                Catch
                End Try
            End If

            If btn Is Nothing Then
                Log("    [AVISO] Botão imprimir não encontrado (linha " & indice & ")")
                Return False
            End If

            js.ExecuteScript("arguments[0].scrollIntoView({block:'center'});", btn)
            Thread.Sleep(200)

            Dim clicou As Boolean = False
            Try
                Dim pai = js.ExecuteScript("return arguments[0].closest('span,a,button');", btn)
                If TypeOf pai Is IWebElement Then
                    DirectCast(pai, IWebElement).Click()
                    clicou = True
                End If
            Catch
            End Try
            If Not clicou Then
                Try
                    btn.Click()
                    clicou = True
                Catch
                    Try
                        js.ExecuteScript("arguments[0].click();", btn) : clicou = True
                    Catch
                    End Try
                End Try
            End If

            If Not clicou Then
                Log("    [AVISO] Clique falhou (linha " & indice & ")")
                Return False
            End If

            Dim prazoMonitor = DateTime.Now.AddSeconds(TIMEOUT_PDF_S)
            Dim janelaNova As String = ""
            Dim pdfBaixadoNaAba As Boolean = False

            Do
                Thread.Sleep(POLL_PDF_MS)

                If String.IsNullOrEmpty(janelaNova) Then
                    If Directory.GetFiles(_pastaDownloadChrome, "*.pdf").Any(Function(f) Not snapshotAntes.Contains(f)) Then
                        RegistrarPDF(snapshotAntes, reg)
                        Log("    PDF detectado diretamente.")
                        Return True
                    End If
                End If

                If String.IsNullOrEmpty(janelaNova) Then
                    For Each h In _driver.WindowHandles
                        If Not handlesAntes.Contains(h) Then
                            janelaNova = h
                            _driver.SwitchTo().Window(janelaNova)
                            Log("    Nova aba detectada — monitorando PDF...")
                            Exit For
                        End If
                    Next
                End If

                If Not String.IsNullOrEmpty(janelaNova) Then
                    If Directory.GetFiles(_pastaDownloadChrome, "*.pdf").Any(Function(f) Not snapshotAntes.Contains(f)) Then
                        pdfBaixadoNaAba = True
                        Exit Do
                    End If
                End If

            Loop While DateTime.Now < prazoMonitor

            If Not String.IsNullOrEmpty(janelaNova) Then
                Try
                    _driver.Close()
                Catch
                End Try
                Try
                    _driver.SwitchTo().Window(handleOrigem)
                Catch
                End Try
                ReentrarIframe()
            End If

            If pdfBaixadoNaAba Then RegistrarPDF(snapshotAntes, reg)
            Return pdfBaixadoNaAba

        Catch ex As Exception
            Log("    [ERRO] ClicarImprimirLinha: " & ex.Message)
            Try
                _driver.SwitchTo().Window(_driver.WindowHandles(0))
            Catch
            End Try
            ReentrarIframe()
            Return False
        End Try
    End Function

    Private Sub RegistrarPDF(snapshotAntes As HashSet(Of String), reg As RegistroPERDCOMP)
        Try
            Dim arquivosNovos As String() = Directory.GetFiles(_pastaDownloadChrome, "*.pdf").Where(Function(f) Not snapshotAntes.Contains(f)).ToArray()
            If arquivosNovos.Length = 0 Then
                Log("    [AVISO] RegistrarPDF: nenhum PDF novo para " & reg.NumeroPERDCOMP)
                Return
            End If
            If arquivosNovos.Length > 1 Then
                Log("    [AVISO] " & arquivosNovos.Length & " PDFs novos — usando o mais recente.")
                arquivosNovos = arquivosNovos.OrderByDescending(Function(f) File.GetCreationTime(f)).ToArray()
            End If
            Dim arquivoOrigem = arquivosNovos(0)
            Dim pathDestino = Path.Combine(_pastaSaida, SanitizarNome(reg.NumeroPERDCOMP) & ".pdf")
            Try
                If Not File.Exists(pathDestino) Then
                    File.Move(arquivoOrigem, pathDestino)
                    reg.ArquivoRecibo = pathDestino
                Else
                    File.Copy(arquivoOrigem, pathDestino, True)
                    Try
                        File.Delete(arquivoOrigem)
                    Catch
                    End Try
                    reg.ArquivoRecibo = pathDestino
                End If
                Log("    [OK] " & Path.GetFileName(pathDestino) & " ← " & Path.GetFileName(arquivoOrigem))
            Catch
                reg.ArquivoRecibo = arquivoOrigem
            End Try
        Catch ex As Exception
            Log("    [ERRO] RegistrarPDF: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scans the browser's default-profile Preferences file as plain text for the default_directory
    ''' key instead of parsing it as JSON, and takes the text between the quotes that follow. That
    ''' path is used only if the folder exists; otherwise the user's Downloads folder is used, then
    ''' the given folder. A read error falls through to the same fallbacks.
    ''' </summary>
    Private Function DetectarPastaDownloadChrome(pastaSaidaRPA As String) As String
        Try
            Dim prefPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google", "Chrome", "User Data", "Default", "Preferences")
            If File.Exists(prefPath) Then
                Dim conteudo = File.ReadAllText(prefPath)
                Dim chaveDL = "default_directory"":"
                Dim idx = conteudo.IndexOf(chaveDL)
                If idx >= 0 Then
                    ' The extra 1 skips the opening quote of the value. For example, a key found
                    ' at index 100 puts the value's first character at 120, and fim is the next
                    ' quote after it.
                    Dim inicio = idx + chaveDL.Length + 1
                    Dim fim = conteudo.IndexOf(""""c, inicio)
                    If fim > inicio Then
                        Dim pastaDL As String = conteudo.Substring(inicio, fim - inicio)
                        pastaDL = pastaDL.Replace("\\", "\").Replace("\", "")
                        If Directory.Exists(pastaDL) Then Return pastaDL
                    End If
                End If
            End If
        Catch
        End Try
        Dim downloads = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        If Directory.Exists(downloads) Then Return downloads
        Return pastaSaidaRPA
    End Function

    ' ── Próxima página ────────────────────────────────────────────────────────
    Private Function ProximaPagina() As Boolean
        If _driver Is Nothing Then Return False
        Try
            Dim seletoresProxima() As String = {
                "ngb-pagination li:not(.disabled) a[aria-label='Próximo']",
                "ngb-pagination li:not(.disabled) a[aria-label='Next']",
                ".pagination li:not(.disabled) a[aria-label='Próximo']",
                ".pagination li:not(.disabled) a[aria-label='Next']",
                "ngb-pagination li:not(.disabled) a[aria-label='»']",
                ".pagination li:not(.disabled) a[aria-label='»']"
            }

            Dim btn As IWebElement = Nothing
            For Each sel In seletoresProxima
                Try
                    ' FindElement throws when nothing matches, so the Catch moves on to the next
                    ' selector, and the first match ends the search.
                    btn = _driver.FindElement(By.CssSelector(sel))
                    Exit For
                Catch
                End Try
            Next

            If btn Is Nothing Then
                Try
                    Dim links = _driver.FindElements(By.CssSelector("ngb-pagination a, .pagination a"))
                    ' Reversed so that the right-most matching arrow is taken first.
                    For Each lk In links.Reverse()
                        Dim txt = lk.Text.Trim()
                        If txt = "»" OrElse txt = "›" OrElse txt = ">" Then
                            Dim liDesabilitado = False
                            Try
                                Dim pai = DirectCast(_driver, IJavaScriptExecutor).ExecuteScript("return arguments[0].closest('li');", lk)
                                If TypeOf pai Is IWebElement Then
                                    Dim cls = If(DirectCast(pai, IWebElement).GetAttribute("class"), "")
                                    liDesabilitado = cls.Contains("disabled")
                                End If
                            Catch
                            End Try
                            If Not liDesabilitado Then
                                btn = lk : Exit For
                            End If
                        End If
                    Next
                Catch
                End Try
            End If

            If btn Is Nothing Then Return False

            ' The control is scrolled to the middle of the view before the native click, so the
            ' click targets a visible element.
            DirectCast(_driver, IJavaScriptExecutor).ExecuteScript("arguments[0].scrollIntoView({block:'center'});", btn)
            Thread.Sleep(200)
            btn.Click()
            Return True

        Catch ex As Exception
            Log("  Fim da paginação: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function AguardarPDF(pasta As String, snapshotAntes As HashSet(Of String), timeout As TimeSpan) As Boolean
        Dim ini = DateTime.Now
        Do
            Thread.Sleep(POLL_PDF_MS)
            Try
                If Directory.GetFiles(pasta, "*.pdf").Any(Function(f) Not snapshotAntes.Contains(f)) Then Return True
            Catch
            End Try
        Loop While DateTime.Now.Subtract(ini) < timeout
        Return False
    End Function

    ' ── CSV ───────────────────────────────────────────────────────────────────
    Private Sub GerarCSV()
        Try
            If _registros.Count = 0 Then
                Log("CSV: nenhum registro para salvar.")
                Return
            End If

            ' Because the name includes the time to the second, each run gets its own CSV in the
            ' folder, and earlier runs' files are left alone.
            Dim pathCsv = Path.Combine(_pastaSaida, "PERDCOMP_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".csv")
            Dim linhas As New List(Of String)()
            linhas.Add("Tipo;DataEntrega;NumeroPERDCOMP;TipoCredito;PeriodoApuracao;OrigRetif;ReciboDownloaded;ArquivoRecibo")
            For Each reg In _registros
                linhas.Add(Q(reg.Tipo) & ";" & Q(reg.DataEntrega) & ";" &
                           Q(reg.NumeroPERDCOMP) & ";" & Q(reg.TipoCredito) & ";" &
                           Q(reg.PeriodoApuracao) & ";" & Q(reg.OrigRetif) & ";" &
                           reg.ReciboDownloaded.ToString() & ";" & Q(reg.ArquivoRecibo))
            Next
            File.WriteAllLines(pathCsv, linhas, Encoding.UTF8)
            Log("CSV gerado com " & _registros.Count & " linha(s): " & pathCsv)
        Catch ex As Exception
            Log("ERRO CSV: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps the value in double quotes and turns every inner double quote into a single quote
    ''' instead of doubling it. For example, ab"c becomes "ab'c", so a field never contains a quote
    ''' that could end it early.
    ''' </summary>
    Private Function Q(s As String) As String
        Return """" & s.Replace("""", "'") & """"
    End Function

    ''' <summary>
    ''' A failure here is ignored, and the fetch scripts then run under whatever async timeout the
    ''' driver already had.
    ''' </summary>
    Private Sub ConfigurarTimeoutAsyncJS()
        Try
            _driver.Manage().Timeouts().AsynchronousJavaScript = TimeSpan.FromSeconds(TIMEOUT_FETCH_S)
        Catch
        End Try
    End Sub

    ' ── Perfil/autorização ────────────────────────────────────────────────────
    Private Function SomenteDigitos(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return New String(s.Where(Function(c) Char.IsDigit(c)).ToArray())
    End Function

    ''' <summary>
    ''' Fourteen digits get the CNPJ mask and eleven the CPF mask; any other length comes back
    ''' unchanged. For example, 12345678000190 becomes 12.345.678/0001-90, and 12345678901 becomes
    ''' 123.456.789-01.
    ''' </summary>
    Private Function FormatarNi(digitos As String) As String
        If digitos Is Nothing Then Return ""
        If digitos.Length = 14 Then Return digitos.Substring(0, 2) & "." & digitos.Substring(2, 3) & "." & digitos.Substring(5, 3) & "/" & digitos.Substring(8, 4) & "-" & digitos.Substring(12, 2)
        If digitos.Length = 11 Then Return digitos.Substring(0, 3) & "." & digitos.Substring(3, 3) & "." & digitos.Substring(6, 3) & "-" & digitos.Substring(9, 2)
        Return digitos
    End Function

    ''' <summary>
    ''' Gets the profile text from the informacao-perfil element. Failing that, it uses the first
    ''' span or div mentioning 'Procurador de' or 'Titular', expanded to its enclosing div. It looks
    ''' in the top document first, then in each top-level frame. It then prefers an id on the first
    ''' 'Procurador de' line, then on the first 'Titular' line, then the first id anywhere in the
    ''' text. ehProcurador is True only in the first case. After a normal pass the driver is on the
    ''' top document.
    ''' </summary>
    Private Function LerPerfilSelecionado(ByRef perfilAtivo As String, ByRef descricao As String, ByRef ehProcurador As Boolean) As Boolean
        perfilAtivo = "" : descricao = "" : ehProcurador = False
        Try
            Dim js = DirectCast(_driver, IJavaScriptExecutor)
            Dim scriptPerfil As String =
                "var d=document.getElementById('informacao-perfil');" &
                "if(d)return d.innerText||d.textContent||'';" &
                "var sp=document.querySelectorAll('span,div');" &
                "for(var i=0;i<sp.length;i++){var t=sp[i].innerText||'';" &
                " if(t.indexOf('Procurador de')>=0||t.indexOf('Titular')>=0)" &
                "  {var p=sp[i].closest('div');return (p?p.innerText:t)||t;}}return '';"

            _driver.SwitchTo().DefaultContent()
            ' TryCast turns a non-string script result into an empty string, and an empty result
            ' triggers the frame scan below.
            Dim texto As String = If(TryCast(js.ExecuteScript(scriptPerfil), String), "")
            If String.IsNullOrWhiteSpace(texto) Then
                For i As Integer = 0 To _driver.FindElements(By.TagName("iframe")).Count - 1
                    Try
                        _driver.SwitchTo().DefaultContent()
                        _driver.SwitchTo().Frame(i)
                        texto = If(TryCast(js.ExecuteScript(scriptPerfil), String), "")
                        If Not String.IsNullOrWhiteSpace(texto) Then Exit For
                    Catch
                    End Try
                Next
                Try
                    _driver.SwitchTo().DefaultContent()
                Catch
                End Try
            End If

            If String.IsNullOrWhiteSpace(texto) Then Return False

            ' Matches only the masked CNPJ form 00.000.000/0000-00 or the masked CPF form
            ' 000.000.000-00; unmasked runs of digits are not matched.
            Dim rxNi As New Regex("\d{2}\.\d{3}\.\d{3}/\d{4}-\d{2}|\d{3}\.\d{3}\.\d{3}-\d{2}")
            Dim titularNi As String = ""
            Dim deleganteNi As String = ""
            For Each linha In texto.Split(New Char() {ChrW(10), ChrW(13)}, StringSplitOptions.RemoveEmptyEntries)
                Dim ln = linha.Trim()
                If ln.IndexOf("Procurador de", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    If deleganteNi = "" Then deleganteNi = ln
                ElseIf ln.IndexOf("Titular", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    If titularNi = "" Then titularNi = ln
                End If
            Next
            If deleganteNi <> "" Then
                Dim mP = rxNi.Match(deleganteNi)
                If mP.Success Then
                    perfilAtivo = SomenteDigitos(mP.Value) : descricao = deleganteNi : ehProcurador = True : Return True
                End If
            End If
            If titularNi <> "" Then
                Dim mT = rxNi.Match(titularNi)
                If mT.Success Then
                    perfilAtivo = SomenteDigitos(mT.Value) : descricao = titularNi : ehProcurador = False : Return True
                End If
            End If
            ' Used when neither labeled line held a masked id. The first id anywhere wins,
            ' ehProcurador stays False, and the description is flattened to one line and cut to
            ' 160 characters.
            Dim mQ = rxNi.Match(texto)
            If mQ.Success Then
                perfilAtivo = SomenteDigitos(mQ.Value)
                descricao = texto.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
                If descricao.Length > 160 Then descricao = descricao.Substring(0, 160)
                Return True
            End If
        Catch ex As Exception
            Log("AVISO ao ler o perfil do e-CAC: " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Compares the requested CNPJ digits with the profile id read from the page. No request
    ''' returns at once, and an unreadable profile only warns and lets the run continue. A match
    ''' logs OK. A mismatch logs and throws an Exception whose message tells the user what to
    ''' change; ProcessarTodoGrid does not catch it. For example, a Titular profile holding an
    ''' 11-digit CPF never equals a 14-digit request, so it always throws.
    ''' </summary>
    Private Sub ValidarPerfilContraCnpj(cnpjSolicitado As String)
        Dim cnpjReq = SomenteDigitos(cnpjSolicitado)
        If cnpjReq.Length = 0 Then Return
        Dim perfilAtivo As String = "" : Dim perfilDesc As String = "" : Dim ehProc As Boolean = False
        If Not LerPerfilSelecionado(perfilAtivo, perfilDesc, ehProc) Then
            Log("AVISO: painel 'informacao-perfil' não encontrado na página — não foi possível confirmar o contribuinte selecionado. Prosseguindo; confira se o perfil do e-CAC é " & FormatarNi(cnpjReq) & ".")
            Return
        End If
        Log("Perfil selecionado no e-CAC: " & perfilDesc)
        If perfilAtivo = cnpjReq Then
            Log("[OK] Perfil confere com o CNPJ solicitado (" & FormatarNi(cnpjReq) & ").")
            Return
        End If
        Dim msg As String = "NÃO SERÁ POSSÍVEL BAIXAR: o CNPJ solicitado é diferente do perfil selecionado no e-CAC." & Environment.NewLine &
            "Solicitado: " & FormatarNi(cnpjReq) & Environment.NewLine &
            "Selecionado: " & perfilDesc & Environment.NewLine &
            If(ehProc, "Troque a procuração no e-CAC ('Alterar perfil de acesso' → 'Procurador de') para o CNPJ solicitado e tente novamente.", "Nenhuma procuração está ativa (perfil atual é o Titular). Selecione 'Procurador de' com o CNPJ solicitado no e-CAC e tente novamente.")
        Log("[BLOQUEADO] " & msg.Replace(Environment.NewLine, " | "))
        Throw New Exception(msg)
    End Sub

    ''' <summary>
    ''' Reads the profile again and uses its id only when it has 14 digits, that is, a CNPJ. A CPF
    ''' profile or a missing profile falls through to the first CNPJ mask in the top document's
    ''' visible text. Returns empty when nothing is found or on any error.
    ''' </summary>
    Private Function DetectarCnpjPagina() As String
        Try
            Dim perfilAtivo As String = "" : Dim perfilDesc As String = "" : Dim ehProc As Boolean = False
            If LerPerfilSelecionado(perfilAtivo, perfilDesc, ehProc) AndAlso perfilAtivo.Length = 14 Then Return perfilAtivo
            Dim txtPagina As String = ""
            Try
                _driver.SwitchTo().DefaultContent()
                Dim r = DirectCast(_driver, IJavaScriptExecutor).ExecuteScript("return document.body ? document.body.innerText : '';")
                If r IsNot Nothing Then txtPagina = r.ToString()
            Catch
            End Try
            Dim mNi = Regex.Match(txtPagina, "\d{2}\.\d{3}\.\d{3}/\d{4}-\d{2}")
            If mNi.Success Then Return SomenteDigitos(mNi.Value)
        Catch
        End Try
        Return ""
    End Function

    ' ── Download do PDF via API de cópia (Selenium, mesma sessão/cookies) ─────
    Private Function BaixarReciboViaAPI(numeroSemFormatacao As String, reg As RegistroPERDCOMP) As Boolean
        Try
            Dim url As String = API_COPIA_BASE & numeroSemFormatacao
            Dim js = DirectCast(_driver, IJavaScriptExecutor)

            ' fetch assíncrono dentro do browser (mesmos cookies da sessão e-CAC).
            ' O conteúdo binário volta como DataURL (Blob → readAsDataURL).
            Dim script As String = "var url = arguments[0];" & vbLf _
            & "var done = arguments[arguments.length - 1];" & vbLf _
            & "fetch(url, { method: 'GET', credentials: 'include'," & vbLf _
            & "  headers: { 'Accept': 'application/pdf,application/octet-stream,*/*' } })" & vbLf _
            & ".then(function(resp){" & vbLf _
            & "  var ct = resp.headers.get('content-type') || '';" & vbLf _
            & "  if(!resp.ok){ return resp.text().then(function(t){" & vbLf _
            & "     done({ok:false,status:resp.status,contentType:ct,body:(t||'').substring(0,800)}); }); }" & vbLf _
            & "  return resp.blob().then(function(b){" & vbLf _
            & "     var fr = new FileReader();" & vbLf _
            & "     fr.onload = function(){ done({ok:true,status:resp.status,contentType:ct,dataUrl:fr.result}); };" & vbLf _
            & "     fr.onerror = function(){ done({ok:false,status:resp.status,contentType:ct,body:'FileReader error'}); };" & vbLf _
            & "     fr.readAsDataURL(b);" & vbLf _
            & "  });" & vbLf _
            & "}).catch(function(e){ done({ok:false,status:-1,body:String(e)}); });"

            ' In the script, done is the callback Selenium appends as the last argument. Each
            ' branch, including network errors reported with status -1 and error bodies cut to 800
            ' characters, ends by calling it, so failures report back instead of waiting out the
            ' timeout.
            Dim resultado As Object = Nothing
            Try
                ' Blocks until the script calls done or the async timeout set by
                ' ConfigurarTimeoutAsyncJS expires; the timeout surfaces as an exception that is
                ' caught here.
                resultado = js.ExecuteAsyncScript(script, url)
            Catch exJs As Exception
                Log("    [ERRO] fetch (ExecuteAsyncScript): " & exJs.Message)
                Return False
            End Try

            ' A JavaScript object passed to done comes back as a dictionary. Any other shape means
            ' the script did not report through done as expected.
            Dim map = TryCast(resultado, IDictionary(Of String, Object))
            If map Is Nothing Then
                Log("    [ERRO] Resposta inesperada da API.")
                Return False
            End If

            ' Missing or unconvertible fields fall back to defaults, with ok False, status 0 and
            ' an empty content type, instead of throwing.
            Dim ok As Boolean = False
            Try
                ok = Convert.ToBoolean(map("ok"))
            Catch
            End Try
            Dim status As Integer = 0
            Try
                If map.ContainsKey("status") Then status = Convert.ToInt32(map("status"))
            Catch
            End Try
            Dim contentType As String = ""
            Try
                If map.ContainsKey("contentType") Then contentType = Convert.ToString(map("contentType"))
            Catch
            End Try

            If Not ok Then
                Dim corpo As String = ""
                Try
                    If map.ContainsKey("body") Then corpo = Convert.ToString(map("body"))
                Catch
                End Try
                Log("    [ERRO] API status " & status & " (" & contentType & "). " & corpo)
                Return False
            End If

            ' Resposta OK — conteúdo binário traduzido para DataURL pelo JS
            Dim dataUrl As String = ""
            Try
                dataUrl = Convert.ToString(map("dataUrl"))
            Catch
            End Try
            If String.IsNullOrEmpty(dataUrl) Then
                Log("    [ERRO] Conteúdo (dataUrl) vazio na resposta da API.")
                Return False
            End If

            If GravarPdfBase64(dataUrl, reg) Then
                Log("    [OK] " & Path.GetFileName(reg.ArquivoRecibo))
                Return True
            End If
            Return False

        Catch ex As Exception
            Log("    [ERRO] BaixarReciboViaAPI: " & ex.Message)
            Return False
        End Try
    End Function

    ' ── Download de UM lote de recibos em paralelo dentro do browser ─────────
    ' "indices" são posições em _registros que compõem o lote. Faz fetch + FileReader
    ' de todas as URLs do lote com Promise.all limitado a DOWNLOAD_CONCORRENCIA,
    ' depois decodifica e grava cada PDF. Retorna a quantidade baixada com sucesso.
    Private Function BaixarLoteViaAPI(indices As List(Of Integer)) As Integer
        Dim sucessos As Integer = 0
        Try
            ReentrarIframe()
            Dim js = DirectCast(_driver, IJavaScriptExecutor)

            ' Monta a lista {k, url} para o JS
            Dim itens As New List(Of Object)()
            ' k is the position inside this batch, not in _registros. Results come back in
            ' completion order, so k is what maps each result back to indices(k).
            For k As Integer = 0 To indices.Count - 1
                Dim reg = _registros(indices(k))
                Dim item As New Dictionary(Of String, Object)()
                item("k") = k
                item("url") = API_COPIA_BASE & SomenteDigitos(reg.NumeroPERDCOMP)
                itens.Add(item)
            Next

            ' Script Promise.all com concorrência limitada (worker pool manual)
            Dim script As String = "var itens = arguments[0];" & vbLf _
            & "var limite = arguments[1];" & vbLf _
            & "var done = arguments[arguments.length - 1];" & vbLf _
            & "var out = []; var i = 0;" & vbLf _
            & "function toData(b){ return new Promise(function(res,rej){ var fr=new FileReader();" & vbLf _
            & "   fr.onload=function(){res(fr.result);}; fr.onerror=function(){rej('FileReader error');};" & vbLf _
            & "   fr.readAsDataURL(b); }); }" & vbLf _
            & "function um(it){" & vbLf _
            & "  return fetch(it.url, { method:'GET', credentials:'include'," & vbLf _
            & "      headers:{ 'Accept':'application/pdf,application/octet-stream,*/*' } })" & vbLf _
            & "   .then(function(resp){" & vbLf _
            & "      var ct = resp.headers.get('content-type') || '';" & vbLf _
            & "      if(!resp.ok){ return resp.text().then(function(t){" & vbLf _
            & "         return {k:it.k, ok:false, status:resp.status, contentType:ct, body:(t||'').substring(0,400)}; }); }" & vbLf _
            & "      return resp.blob().then(toData).then(function(dd){" & vbLf _
            & "         return {k:it.k, ok:true, status:resp.status, contentType:ct, dataUrl:dd}; });" & vbLf _
            & "   })" & vbLf _
            & "   .catch(function(e){ return {k:it.k, ok:false, status:-1, body:String(e)}; });" & vbLf _
            & "}" & vbLf _
            & "function worker(){ if(i>=itens.length) return Promise.resolve();" & vbLf _
            & "   var it=itens[i++]; return um(it).then(function(r){ out.push(r); return worker(); }); }" & vbLf _
            & "var ws=[]; var n=Math.min(limite, itens.length);" & vbLf _
            & "for(var w=0; w<n; w++){ ws.push(worker()); }" & vbLf _
            & "Promise.all(ws).then(function(){ done(out); }).catch(function(e){ done(out); });"

            ' The script starts min(limite, item count) workers. Each worker takes the next item
            ' through the shared counter i, fetches it, pushes the result to out and calls itself
            ' until items run out. um turns every failure into a result object, so Promise.all
            ' resolves and done receives one entry per item. For example, 10 items with limit 5
            ' start five workers that each handle two items, and a slow fetch holds up only its
            ' own worker.
            Dim resp As Object = Nothing
            Try
                ' itens is a list of dictionaries, which reaches the script as an array of objects
                ' with k and url fields.
                resp = js.ExecuteAsyncScript(script, itens, DOWNLOAD_CONCORRENCIA)
            Catch exJs As Exception
                Log("    [AVISO] Lote falhou (" & exJs.Message & ") — baixando itens individualmente.")
                ' Fallback: volta pro caminho unitário
                For Each idx As Integer In indices
                    If _cancelar Then Exit For
                    Dim reg = _registros(idx)
                    If BaixarReciboViaAPI(SomenteDigitos(reg.NumeroPERDCOMP), reg) Then
                        reg.ReciboDownloaded = True
                        sucessos += 1
                    End If
                Next
                Return sucessos
            End Try

            ' Results arrive in finish order, not input order, and only k ties each one to its
            ' record.
            Dim lista = TryCast(resp, IEnumerable(Of Object))
            If lista Is Nothing Then
                Log("    [ERRO] Resposta de lote inesperada.")
                Return sucessos
            End If

            For Each jo As Object In lista
                Dim map = TryCast(jo, IDictionary(Of String, Object))
                If map Is Nothing Then Continue For
                Dim k As Integer = -1
                Try
                    k = Convert.ToInt32(map("k"))
                Catch
                End Try
                ' Skips entries whose k is missing or outside this batch, so a malformed entry
                ' cannot update another record.
                If k < 0 OrElse k >= indices.Count Then Continue For

                Dim reg = _registros(indices(k))
                Dim ok As Boolean = False
                Try
                    ok = Convert.ToBoolean(map("ok"))
                Catch
                End Try

                If Not ok Then
                    Dim st As Integer = 0
                    Dim ct As String = "" : Dim corpo As String = ""
                    Try
                        If map.ContainsKey("status") Then st = Convert.ToInt32(map("status"))
                    Catch
                    End Try
                    Try
                        If map.ContainsKey("contentType") Then ct = Convert.ToString(map("contentType"))
                    Catch
                    End Try
                    Try
                        If map.ContainsKey("body") Then corpo = Convert.ToString(map("body"))
                    Catch
                    End Try
                    ' A failed item is logged and skipped. It stays not downloaded and is not
                    ' retried in this run.
                    Log("    ✘ " & reg.NumeroPERDCOMP & " — API status " & st & " (" & ct & "). " & corpo)
                    Continue For
                End If

                Dim dataUrl As String = ""
                Try
                    dataUrl = Convert.ToString(map("dataUrl"))
                Catch
                End Try
                If String.IsNullOrEmpty(dataUrl) Then
                    Log("    ✘ " & reg.NumeroPERDCOMP & " — conteúdo vazio.")
                    Continue For
                End If

                If GravarPdfBase64(dataUrl, reg) Then
                    reg.ReciboDownloaded = True
                    sucessos += 1
                    Log("    ✔ " & Path.GetFileName(reg.ArquivoRecibo))
                Else
                    Log("    ✘ " & reg.NumeroPERDCOMP & " — falha ao gravar/validar PDF.")
                End If
            Next

        Catch ex As Exception
            Log("    [ERRO] BaixarLoteViaAPI: " & ex.Message)
        End Try
        Return sucessos
    End Function

    ' Decodifica o DataURL (base64) e grava como PDF em disco.
    Private Function GravarPdfBase64(dataUrl As String, reg As RegistroPERDCOMP) As Boolean
        Try
            ' DataURL: "data:application/pdf;base64,<...>"
            Dim idx As Integer = dataUrl.IndexOf(","c)
            Dim base64 As String = If(idx >= 0, dataUrl.Substring(idx + 1), dataUrl)
            Dim bytes As Byte()
            Try
                bytes = Convert.FromBase64String(base64)
            Catch exB64 As Exception
                Log("    [ERRO] Falha ao decodificar base64: " & exB64.Message)
                Return False
            End Try
            ' Valida cabeçalho PDF
            If bytes.Length < 4 OrElse bytes(0) <> &H25 OrElse bytes(1) <> &H50 OrElse bytes(2) <> &H44 OrElse bytes(3) <> &H46 Then
                Log("    [AVISO] Conteúdo não parece um PDF (" & bytes.Length & " bytes).")
                Return False
            End If

            ' Two records with the same number map to the same file name, so the later write
            ' replaces the earlier file.
            Dim pathDestino As String = Path.Combine(_pastaSaida, SanitizarNome(reg.NumeroPERDCOMP) & ".pdf")
            File.WriteAllBytes(pathDestino, bytes)
            reg.ArquivoRecibo = pathDestino
            Return True
        Catch ex As Exception
            Log("    [ERRO] GravarPdfBase64: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with an underscore, one for one, so
    ''' the length is kept. For example, 1234/5 becomes 1234_5.
    ''' </summary>
    Private Function SanitizarNome(nome As String) As String
        Dim invalidos() As Char = Path.GetInvalidFileNameChars()
        Return New String(nome.Select(Function(c) If(invalidos.Contains(c), "_"c, c)).ToArray())
    End Function

End Class
