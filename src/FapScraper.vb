' Automates a Chrome session through Selenium to read FAP results for one CNPJ root, for each
' validity year (vigência) and each establishment, and inserts every result read into a SQL Server
' table. ColetarFap drives the run: it ensures the table exists, starts or attaches the driver,
' finds the FAP tab, reads and sorts the year options, then for each year in the window selects
' it, types the root, waits for the establishment list to settle, and for each establishment
' selects it, clicks Consultar, waits for a matching card or an "inexistente" message, parses the
' card and saves it. The instance shares _driver, the _cancelado flag polled by every wait loop,
' _diagFeito and _cardAnterior, so one instance should run one collection at a time. Failures on
' one establishment are logged and the form is re-prepared; failures outside that loop are logged
' and rethrown, and the Finally quits the driver in every case.
Imports System.Data
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Collections.ObjectModel
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Interactions

Public Class FapScraper

    ' =====================  API pública  =====================
    Public Property Porta As Integer = 0
    ''' <summary>
    ''' Read by GarantirTabela and SalvarFap, each of which opens its own connection per call, so
    ''' the string can be changed between runs without other state to reset.
    ''' </summary>
    Public Property ConnString As String = "Data Source=203.0.113.10\sqlexpress,1433;Initial Catalog=ESOCIAL;Integrated Security=True;TrustServerCertificate=True;Encrypt=False;"
    ''' <summary>
    ''' Receives every log line with the "[FAP] " prefix added by RegistrarLog; an exception thrown
    ''' inside the callback is swallowed so logging cannot abort a collection.
    ''' </summary>
    Public Property LogCallback As Action(Of String) = Nothing
    ''' <summary>
    ''' Longest wait in the class: EsperarPaginaFap uses it twice, first for document.readyState and
    ''' then for the year input to appear, so the two waits can add up to double this value.
    ''' </summary>
    Public Property TimeoutCertificadoSeg As Integer = 180
    ''' <summary>
    ''' Shared by the Consultar button lookup, the result wait in EsperarResultadoOuErro,
    ''' AguardarReady before it, and the container waits in AbrirCombo and Selecionar.
    ''' </summary>
    Public Property TimeoutPadraoSeg As Integer = 25
    ''' <summary>
    ''' Applies per call of EsperarEstabelecimentos; ColetarFap may call it twice for one year when
    ''' the first read returns nothing, so a year with no establishments can cost twice this.
    ''' </summary>
    Public Property TimeoutEstabelecimentosSeg As Integer = 30
    ''' <summary>
    ''' Drives both the fallback year list and the filter window: with current year Y and the
    ''' default 5, only years Y-4 through Y are processed, whatever the combo offers.
    ''' </summary>
    Public Property AnosParaTras As Integer = 5

    ' =====================  Estado interno  =====================
    Private _driver As IWebDriver
    ''' <summary>
    ''' Set only by Cancelar and reset at the start of ColetarFap, so a cancel from an earlier run
    ''' does not stop the next one; loops read it between steps, so a Selenium call already in
    ''' progress finishes first.
    ''' </summary>
    Private _cancelado As Boolean = False
    ''' <summary>
    ''' Culture used first by ToDecimalBr, so a FAP value such as "0,9876" parses with the comma as
    ''' decimal separator.
    ''' </summary>
    Private ReadOnly _ptBr As CultureInfo = New CultureInfo("pt-BR")

    Private Const URL_FAP As String = "https://fap-mps.dataprev.gov.br/"
    ''' <summary>
    ''' Sleep between polls in every wait loop; together with the zero implicit wait it sets how
    ''' often the page is re-read.
    ''' </summary>
    Private Const POLL_MS As Integer = 300

    ''' <summary>
    ''' Each combo is addressed by two ids: the container (select-...) carries aria-expanded and
    ''' holds the .br-item options, while the inner input holds the chosen value and receives
    ''' keystrokes.
    ''' </summary>
    Private Const ID_VIG_CONT As String = "select-anoVigencia"
    Private Const ID_VIG_INPUT As String = "anoVigencia"
    Private Const ID_RAIZ As String = "cnpjRaiz"
    Private Const ID_EST_CONT As String = "select-estabelecimentos"
    Private Const ID_EST_INPUT As String = "estabelecimentos"

    ''' <summary>
    ''' Makes DiagnosticarCombo run once per instance; ColetarFap does not reset it, so later runs
    ''' on the same instance write no new diagnostic file.
    ''' </summary>
    Private _diagFeito As Boolean = False

    ' =====================  Entrada da automação  =====================
    Public Sub Cancelar()
        ' Only raises the flag; the collection stops at the next check in a loop, returning the
        ' count saved so far through the normal path.
        _cancelado = True
    End Sub

    ''' <summary>
    ''' Returns how many rows SalvarFap inserted; establishments without data, failed selections and
    ''' caught errors add nothing to the count.
    ''' </summary>
    Public Function ColetarFap(cnpjRaiz As String) As Integer
        Dim qtdGravada As Integer = 0
        _cancelado = False

        ' Keeps digits only and cuts to eight, e.g. "11.111.111/0001-11" becomes "11111111000111"
        ' and then "11111111"; a shorter input is passed through unchanged.
        Dim raiz8 As String = SomenteDigitos(cnpjRaiz)
        If raiz8.Length > 8 Then raiz8 = raiz8.Substring(0, 8)

        ' Runs before the Try, so a database failure throws straight to the caller without the
        ' "[ERRO]" log and before any browser is started.
        GarantirTabela()

        Try
            IniciarDriver()
            GarantirAbaFap()
            EsperarPaginaFap()

            ' Lista TODAS as vigências disponíveis no combo. Se não conseguir
            ' ler nenhuma, registra aviso e usa os últimos N anos como fallback.
            Dim vigs As List(Of String) = LerOpcoes(ID_VIG_CONT, ID_VIG_INPUT)
            ' Orders years newest first by numeric value; texts without a parseable number sort as
            ' year 0 and end up last, where the window filter then drops them.
            vigs = OrdenarVigenciasDesc(vigs)
            ' With nothing read, the list is rebuilt from the clock: AnosParaTras entries counting
            ' down from the current year, or none when AnosParaTras is zero or negative.
            If vigs.Count = 0 Then
                RegistrarLog("Nenhuma vigência lida do combo — usando os últimos " & AnosParaTras & " anos.")
                Dim anoAtual As Integer = DateTime.Now.Year
                For a As Integer = anoAtual To anoAtual - (AnosParaTras - 1) Step -1
                    vigs.Add(a.ToString())
                Next
            Else
                RegistrarLog("Vigências: " & String.Join(", ", vigs))
            End If

            ' Janela de anos válidos (usada como filtro de sanidade).
            Dim anoFim As Integer = DateTime.Now.Year
            ' Lower bound of the window; e.g. current year Y with AnosParaTras 5 gives Y-4, and
            ' anything outside Y-4..Y is skipped silently below.
            Dim limiteAno As Integer = anoFim - (AnosParaTras - 1)

            For Each vig In vigs
                If _cancelado Then Exit For
                Dim anoNum As Integer
                ' Skips unparseable entries and years outside the window without a log line, so
                ' only the "Vigências" log shows what was dropped.
                If Not Integer.TryParse(SomenteDigitos(vig), anoNum) OrElse anoNum < limiteAno OrElse anoNum > anoFim Then Continue For

                If Not SelecionarVigencia(vig) Then
                    RegistrarLog("[AVISO] não foi possível aplicar a vigência " & vig & " — pulando.")
                    Continue For
                End If
                RegistrarLog("Vigência selecionada: " & vig)

                ' Retyped after every year change; this call sits outside the per-establishment
                ' Try, so a missing CNPJ field throws to the outer Catch and ends the whole run.
                PreencherCnpjRaiz(raiz8)

                ' One retry: the root is typed again and the list re-read, since
                ' EsperarEstabelecimentos returns empty on timeout even when items appeared but
                ' never stayed stable.
                Dim estabs As List(Of String) = EsperarEstabelecimentos(TimeoutEstabelecimentosSeg)
                If estabs.Count = 0 Then
                    PreencherCnpjRaiz(raiz8)
                    estabs = EsperarEstabelecimentos(TimeoutEstabelecimentosSeg)
                End If
                If estabs.Count = 0 Then
                    RegistrarLog($"[sem dados] {vig}: nenhum estabelecimento carregado para esta vigência.")
                    Continue For
                End If
                RegistrarLog($"{vig}: {estabs.Count} estabelecimento(s).")

                ' Each label is handled in the order the combo listed it; the label text itself is
                ' what SelecionarEstabelecimento matches by digits and what SalvarFap stores.
                For Each estab In estabs
                    If _cancelado Then Exit For
                    Try
                        If Not SelecionarEstabelecimento(estab) Then
                            RegistrarLog($"[AVISO] {vig}: não foi possível selecionar o estabelecimento {estab} — pulando."): Continue For
                        End If
                        RegistrarLog($"{vig}: estabelecimento selecionado: {estab}")

                        ' Snapshots the current card before clicking, which EsperarResultadoOuErro
                        ' needs to tell a fresh card from the one left on screen.
                        ClicarConsultar()
                        ' False covers the site's "inexistente" message, a timeout without a
                        ' matching card, and cancellation, all logged the same way.
                        If Not EsperarResultadoOuErro(estab) Then
                            RegistrarLog($"[sem dados] {vig} | {estab} (inexistente/não constante na vigência)")
                            Continue For
                        End If
                        ' When #grid-fap is missing the record carries only RawHtml, yet it is
                        ' still saved and counted below.
                        Dim reg As FapRegistro = ParsearResultado()
                        SalvarFap(raiz8, vig, estab, reg)
                        qtdGravada += 1
                        RegistrarLog($"[OK] {vig} | {estab} | FAP={reg.ValorFap} CAT={reg.QtdCat} B91={reg.QtdB91} B92={reg.QtdB92} B93={reg.QtdB93} B94={reg.QtdB94}")
                    Catch ex As Exception
                        RegistrarLog($"Falha vig={vig} estab={estab}: {ex.Message}")
                        ' Prepara o formulário para os próximos itens não carregarem
                        ' a tela anterior (resultado/erro) por engano.
                        Try
                            ' Errors in this recovery are discarded on purpose, so a broken page
                            ' here leads to the next establishment failing and being logged on its
                            ' own.
                            PreencherCnpjRaiz(raiz8)
                            SelecionarVigencia(vig)
                            EsperarEstabelecimentos(TimeoutEstabelecimentosSeg)
                        Catch
                        End Try
                    End Try
                Next

            Next
        Catch ex As Exception
            ' Logged and rethrown; the Finally still quits the driver, and the count gathered so
            ' far is lost to the caller because no value is returned.
            RegistrarLog("[ERRO] " & ex.Message)
            Throw
        Finally
            EncerrarDriver()
        End Try

        Return qtdGravada
    End Function

    ' ========================================================================
    '  Driver / aba
    ' ========================================================================
    Private Sub IniciarDriver()
        ' With a port, the driver attaches through the debugger address to a Chrome already
        ' running on this machine, and that browser stays open at the end.
        If Porta > 0 Then
            ' When attaching, only the debugger address from CriarOptions is used to reach the
            ' running browser; EncerrarDriver's Quit leaves that browser running.
            RegistrarLog($"Conectando ao Chrome (porta {Porta})...")
            _driver = New ChromeDriver(CriarOptions())
            ' Implicit wait is zero so FindElements answers at once; every wait in this class is
            ' an explicit polling loop, and a non-zero implicit wait would stretch each poll and
            ' each empty lookup.
            _driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
            Return
        End If

        ' Sem porta, não há conexão com Chrome.exe já aberto — só torna o
        ' problema aparente em vez de falhar silenciosamente.
        RegistrarLog("[AVISO] Porta não informada — abrindo Chrome próprio (sem sessão autenticada). Defina .Porta para anexar à sessão do RPA, como nos demais.")
        Dim opt As New ChromeOptions()
        opt.AddArgument("--start-maximized")
        opt.AddArgument("--disable-notifications")
        ' No Linux, o lançador /usr/bin/chromium (lê as opções de /etc/chromium.d).
        If Environment.OSVersion.Platform = PlatformID.Unix Then opt.BinaryLocation = "/usr/bin/chromium"
        _driver = New ChromeDriver(opt)
        _driver.Manage().Timeouts().ImplicitWait = TimeSpan.Zero
    End Sub

    ''' <summary>
    ''' Builds the options for attaching: DebuggerAddress points chromedriver at the local port in
    ''' Porta instead of starting a new browser process.
    ''' </summary>
    Private Function CriarOptions() As ChromeOptions
        Dim opt As New ChromeOptions()
        opt.DebuggerAddress = $"127.0.0.1:{Porta}"
        ' CRÍTICO: NÃO adicione --user-data-dir aqui; o Chrome.exe já está rodando
        ' com outro perfil e duplicaria a sessão autenticada.
        opt.AddArgument("--start-maximized")
        opt.AddArgument("--disable-notifications")
        opt.AddArgument("--disable-extensions")
        opt.AddArgument("--disable-gpu")
        opt.AddArgument("--disk-cache-size=0")
        opt.AddArgument("--disable-blink-features=AutomationControlled")
        Return opt
    End Function

    ''' <summary>
    ''' Each handle is switched to in turn; when none shows the FAP host the driver stays on the
    ''' last handle visited, so the navigation below happens in that tab.
    ''' </summary>
    Private Sub GarantirAbaFap()
        ' Varre todas as janelas/abas procurando já uma com o FAP aberto.
        Try
            For Each h As String In _driver.WindowHandles
                Try
                    _driver.SwitchTo().Window(h)
                    ' Match is a case-insensitive substring of the current URL, so any page under
                    ' the FAP host counts, whatever its path.
                    If _driver.Url.IndexOf("fap-mps.dataprev.gov.br", StringComparison.OrdinalIgnoreCase) >= 0 Then Return
                Catch
                End Try
            Next
        Catch
        End Try

        ' Não achou → navega a aba ativa para o FAP.
        Try
            ' A navigation error is only logged; EsperarPaginaFap then waits for the year input
            ' and throws on timeout if the page never arrived.
            _driver.Navigate().GoToUrl(URL_FAP)
        Catch ex As Exception
            RegistrarLog("Navegação para o FAP: " & ex.Message)
        End Try
    End Sub

    Private Sub EncerrarDriver()
        Try
            ' Quit ends the session and stops the chromedriver process. An attached browser is not
            ' closed by it (chromedriver did not start it), so its signed-in session survives.
            If _driver IsNot Nothing Then _driver.Quit()
        Catch
        End Try
        ' Cleared even when Quit fails, so a later ColetarFap always creates a new driver.
        _driver = Nothing
    End Sub

    ' ========================================================================
    '  Esperas
    ' ========================================================================
    Private Sub AteBooleano(timeoutSeg As Integer, predBooleano As Func(Of IWebDriver, Boolean))
        ' Polls the predicate every POLL_MS until the deadline; an exception from the predicate
        ' counts as false. With timeoutSeg zero or less the loop never runs and the timeout is
        ' thrown without one evaluation.
        Dim ate As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        While DateTime.Now < ate
            Try
                If predBooleano(_driver) Then Return
            Catch : End Try
            Threading.Thread.Sleep(POLL_MS)
        End While
        Throw New WebDriverTimeoutException($"Timeout ({timeoutSeg}s) aguardando condição.")
    End Sub

    ''' <summary>
    ''' Swallows only the timeout, so callers continue whether or not the condition became true;
    ''' other exceptions cannot escape because AteBooleano already catches them per poll.
    ''' </summary>
    Private Sub AteBooleanoOuIgnora(timeoutSeg As Integer, predBooleano As Func(Of IWebDriver, Boolean))
        Try
            AteBooleano(timeoutSeg, predBooleano)
        Catch ex As WebDriverTimeoutException
        End Try
    End Sub

    ''' <summary>
    ''' Same polling as AteBooleano, but succeeds on the first non-Nothing element returned and
    ''' hands it back to the caller.
    ''' </summary>
    Private Function AteElemento(timeoutSeg As Integer, predElemento As Func(Of IWebDriver, IWebElement)) As IWebElement
        Dim ate As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        While DateTime.Now < ate
            Try
                Dim el As IWebElement = predElemento(_driver)
                If el IsNot Nothing Then Return el
            Catch : End Try
            Threading.Thread.Sleep(POLL_MS)
        End While
        Throw New WebDriverTimeoutException($"Timeout ({timeoutSeg}s) aguardando elemento.")
    End Function

    Private Sub EsperarPaginaFap()
        ' The readyState wait ignores its timeout, but the element wait throws, so a page without
        ' the year input ends ColetarFap through its outer Catch.
        AguardarReady(TimeoutCertificadoSeg)
        AteElemento(TimeoutCertificadoSeg, Function(d) ElementoPorId(ID_VIG_INPUT))
    End Sub

    ' ========================================================================
    '  CNPJ raiz (#cnpjRaiz) — digita os 8 dígitos para habilitar os estabs
    ' ========================================================================
    Private Sub PreencherCnpjRaiz(raiz8 As String)
        ' Throws rather than returning, so callers decide whether a missing field aborts the run
        ' (year loop) or is ignored (recovery path).
        Dim el As IWebElement = ElementoPorId(ID_RAIZ)
        If el Is Nothing Then Throw New NoSuchElementException("Campo 'CNPJ Raiz' (#cnpjRaiz) não encontrado.")

        ' Via teclado real: garante que o componente revele os inputs
        ' dos estabelecimentos.
        Try
            el.Click()
            el.SendKeys(Keys.Control & "a")
            el.SendKeys(Keys.Delete)
            el.SendKeys(raiz8)
        Catch : End Try

        ' Retorno à robustez: se o teclado não pegou, força via nativeInputValueSetter.
        Try
            ' Compares digits only, so a field that masks the value as "11.111.111" still counts
            ' as filled with "11111111".
            If SomenteDigitos(el.GetAttribute("value")) <> raiz8 Then
                SetValorInput(el, raiz8)
            End If
        Catch
            ' When reading the value fails the setter is forced directly; an exception from
            ' SetValorInput here is not caught and reaches the caller.
            SetValorInput(el, raiz8)
        End Try

        ' Input, change and blur are fired in every case, after keyboard or setter, so the page
        ' reacts to the new root.
        DispararChangeBlur(el)
    End Sub

    ' =================================================================
    ' Aguarda a lista de estabelecimentos efetivamente carregar (mesma
    ' quantidade lida em leituras consecutivas) ou expirar o timeout.
    ' =================================================================
    Private Function EsperarEstabelecimentos(timeoutSeg As Integer) As List(Of String)
        ' Returns a list only after three consecutive reads with the same non-zero count (the
        ' first read records it, two more must match); only the count is compared, not the texts.
        ' Timeout or cancel returns an empty list even if items were seen.
        Dim encontrados As New List(Of String)
        Dim ate As DateTime = DateTime.Now.AddSeconds(timeoutSeg)
        Dim ultimoQtd As Integer = -1
        Dim estavel As Integer = 0

        ' abre o combo uma vez no começo (após o CNPJ raiz ser preenchido)
        ' e fecha ao sair — não mantém aberto enquanto preenche outros campos.
        GarantirComboAberto(ID_EST_CONT, ID_EST_INPUT)
        While DateTime.Now < ate
            If _cancelado Then Exit While

            Dim visiveis As List(Of String) = LerEstabelecimentosAbertos()
            If visiveis.Count > 0 Then
                If visiveis.Count = ultimoQtd Then
                    estavel += 1
                    ' Reached on the third equal read, e.g. counts 4, 4, 4 over about two poll
                    ' intervals; a read of 4, 5, 5, 5 needs four reads because the change resets
                    ' the counter.
                    If estavel >= 2 Then encontrados = visiveis : Exit While  ' leituras estáveis
                Else
                    estavel = 0
                    ultimoQtd = visiveis.Count
                End If
            Else
                ' combo pode ter fechado — reabre
                GarantirComboAberto(ID_EST_CONT, ID_EST_INPUT)
            End If
            Threading.Thread.Sleep(POLL_MS)
        End While

        ' fecha o combo antes de retornar — não interfere nos passos seguintes
        FecharCombo(ID_EST_INPUT)
        Return encontrados
    End Function

    ' =================================================================
    ' Lê o texto dos estabelecimentos visíveis no painel aberto do combo.
    ' =================================================================
    Private Function LerEstabelecimentosAbertos() As List(Of String)
        ' The scan covers the items (.br-item) of the establishments combo only: over the whole
        ' document it also took the combos, the result card and the messages as establishments.
        ' Any visible item whose text holds eleven or more digits is collected, and duplicate
        ' texts are dropped.
        ' Character 1 is the separator because the labels can contain commas, spaces and dashes.
        Dim lista As New List(Of String)
        Try
            Dim s As String = Convert.ToString(CType(_driver, IJavaScriptExecutor).ExecuteScript(
            "var out=[];" &
            "var cands=document.querySelectorAll('#" & ID_EST_CONT & " .br-item');" &
            "for(var i=0;i<cands.length;i++){var e=cands[i]; " &
            "if(e.offsetParent===null) continue; " &
            " var t=(e.textContent||'').replace(/\s+/g,' ').trim(); " &
            " var dd=t.replace(/\D/g,''); " &
            " if(dd.length>=11 && e.children.length<=3){ if(out.indexOf(t)<0) out.push(t); }}" &
            "return out.join(String.fromCharCode(1));"))
            ' Chr(1) matches the separator used by the script; entries are trimmed and
            ' deduplicated again. Any script failure leaves the list empty, which callers treat
            ' like a list not loaded yet.
            If s <> "" Then
                For Each p As String In s.Split(Chr(1))
                    Dim v = p.Trim()
                    If v <> "" AndAlso Not lista.Contains(v) Then lista.Add(v)
                Next
            End If
        Catch : End Try
        Return lista
    End Function

    ' ========================================================================
    '  Vigência
    ' ========================================================================
    ' ============================================================
    ' ROUND ROBIN — combo de vigência: clique humano + teclado.
    ' Várias estratégias alternadas, confirmando a cada uma. O log
    ' [teste] descreve o que é clicado, o que falhou e o que
    ' confirmou primeiro.
    ' ============================================================
    Private Function SelecionarVigencia(vig As String) As Boolean
        ' Up to three rounds of four methods each ("tecla", "click", "actions", "js"); each method
        ' reopens the combo and waits up to 2.5 s for confirmation, so a year that never confirms
        ' costs dozens of seconds before the final check.
        Dim alvoDig As String = SomenteDigitos(vig)

        For tentativa As Integer = 1 To 3
            If _cancelado Then Return False

            For Each metodo In {"tecla", "click", "actions", "js"}
                If _cancelado Then Return False
                GarantirComboAberto(ID_VIG_CONT, ID_VIG_INPUT)
                ' The diagnostic runs only on the first method of the first year handled by this
                ' instance and writes a file before selection continues.
                If Not _diagFeito Then
                    DiagnosticarCombo()
                    _diagFeito = True
                End If

                If metodo = "tecla" Then
                    ' The keyboard method types the year and presses Down then Enter without
                    ' looking for an option element first.
                    TentarTeclado(ID_VIG_INPUT, vig)
                Else
                    ' Exact-text search over visible elements of the whole page, waiting up to 6
                    ' s; a missing option skips only this method, not the round.
                    Dim opt As IWebElement = EsperarOpcaoPorTexto(vig, 6)
                    If opt Is Nothing Then
                        RegistrarLog($"[teste] t{tentativa}/{metodo}: opção '{vig}' não surgiu na lista.")
                        Continue For
                    End If
                    RegistrarLog($"[teste] t{tentativa}/{metodo}: opção → {DescreveElemento(opt)}")
                    Try
                        Rolar(opt)
                        Select Case metodo
                            Case "click" : opt.Click()
                            ' Call is needed in Visual Basic to invoke a method directly on a New
                            ' expression; MoveToElement plus Click issues the click at the
                            ' element's position through the Actions API.
                            Case "actions" : Call New Actions(_driver).MoveToElement(opt).Click().Perform()
                            Case "js" : DispararClickItem(opt)
                        End Select
                    Catch ex As Exception
                        RegistrarLog($"[teste] t{tentativa}/{metodo}: erro no clique: {ex.Message}")
                    End Try
                End If

                ' Confirmation comes from VigenciaConfirmada, which reads the input value or the
                ' closed combo's text, not from whether the click itself succeeded.
                If EsperaConfirmacao(alvoDig, 2.5) Then
                    RegistrarLog($"[teste] vigência {vig} CONFIRMADA (método '{metodo}').")
                    Return True
                End If
            Next
            RegistrarLog($"[teste] tentativa {tentativa}: nenhum método confirmou a vigência {vig}.")
        Next

        ' One last check after every method failed, so a selection that landed late is still
        ' reported as applied.
        Return VigenciaConfirmada(alvoDig)
    End Function

    ' Garante combo aberto. Tenta seta; fallback: clica input (abre ao focar)
    Private Sub GarantirComboAberto(contId As String, inputId As String)
        ' Returns at once when the container is missing or already reports aria-expanded="true";
        ' otherwise clicks the arrow button, falling back to an Actions click, and clicks the
        ' input only when no button is found.
        Dim cont As IWebElement = ContainerPorId(contId)
        If cont Is Nothing Then Return
        Try
            If String.Equals(cont.GetAttribute("aria-expanded"), "true", StringComparison.OrdinalIgnoreCase) Then Return
        Catch
        End Try
        Try
            Dim btn = cont.FindElement(By.CssSelector(".br-input button"))
            Rolar(btn)
            Try
                btn.Click()
            Catch
                Try
                    Call New Actions(_driver).MoveToElement(btn).Click().Perform()
                Catch
                End Try
            End Try
        Catch
            Try : ElementoPorId(inputId).Click() : Catch : End Try
        End Try
        ' ContainerPorId may return Nothing inside the predicate; the resulting exception counts
        ' as false. If the component never sets aria-expanded this wait costs the full 5 s on
        ' every call.
        AteBooleanoOuIgnora(5, Function(d) String.Equals(ContainerPorId(contId).GetAttribute("aria-expanded"), "true", StringComparison.OrdinalIgnoreCase))
        Threading.Thread.Sleep(150)
    End Sub

    ' Aguarda o item ficar visível (vigência)
    Private Function EsperarOpcaoPorTexto(texto As String, segundos As Integer) As IWebElement
        ' Polls the exact-text search every POLL_MS until the deadline and makes one last search
        ' after it, so zero seconds still performs one lookup.
        Dim fim As DateTime = DateTime.Now.AddSeconds(segundos)
        While DateTime.Now < fim
            If _cancelado Then Return Nothing
            Dim el = AcharOpcaoPorTexto(texto)
            If el IsNot Nothing Then Return el
            Threading.Thread.Sleep(POLL_MS)
        End While
        Return AcharOpcaoPorTexto(texto)
    End Function

    ' Aguarda a confirmação da vigência
    Private Function EsperaConfirmacao(alvoDig As String, segundos As Double) As Boolean
        ' Polls every 150 ms, faster than POLL_MS, with one last check after the deadline;
        ' cancellation returns false immediately.
        Dim fim As DateTime = DateTime.Now.AddSeconds(segundos)
        While DateTime.Now < fim
            If _cancelado Then Return False
            If VigenciaConfirmada(alvoDig) Then Return True
            Threading.Thread.Sleep(150)
        End While
        Return VigenciaConfirmada(alvoDig)
    End Function

    ' Descrição curta do elemento para log de diagnóstico
    Private Function DescreveElemento(el As IWebElement) As String
        ' Outer HTML is cut to 300 characters to keep log lines short; any failure yields the
        ' fixed "(indisponível)" text instead of an exception.
        Try
            Dim html As String = ""
            Try : html = Convert.ToString(CType(_driver, IJavaScriptExecutor).ExecuteScript("return arguments[0].outerHTML;", el)) : Catch : End Try
            If html.Length > 300 Then html = html.Substring(0, 300)
            Return el.TagName & "." & el.GetAttribute("class") & " html=" & html
        Catch
            Return "(indisponível)"
        End Try
    End Function

    ' A partir do valor, localiza o MENOR elemento que contém o texto exato e, caso
    ' ele seja um rótulo interno, sobe a cadeia de pais até o proprietário real.
    ' Devolve o elemento já no melhor alvo de clique.
    Private Function AcharOpcaoPorTexto(valor As String) As IWebElement
        Try
            ' The script takes, in document order, the first visible element whose
            ' whitespace-collapsed text equals the value exactly and has at most three children,
            ' then climbs at most five ancestors to one with role=option, tag LI or a class
            ' containing item/option, else returns the leaf.
            Dim r = CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var v=arguments[0];" &
                "var cands=document.querySelectorAll('li,div,span,a,button,p,td,[role=option]');" &
                "var leaf=null;" &
                "for(var i=0;i<cands.length;i++){var e=cands[i]; " &
                "if(e.offsetParent===null) continue; " &
                " var t=(e.textContent||'').replace(/\s+/g,' ').trim(); " &
                " if(t===v && e.children.length<=3){leaf=e; break;}}" &
                "if(!leaf) return null;" &
                "var c=leaf;" &
                "for(var k=0;k<5 && c;k++){ " &
                " var role=c.getAttribute? c.getAttribute('role'):null; " &
                " var cls=(c.className||'')+''; " &
                " if(role==='option' || c.tagName==='LI' || /item|option/i.test(cls)){ return c; } " &
                " c=c.parentElement;}" &
                "return leaf;", valor)
            ' A script result that is not an element, such as null, becomes Nothing for the
            ' callers' polling loops.
            If TypeOf r Is IWebElement Then Return DirectCast(r, IWebElement)
        Catch
        End Try
        Return Nothing
    End Function

    ' Teclado real no input: clica, limpa, digita, espera o dropdown, Down, Enter.
    Private Sub TentarTeclado(inputId As String, vig As String)
        ' Each key step has its own Try, so a failed click or clear still lets the text and
        ' Down/Enter be sent; the 400 ms pause gives the list time to filter before Down picks the
        ' first match.
        Try
            Dim inp As IWebElement = ElementoPorId(inputId)
            If inp Is Nothing Then Return
            Try : inp.Click() : Catch : End Try
            Try : inp.SendKeys(Keys.Control & "a") : inp.SendKeys(Keys.Delete) : Catch : End Try
            Try : inp.SendKeys(vig) : Catch : End Try
            Threading.Thread.Sleep(400)
            Try : inp.SendKeys(Keys.Down) : Catch : End Try
            Threading.Thread.Sleep(150)
            Try : inp.SendKeys(Keys.Enter) : Catch : End Try
            Threading.Thread.Sleep(150)
        Catch
        End Try
    End Sub

    ' ========================================================================
    '  Estabelecimento (CNPJ) — 1 a 1
    ' ========================================================================
    Private Function SelecionarEstabelecimento(valor As String) As Boolean
        ' A value without digits cannot be matched or confirmed, so it fails at once without
        ' touching the page.
        Dim digAlvo As String = SomenteDigitos(valor)
        If digAlvo = "" Then Return False
        Dim txtAlvo As String = valor
        ' The keyboard text is the part before the first " - ": "11.111.111/0001-11 - FILIAL"
        ' gives "11.111.111/0001-11"; the dash inside the CNPJ has no spaces around it, so it is
        ' not a separator.
        Dim sep As Integer = valor.IndexOf(" - ", StringComparison.Ordinal)
        If sep > 0 Then txtAlvo = valor.Substring(0, sep).Trim()

        ' Two rounds; each opens the combo, waits 5 s for an option with the digits, tries the
        ' keyboard if none appears, waits 4 s more, and only then tries the three click methods.
        For tentativa As Integer = 1 To 2
            If _cancelado Then Return False

            ' Confirmação: valor do input = o estabelecimento desejado.
            Dim ja As Func(Of Boolean) = Function() EstabelecimentoConfirmado(digAlvo)

            ' Garante combo aberto (1 vez por tentativa)
            GarantirComboAberto(ID_EST_CONT, ID_EST_INPUT)

            Dim opt As IWebElement = EsperarOpcaoPorDigitos(digAlvo, 5)
            If opt Is Nothing Then
                RegistrarLog($"[estab] t{tentativa}: opção (cnpj {digAlvo}) não surgiu — tentando teclado.")
                TentarTeclado(ID_EST_INPUT, txtAlvo)
                If EsperaCondicao(ja, 2.0) Then RegistrarLog("[estab] selecionado (método 'tecla').") : Return True
                GarantirComboAberto(ID_EST_CONT, ID_EST_INPUT)
                opt = EsperarOpcaoPorDigitos(digAlvo, 4)
                If opt Is Nothing Then Continue For
            End If

            RegistrarLog($"[estab] t{tentativa}: opção → {DescreveElemento(opt)}")
            For Each met In {"click", "actions", "js"}
                If _cancelado Then Return False
                ' The option is searched again before each method because a previous click can
                ' re-render the list; the earlier element is the fallback.
                Dim ch As IWebElement = AcharOpcaoPorDigitos(digAlvo)
                If ch Is Nothing Then ch = opt
                Try
                    Rolar(ch)
                    Select Case met
                        Case "click" : ch.Click()
                        Case "actions" : Call New Actions(_driver).MoveToElement(ch).Click().Perform()
                        Case "js" : DispararClickItem(ch)
                    End Select
                Catch ex As Exception
                    RegistrarLog($"[estab] t{tentativa}/{met}: erro no clique: {ex.Message}")
                End Try

                If EsperaCondicao(ja, 2.0) Then RegistrarLog($"[estab] selecionado (método '{met}')."): Return True
                ' After a method that did not confirm, the combo is reopened so the next method
                ' finds the items visible.
                GarantirComboAberto(ID_EST_CONT, ID_EST_INPUT)
            Next
        Next
        ' Final read after both rounds, so a selection confirmed late still returns True.
        Return EstabelecimentoConfirmado(digAlvo)
    End Function

    ' ============================================================
    ' Localiza, entre os itens do combo de estabelecimentos (na página toda
    ' o primeiro achado era o contêiner do combo), o que contém os dígitos
    ' do estabelecimento e sobe até o proprietário clicável (option/li/item).
    ' ============================================================
    Private Function AcharOpcaoPorDigitos(digitos As String) As IWebElement
        Try
            ' The target digits must appear inside an item's digits, and the item must carry at
            ' least eleven digits; so "11111111000111" matches "11.111.111/0001-11 - FILIAL". The
            ' ancestor climb is the same as in AcharOpcaoPorTexto.
            Dim r = CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var d=arguments[0];" &
                "var cands=document.querySelectorAll('#" & ID_EST_CONT & " .br-item');" &
                "var leaf=null;" &
                "for(var i=0;i<cands.length;i++){var e=cands[i]; " &
                "if(e.offsetParent===null) continue; " &
                " var dd=(e.textContent||'').replace(/\D/g,''); " &
                " if(dd.length>=11 && dd.indexOf(d)>=0 && e.children.length<=3){leaf=e; break;}}" &
                "if(!leaf) return null;" &
                "var c=leaf;" &
                "for(var k=0;k<5 && c;k++){ " &
                " var role=c.getAttribute? c.getAttribute('role'):null; " &
                " var cls=(c.className||'')+''; " &
                " if(role==='option' || c.tagName==='LI' || /item|option/i.test(cls)){ return c; } " &
                " c=c.parentElement;}" &
                "return leaf;", digitos)
            If TypeOf r Is IWebElement Then Return DirectCast(r, IWebElement)
        Catch
        End Try
        Return Nothing
    End Function

    ' Espera até que uma opção com esses dígitos fique visível.
    Private Function EsperarOpcaoPorDigitos(digitos As String, segundos As Integer) As IWebElement
        ' Polls every POLL_MS with one final search after the deadline; cancellation returns
        ' Nothing at once.
        Dim fim As DateTime = DateTime.Now.AddSeconds(segundos)
        While DateTime.Now < fim
            If _cancelado Then Return Nothing
            Dim el = AcharOpcaoPorDigitos(digitos)
            If el IsNot Nothing Then Return el
            Threading.Thread.Sleep(POLL_MS)
        End While
        Return AcharOpcaoPorDigitos(digitos)
    End Function

    ' Valor do input = estabelecimento desejado; ou combo fechado + input com valor.
    Private Function EstabelecimentoConfirmado(alvoDig As String) As Boolean
        ' With eleven or more digits in the input, the answer is containment either way with the
        ' target. With fewer, any non-empty value counts once the container is no longer expanded;
        ' a missing container or an empty value gives False.
        Try
            Dim val As String = ElementoPorId(ID_EST_INPUT).GetAttribute("value")
            Dim vd As String = SomenteDigitos(val)
            If vd.Length >= 11 Then Return vd.Contains(alvoDig) OrElse alvoDig.Contains(vd)
            Dim cont As IWebElement = ContainerPorId(ID_EST_CONT)
            If cont IsNot Nothing AndAlso Not String.Equals(cont.GetAttribute("aria-expanded"), "true", StringComparison.OrdinalIgnoreCase) AndAlso val IsNot Nothing AndAlso val.Trim() <> "" Then Return True
        Catch : End Try
        Return False
    End Function

    ' Aguarda uma condição de teste; respeita cancel.
    Private Function EsperaCondicao(cond As Func(Of Boolean), segundos As Double) As Boolean
        ' Exceptions from the condition count as false; after the deadline the condition is
        ' evaluated once more, and an exception there also yields False.
        Dim fim As DateTime = DateTime.Now.AddSeconds(segundos)
        While DateTime.Now < fim
            If _cancelado Then Return False
            Try
                If cond.Invoke() Then Return True
            Catch
            End Try
            Threading.Thread.Sleep(150)
        End While
        Try
            Return cond.Invoke()
        Catch
            Return False
        End Try
    End Function

    Private Function SelecionarAnoViaJs(ano As String) As String
        Try
            ' The script returns status text rather than throwing: "NAO_ACHOU" when no visible
            ' element has exactly that text, "CLICOU:" with tag and class after firing the pointer
            ' and mouse sequence on it and on an inner label, or "ERRO_JS:" with the message.
            Return Convert.ToString(CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var ano=arguments[0];" &
                "function vis(e){return !!(e && e.offsetParent!==null);}" &
                "var alvo=null;" &
                "var cands=document.querySelectorAll('li,div,span,a,button,p,td,[role=option]');" &
                "for(var i=0;i<cands.length;i++){var e=cands[i]; " &
                " if(!vis(e)) continue; " &
                " var t=(e.textContent||'').replace(/\s+/g,' ').trim(); " &
                " if(t===ano && e.children.length<=3){alvo=e; break;}}" &
                "if(!alvo) return 'NAO_ACHOU';" &
                "alvo.scrollIntoView({block:'center'});" &
                "function fire(el,type){ " &
                "if(!el) return; " &
                "var ev; " &
                " try{ ev=new MouseEvent(type,{bubbles:true,cancelable:true,view:window}); } " &
                " catch(x){ ev=document.createEvent('MouseEvents'); ev.initEvent(type,true,true);} " &
                "  el.dispatchEvent(ev); }" &
                "var seq=['pointerover','mouseover','pointerenter','mousemove','pointerdown','mousedown','focus','pointerup','mouseup','click'];" &
                "seq.forEach(function(tp){ fire(alvo,tp); });" &
                "var lbl=alvo.querySelector('label'); " &
                "if(lbl){ ['mousedown','mouseup','click'].forEach(function(tp){ fire(lbl,tp); }); }" &
                "var inp=alvo.querySelector('input'); " &
                "if(inp){ try{inp.checked=true;}catch(e){} inp.dispatchEvent(new Event('input',{bubbles:true})); inp.dispatchEvent(new Event('change',{bubbles:true})); }" &
                "return 'CLICOU:'+alvo.tagName+'.'+(alvo.className||'(sem-classe)');", ano))
        Catch ex As Exception
            Return "ERRO_JS:" & ex.Message
        End Try
    End Function

    Private Function AcharItemPorTexto(valor As String) As IWebElement
        Try
            ' The value is placed inside single quotes in the XPath, so a value containing an
            ' apostrophe makes the expression invalid; the exception is caught and Nothing
            ' returned.
            Dim xp As String = "//*[normalize-space(.)='" & valor & "' and not(./*)]"
            For Each c As IWebElement In _driver.FindElements(By.XPath(xp))
                Try
                    If c.Displayed Then Return c
                Catch
                End Try
            Next
        Catch : End Try
        Return Nothing
    End Function

    Private Function ForcarDigitar(inputId As String, texto As String) As String
        Try
            ' Values are written through the HTMLInputElement prototype setter, not el.value, so a
            ' value property redefined on the element does not intercept them; each character gets
            ' keydown, keypress, the append, input and keyup, and the final value is returned.
            Return Convert.ToString(CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var el=document.getElementById(arguments[0]); var v=arguments[1];" &
                "if(!el){return 'INPUT_NAO_ENCONTRADO';}" &
                "el.focus();" &
                "var d=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value');" &
                "var setter=(d&&d.set)?d.set:null;" &
                "function setV(val){ if(setter){setter.call(el,val);} else {el.value=val;} }" &
                "setV('');" &
                "el.dispatchEvent(new Event('input',{bubbles:true}));" &
                "for(var i=0;i<v.length;i++){ " &
                " var ch=v.charAt(i); var cc=v.charCodeAt(i); " &
                " el.dispatchEvent(new KeyboardEvent('keydown',{key:ch,keyCode:cc,which:cc,bubbles:true,cancelable:true})); " &
                " el.dispatchEvent(new KeyboardEvent('keypress',{key:ch,keyCode:cc,which:cc,bubbles:true,cancelable:true})); " &
                " setV(el.value+ch); " &
                " el.dispatchEvent(new Event('input',{bubbles:true})); " &
                " el.dispatchEvent(new KeyboardEvent('keyup',{key:ch,keyCode:cc,which:cc,bubbles:true,cancelable:true}));}" &
                "return el.value;", inputId, texto))
        Catch ex As Exception
            Return "ERRO_JS:" & ex.Message
        End Try
    End Function

    Private Function DigitarViaCDP(inputId As String, texto As String) As String
        Try
            ' Returns status strings instead of throwing: "INPUT_NAO_ENCONTRADO",
            ' "CDP_INDISPONIVEL", "ERRO_CDP:" with the message, or the value read back from the
            ' input.
            Dim el As IWebElement = ElementoPorId(inputId)
            If el Is Nothing Then Return "INPUT_NAO_ENCONTRADO"
            Try
                Call New Actions(_driver).MoveToElement(el).Click().Perform()
            Catch
                Try : el.Click() : Catch : End Try
            End Try
            Try : el.SendKeys(Keys.Control & "a") : el.SendKeys(Keys.Delete) : Catch : End Try
            ' The method is looked up by reflection on the runtime driver type; when present it
            ' sends the DevTools Input.insertText command, which inserts the text at the focused
            ' caret without key events.
            Dim mi As System.Reflection.MethodInfo = _driver.GetType().GetMethod("ExecuteCdpCommand")
            If mi Is Nothing Then Return "CDP_INDISPONIVEL"
            Dim args As New Dictionary(Of String, Object) From {{"text", texto}}
            mi.Invoke(_driver, New Object() {"Input.insertText", args})
        Catch ex As Exception
            Return "ERRO_CDP:" & ex.Message
        End Try
        Return LerValor(inputId)
    End Function

    Private Function LerValor(inputId As String) As String
        Try
            ' A missing element makes GetAttribute throw on Nothing, which is caught and returned
            ' as an empty string.
            Return ElementoPorId(inputId).GetAttribute("value")
        Catch
            Return ""
        End Try
    End Function

    Private Sub DiagnosticarCombo()
        ' Collects a plain-text report: whether the driver exposes ExecuteCdpCommand, the year
        ' container's HTML, the input's state flags, the first visible element with text "2026"
        ' with its parent and up to six ancestors, and the visible list elements.
        Dim sb As New Text.StringBuilder

        ' 1) CDP existe neste ChromeDriver?
        Try
            Dim hasCdp As Boolean = (_driver.GetType().GetMethod("ExecuteCdpCommand") IsNot Nothing)
            sb.AppendLine("ExecuteCdpCommand=" & hasCdp.ToString())
            RegistrarLog("[diag] ExecuteCdpCommand=" & hasCdp.ToString())
        Catch ex As Exception
            sb.AppendLine("cdp-check erro: " & ex.Message)
        End Try

        ' 2) Dump HTML do combo de vigência e do item "2026"
        Try
            Dim r = CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var out=[];" &
                "function tag(e){return e?(e.tagName+'.'+(e.className||'(sem-classe)')):'null';}" &
                "var sel=document.getElementById('select-anoVigencia');" &
                "out.push('=== #select-anoVigencia ===');" &
                "out.push(sel?sel.outerHTML:'NULO');" &
                "var inp=document.getElementById('anoVigencia');" &
                "out.push('=== input ===');" &
                "out.push(inp?('value=['+inp.value+'] readOnly='+inp.readOnly+' disabled='+inp.disabled+' aria-autocomplete='+inp.getAttribute('aria-autocomplete')):'NULO');" &
                "var alvo=null,cands=document.querySelectorAll('li,div,span,a,button,p,td,[role=option]');" &
                "for(var i=0;i<cands.length;i++){var e=cands[i]; if(e.offsetParent===null) continue; var t=(e.textContent||'').replace(/\s+/g,' ').trim(); if(t==='2026' && e.children.length<=3){alvo=e; break;}}" &
                "out.push('=== elemento com texto 2026 ===');" &
                "if(alvo){ out.push('alvo: '+tag(alvo)); out.push(alvo.outerHTML); " &
                " out.push('--- pai ---'); out.push(alvo.parentElement?alvo.parentElement.outerHTML:'sem pai'); " &
                " var p=alvo,ch=[]; for(var k=0;k<6&&p;k++){ch.push(tag(p)); p=p.parentElement;} out.push('cadeia: '+ch.join(' > ')); }" &
                "else { out.push('NAO_ACHOU_2026'); }" &
                "out.push('=== listas/listbox visiveis ===');" &
                "var ls=document.querySelectorAll('.br-list,[role=listbox],.MuiAutocomplete-popper,ul');" &
                "for(var j=0;j<ls.length;j++){ if(ls[j].offsetParent!==null){ out.push(tag(ls[j])+' (filhos='+ls[j].children.length+')'); } }" &
                "return out.join('\n');")
            sb.AppendLine(Convert.ToString(r))
        Catch ex As Exception
            sb.AppendLine("dump erro: " & ex.Message)
            RegistrarLog("[diag] dump erro: " & ex.Message)
        End Try

        ' ----- Grava o diagnóstico em um arquivo (Área de Trabalho) -----
        Try
            ' Written to the Desktop when that path resolves, otherwise to the temp folder; the
            ' same file name is overwritten on each run, and the content is text despite the .html
            ' extension.
            Dim nome As String = "fap_diag.html"
            Dim destino As String = ""
            Try
                Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                If Not String.IsNullOrEmpty(desktop) Then destino = Path.Combine(desktop, nome)
            Catch
            End Try
            If String.IsNullOrEmpty(destino) Then destino = Path.Combine(Path.GetTempPath(), nome)
            System.IO.File.WriteAllText(destino, sb.ToString(), System.Text.Encoding.UTF8)
            RegistrarLog("[diag] arquivo gravado em: " & destino & "  → ENVIE este arquivo")
        Catch ex As Exception
            RegistrarLog("[diag] falha ao gravar arquivo: " & ex.Message)
        End Try
    End Sub

    ' ============================================================
    ' ABRE O COMBO se os itens não estiverem visíveis: tenta a seta
    ' primeiro; se falhar, clica no input (foco abre o combo).
    ' ============================================================
    Private Sub AbrirComboToggle(contId As String, inputId As String)
        ' Unlike GarantirComboAberto, this decides by visible items (ItensVisiveis) rather than
        ' aria-expanded, clicks through Actions first with Clicar as fallback, and waits up to 6
        ' s.
        Dim cont As IWebElement = ContainerPorId(contId)
        If cont Is Nothing Then Return
        If ItensVisiveis(cont) Then Return
        Try
            Dim btn = cont.FindElement(By.CssSelector(".br-input button"))
            Rolar(btn)
            Try
                Call New Actions(_driver).MoveToElement(btn).Click().Perform()
            Catch
                Clicar(btn)
            End Try
        Catch
            Try
                Clicar(ElementoPorId(inputId))
            Catch
            End Try
        End Try
        AteBooleanoOuIgnora(6, Function(d) ItensVisiveis(ContainerPorId(contId)))
        Threading.Thread.Sleep(150)
    End Sub

    ' Procura, nas listas .br-list visíveis, o item cujo texto ou dígitos
    ' correspondem ao valor.
    Private Function AcharItemNaLista(valor As String) As IWebElement
        ' Only visible .br-list elements are searched; text matches by equality or containment
        ' either way after NormalizarChave, and digits are compared only when the target has at
        ' least four.
        Dim alvoTxt As String = NormalizarChave(valor)
        Dim alvoDig As String = SomenteDigitos(valor)
        For Each l As IWebElement In _driver.FindElements(By.CssSelector(".br-list"))
            Dim vis As Boolean = False
            Try
                vis = l.Displayed
            Catch
            End Try
            If vis Then
                For Each it As IWebElement In l.FindElements(By.CssSelector(".br-item"))
                    Try
                        Dim txt As String = NormalizarChave(it.Text)
                        ' Containment in both directions means an item whose normalized text is
                        ' empty matches any value, since every string contains the empty string.
                        If txt = alvoTxt OrElse txt.Contains(alvoTxt) OrElse alvoTxt.Contains(txt) Then Return it
                        If alvoDig.Length >= 4 Then
                            Dim dig As String = SomenteDigitos(it.Text)
                            If dig = alvoDig OrElse dig.Contains(alvoDig) Then Return it
                        End If
                    Catch
                    End Try
                Next
            End If
        Next
        Return Nothing
    End Function

    ' ============================================================
    ' Clique preciso no item: tenta Selenium/label e depois dispara
    ' MouseEvent sequence e input change no próprio item para reduzir
    ' diferenças de alvo em frameworks como MUI/BR.
    ' ============================================================
    Private Sub CliqueHumano(it As IWebElement)
        ' Prefers an inner label as click target; FindElement throws when there is none, which
        ' leaves the item itself. The JS reinforcement at the end always targets the item, so it
        ' may receive a second click.
        If it Is Nothing Then Return

        Dim alvoFinal As IWebElement = it
        Try
            Dim lbl = it.FindElement(By.CssSelector("label"))
            If lbl IsNot Nothing Then alvoFinal = lbl
        Catch
        End Try

        Try
            Call New Actions(_driver).MoveToElement(alvoFinal).Click().Perform()
        Catch
            Try
                alvoFinal.Click()
            Catch
            End Try
        End Try

        DispararClickItem(it)
    End Sub

    ' Seleção direta pelo teclado no input (digita o valor, ArrowDown, Enter).
    Private Sub SelecionarPorTeclado(inputId As String, valor As String)
        ' Unlike TentarTeclado, one Try wraps all steps, so the first failing key stops the rest
        ' of the sequence.
        Dim inp As IWebElement = ElementoPorId(inputId)
        If inp Is Nothing Then Return
        Try
            inp.Click()
            inp.SendKeys(Keys.Control & "a")
            inp.SendKeys(Keys.Delete)
            inp.SendKeys(valor)
            Threading.Thread.Sleep(POLL_MS)
            inp.SendKeys(Keys.ArrowDown)
            Threading.Thread.Sleep(120)
            inp.SendKeys(Keys.Enter)
        Catch : End Try
    End Sub

    Private Function VigenciaConfirmada(alvoDig As String) As Boolean
        ' valor do input presente e coerente
        Try
            ' First test: the input holds at least four digits and they contain, or are contained
            ' in, the target; "2024" in the input confirms target "2024", while a partial "20"
            ' does not pass the length check.
            Dim v As String = SomenteDigitos(ElementoPorId(ID_VIG_INPUT).GetAttribute("value"))
            If v.Length >= 4 AndAlso (v.Contains(alvoDig) OrElse alvoDig.Contains(v)) Then Return True
        Catch : End Try
        ' dropdown da vigência fechado com o texto desejado
        Try
            Dim cont As IWebElement = ContainerPorId(ID_VIG_CONT)
            ' Second test: the panel shows no visible items and the container's visible text
            ' includes the target digits, which covers components that show the choice as text
            ' rather than in the input value.
            If cont IsNot Nothing AndAlso Not ItensVisiveis(cont) AndAlso SomenteDigitos(cont.Text).Contains(alvoDig) Then Return True
        Catch : End Try
        Return False
    End Function

    ' ========================================================================
    '  Utilitários
    ' ========================================================================
    Private Function ElementoPorId(id As String) As IWebElement
        ' Among elements sharing the id, the first displayed one wins; otherwise the first one
        ' found, or Nothing when none exists.
        Dim els As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.Id(id))
        For Each e As IWebElement In els
            Try
                If e.Displayed Then Return e
            Catch
            End Try
        Next
        If els.Count > 0 Then Return els(0)
        Return Nothing
    End Function

    ' Localiza o contêiner do combo pelo id (mesma busca de ElementoPorId).
    Private Function ContainerPorId(id As String) As IWebElement
        Return ElementoPorId(id)
    End Function

    ''' <summary>
    ''' Returns the first non-empty set from four sources in order: .br-list .br-item inside the
    ''' container, .br-item inside it, the list named by the input's aria-controls or aria-owns,
    ''' then the first visible .br-list on the page. Items may be hidden; callers test Displayed.
    ''' </summary>
    Private Function ItensDe(cont As IWebElement) As List(Of IWebElement)
        Dim itens As New List(Of IWebElement)
        If cont Is Nothing Then Return itens

        ' Layout FAP (Vue BR): as opções ficam em .br-list .br-item. Versão
        ' leve deste componente: itens-folha .br-item diretamente no contêiner.
        Try
            For Each e As IWebElement In cont.FindElements(By.CssSelector(".br-list .br-item"))
                itens.Add(e)
            Next
        Catch : End Try
        If itens.Count = 0 Then
            Try
                For Each e As IWebElement In cont.FindElements(By.CssSelector(".br-item"))
                    itens.Add(e)
                Next
            Catch : End Try
        End If
        If itens.Count > 0 Then Return itens

        ' Outras montagens: a lista aberta é indicada pelo input via
        ' aria-controls/aria-owns. Lê esse vínculo e confina os itens à lista correta.
        Try
            Dim inp As IWebElement = cont.FindElement(By.CssSelector("input"))
            Dim listaId As String = PrimeiroNaoVazio(
                inp.GetAttribute("aria-controls"),
                inp.GetAttribute("aria-owns"))
            If Not String.IsNullOrEmpty(listaId) Then
                Dim listas As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.Id(listaId))
                If listas.Count > 0 Then
                    For Each e As IWebElement In listas(0).FindElements(By.CssSelector(".br-item"))
                        itens.Add(e)
                    Next
                End If
            End If
        Catch : End Try
        If itens.Count > 0 Then Return itens

        ' Fallback: primeira .br-list visível da página (único combo aberto).
        Try
            For Each l As IWebElement In _driver.FindElements(By.CssSelector(".br-list"))
                Dim vis As Boolean = False
                Try : vis = l.Displayed : Catch : End Try
                If vis Then
                    For Each e As IWebElement In l.FindElements(By.CssSelector(".br-item"))
                        itens.Add(e)
                    Next
                    If itens.Count > 0 Then Exit For
                End If
            Next
        Catch : End Try
        Return itens
    End Function

    ''' <summary>
    ''' Returns the first argument that is not null or whitespace, trimmed; an empty string when all
    ''' are blank.
    ''' </summary>
    Private Function PrimeiroNaoVazio(ParamArray valores() As String) As String
        For Each v As String In valores
            If Not String.IsNullOrWhiteSpace(v) Then Return v.Trim()
        Next
        Return ""
    End Function

    Private Function ItensVisiveis(cont As IWebElement) As Boolean
        ' True as soon as one item from ItensDe is displayed; a Nothing container gives an empty
        ' list and so False.
        For Each e As IWebElement In ItensDe(cont)
            Try
                If e.Displayed Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    Private Sub TentarAbrir(contId As String, inputId As String)
        ' A single attempt with no wait afterwards; the selector also accepts a button.br-button,
        ' and the input is clicked when no button is found.
        Dim cont As IWebElement = ContainerPorId(contId)
        If cont Is Nothing OrElse ItensVisiveis(cont) Then Return
        Try
            Dim btn = cont.FindElement(By.CssSelector(".br-input button, button.br-button"))
            Rolar(btn)
            Clicar(btn)
        Catch
            Try
                Dim inp = ElementoPorId(inputId)
                Rolar(inp)
                Clicar(inp)
            Catch
            End Try
        End Try
    End Sub

    ' Garante que o dropdown do combo esteja aberto: alterna entre clicar na
    ' seta (tentativas ímpares) e no input (tentativas pares) até os itens
    ' ficarem visíveis.
    Private Sub AbrirCombo(contId As String, inputId As String)
        ' Throws if the container does not appear within TimeoutPadraoSeg; otherwise up to three
        ' attempts, arrow on the first and third and input on the second, each waiting 5 s for
        ' visible items, and returns quietly even if all fail.
        Dim cont As IWebElement = AteElemento(TimeoutPadraoSeg, Function(d) ContainerPorId(contId))
        If ItensVisiveis(cont) Then Return
        For tentativa As Integer = 1 To 3
            If tentativa Mod 2 = 1 Then
                Try
                    Dim btn = cont.FindElement(By.CssSelector(".br-input button, button.br-button"))
                    Rolar(btn)
                    Clicar(btn)
                Catch
                    Try : Clicar(ElementoPorId(inputId)) : Catch : End Try
                End Try
            Else
                Try
                    Dim inp As IWebElement = ElementoPorId(inputId)
                    Rolar(inp)
                    Clicar(inp)
                Catch
                End Try
            End If
            Try
                AteBooleano(5, Function(d) ItensVisiveis(ContainerPorId(contId)))
                Exit For
            Catch ex As WebDriverTimeoutException
            End Try
        Next
    End Sub

    Private Sub FecharCombo(inputId As String)
        ' Any failure, including a missing input, is ignored so closing never interrupts the
        ' caller.
        Try : ElementoPorId(inputId).SendKeys(Keys.Escape) : Catch : End Try
    End Sub

    Private Function LerOpcoes(contId As String, inputId As String) As List(Of String)
        Dim anos As New List(Of String)

        Try
            ' The combo is opened so its options are rendered as visible elements before the scan.
            GarantirComboAberto(contId, inputId)
            Threading.Thread.Sleep(POLL_MS)

            ' The scan covers the whole document, not only the container: any visible text that is
            ' exactly a four-digit year starting with 20, in an element with at most two children,
            ' is collected once; the window filter in ColetarFap then narrows the result.
            Dim ret As String = Convert.ToString(CType(_driver, IJavaScriptExecutor).ExecuteScript(
            "var anos=[];" &
            "var cands=document.querySelectorAll('li,div,span,a,p,td,[role=option]');" &
            "for(var i=0;i<cands.length;i++){var e=cands[i]; " &
            "if(e.offsetParent===null) continue; " &
            " var t=(e.textContent||'').replace(/\s+/g,' ').trim(); " &
            " if(/^20\d{2}$/.test(t) && e.children.length<=2){ " &
            "if(anos.indexOf(t)<0) anos.push(t); }}" &
            "return anos.join(',');"))
            If ret <> "" Then
                For Each p As String In ret.Split(","c)
                    Dim v = p.Trim()
                    If v <> "" AndAlso Not anos.Contains(v) Then anos.Add(v)
                Next
            End If
        Catch : End Try
        ' Closed in every case, including after a failed read, so the next step starts with the
        ' panel shut.
        Try : FecharCombo(inputId) : Catch : End Try

        Return anos
    End Function

    ' ===============================================================
    ' Seleciona um ITEM do combo BR pelo valor (texto ou CNPJ).
    ' Abre o dropdown se fechado; digita no input para filtrar; confirma
    ' com ArrowDown/Enter e, se não confirmar, clica no item visível.
    ' ===============================================================
    Private Sub Selecionar(contId As String, inputId As String, valor As String)
        ' ---- PREPARO DO CONTÊINER ----
        Dim cont As IWebElement = AteElemento(TimeoutPadraoSeg, Function(d) ContainerPorId(contId))
        ' Generic select: opens the combo, types the value, forces it through the setter if typing
        ' did not take, waits up to 8 s for items, confirms with ArrowDown and Enter, and falls
        ' back to clicking a matching or sole item. It throws only when no item was found and
        ' nothing confirmed.
        Dim alvoTxt As String = NormalizarChave(valor)
        Dim alvoDig As String = SomenteDigitos(valor)

        ' ---- TENTATIVAS DE ABRIR ----
        TentarAbrir(contId, inputId)
        Threading.Thread.Sleep(150)

        ' ---- DIGITA O VALOR NO INPUT ----
        Dim inp As IWebElement = ElementoPorId(inputId)
        ' The container wait above throws on timeout; a missing input after that is reported with
        ' its id.
        If inp Is Nothing Then Throw New NoSuchElementException($"Input '{inputId}' não encontrado.")
        Try
            Clicar(inp)
            inp.SendKeys(Keys.Control & "a")
            inp.SendKeys(Keys.Delete)
            inp.SendKeys(valor)
        Catch : End Try
        ' fallback imediato — escreve via setter nativo + dispara
        ' input/change para o v-model capturar (como o SetValorInput).
        If Not InputContemTexto(inputId, valor) Then
            ' The input is looked up again because the typing above may have re-rendered it.
            Dim inpFb As IWebElement = ElementoPorId(inputId)
            If inpFb IsNot Nothing Then SetValorInput(inpFb, valor)
        End If

        ' espera resultados da filtragem (ou a lista abrir)
        AteBooleanoOuIgnora(8, Function(d) ItensVisiveis(ContainerPorId(contId)))
        Threading.Thread.Sleep(POLL_MS)

        ' ---- SELEÇÃO QUE O COMPONENTE RECONHECE: teclado real na caixa ----
        ' A confirmação confere o valor do input com o texto/dígitos desejados.
        Dim inpSel As IWebElement = ElementoPorId(inputId)
        If inpSel IsNot Nothing Then
            Try
                inpSel.SendKeys(Keys.ArrowDown)
                Threading.Thread.Sleep(120)
                inpSel.SendKeys(Keys.Enter)
            Catch : End Try
        End If
        Threading.Thread.Sleep(200)

        ' ---- FALLBACK DE CLIQUE/FECHAMENTO ----
        If Not SelecaoConfirmada(inputId, alvoTxt, alvoDig) Then
            ' Não conseguiu confirmar via teclado; tenta clique no item visível
            Dim it As IWebElement = AcharItem(cont, alvoTxt)
            ' When no item matches by text but exactly one is listed, that item is taken, which
            ' fits a list already filtered down by the typed value.
            If it Is Nothing Then
                Dim visiveis As List(Of IWebElement) = ItensDe(cont)
                If visiveis.Count = 1 Then it = visiveis(0)
            End If
            ' Both calls run only when an item exists; the colon joins them under the same If.
            If it IsNot Nothing Then Rolar(it) : CliqueHumano(it)
            ' Stops waiting when the selection confirms or the panel closes, whichever comes
            ' first; a closed panel is accepted even without confirmation.
            AteBooleanoOuIgnora(TimeoutPadraoSeg, Function(d) SelecaoConfirmada(inputId, alvoTxt, alvoDig) OrElse Not ItensVisiveis(ContainerPorId(contId)))
            If it Is Nothing AndAlso Not SelecaoConfirmada(inputId, alvoTxt, alvoDig) Then
                Throw New NoSuchElementException($"Opção '{valor}' não encontrada em '{contId}'.")
            End If
        End If
    End Sub

    Private Function InputContemTexto(inputId As String, valor As String) As Boolean
        Try
            Dim inp As IWebElement = ElementoPorId(inputId)
            ' Text is checked one way (value contains target) after NormalizarChave, then digits
            ' one way; an empty or missing value gives False.
            Dim v As String = inp.GetAttribute("value")
            If String.IsNullOrEmpty(v) Then Return False
            Dim alvoTxt As String = NormalizarChave(valor)
            Dim valTxt As String = NormalizarChave(v)
            If alvoTxt <> "" AndAlso valTxt.Contains(alvoTxt) Then Return True
            Dim alvoDig As String = SomenteDigitos(valor)
            Dim valDig As String = SomenteDigitos(v)
            Return alvoDig <> "" AndAlso valDig.Contains(alvoDig)
        Catch
            Return False
        End Try
    End Function

    ' Considera selecionado quando o valor alimentado no input de busca
    ' corresponde ao texto ou aos dígitos desejados.
    Private Function SelecaoConfirmada(inputId As String, alvoTxt As String, alvoDig As String) As Boolean
        ' Containment is checked both ways, so a non-empty value confirms whenever the target text
        ' is empty; digit matching only applies when the target has at least four digits.
        Try
            Dim v As String = ElementoPorId(inputId).GetAttribute("value")
            Dim vt As String = NormalizarChave(v)
            If vt <> "" AndAlso (vt.Contains(alvoTxt) OrElse alvoTxt.Contains(vt)) Then Return True
            Dim vd As String = SomenteDigitos(v)
            If vd <> "" AndAlso alvoDig.Length >= 4 AndAlso (vd.Contains(alvoDig) OrElse alvoDig.Contains(vd)) Then Return True
        Catch : End Try
        Return False
    End Function

    Private Function AcharItem(cont As IWebElement, alvoTxt As String) As IWebElement
        ' Digits are taken from the already normalized target and used only from eight upward, so
        ' short numbers such as years match by text alone.
        Dim alvoDig As String = SomenteDigitos(alvoTxt)
        For Each e As IWebElement In ItensDe(cont)
            Try
                Dim t As String = e.Text
                Dim txt As String = NormalizarChave(t)
                If txt.Contains(alvoTxt) OrElse alvoTxt.Contains(txt) Then Return e
                If alvoDig.Length >= 8 Then
                    Dim d As String = SomenteDigitos(t)
                    If d = alvoDig OrElse d.Contains(alvoDig) Then Return e
                End If
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ' Clique no item do menu: <label> dentro do .br-item, depois o próprio
    ' item; em seguida o reforço de camada JS.
    Private Sub ClicarItem(it As IWebElement)
        If it Is Nothing Then Return
        ' Tries the inner label first and the item second; the JS reinforcement runs whether or
        ' not either click worked.
        Dim ok As Boolean = False
        Try : it.FindElement(By.CssSelector("label")).Click() : ok = True : Catch : End Try
        If Not ok Then
            Try : it.Click() : ok = True : Catch : End Try
        End If
        ' reforço de camada JS
        DispararClickItem(it)
    End Sub

    ' Reforço de camada JS: MouseEvent('click') dentro do .br-item, e dispara
    ' 'input'/'change' no <input> interno para forçar o estado.
    Private Sub DispararClickItem(it As IWebElement)
        Try
            ' Marks an inner input as checked, fires pointerdown, mousedown, mouseup and click on
            ' the label or the item, then the same on the input followed by input and change
            ' events; script errors are ignored.
            CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "var it=arguments[0];" &
                "function fire(el){ if(!el) return; ['pointerdown','mousedown','mouseup','click'].forEach(function(t){ " &
                "  var ev; try{ ev=new MouseEvent(t,{bubbles:true,cancelable:true,view:window}); } " &
                "  catch(e){ ev=document.createEvent('MouseEvents'); ev.initEvent(t,true,true); } " &
                "  el.dispatchEvent(ev); }); }" &
                "var lbl=it.querySelector('label'); var inp=it.querySelector('input');" &
                "if(inp){ try{ inp.checked=true; }catch(e){} }" &
                "fire(lbl||it);" &
                "if(inp){ fire(inp); inp.dispatchEvent(new Event('input',{bubbles:true})); inp.dispatchEvent(new Event('change',{bubbles:true})); }",
                it)
        Catch
        End Try
    End Sub

    Private Function OrdenarVigenciasDesc(vigs As List(Of String)) As List(Of String)
        ' Sorts a copy, newest year first; List.Sort is not stable, so two texts with the same
        ' number may swap places.
        Dim ordenada As New List(Of String)(vigs)
        Try
            ordenada.Sort(Function(a, b) AnoDe(b).CompareTo(AnoDe(a)))
        Catch
        End Try
        Return ordenada
    End Function

    Private Function AnoDe(s As String) As Integer
        Dim v As Integer
        ' All digits of the text are joined before parsing, so "2023/2024" gives 20232024 and
        ' still sorts above either year alone; a digit run too long for Integer gives 0.
        If Integer.TryParse(SomenteDigitos(s), v) Then Return v
        Return 0
    End Function

    ' ========================================================================
    '  Consulta e resultado
    ' ========================================================================
    ' Card na tela antes da consulta (o site o mantém até a resposta chegar).
    Private _cardAnterior As String = ""

    Private Sub ClicarConsultar()
        ' Throws a timeout when no Consultar button appears; ColetarFap catches it per
        ' establishment.
        Dim btn As IWebElement = AteElemento(TimeoutPadraoSeg, Function(d) AcharBotaoConsultar(d))
        Dim card As IWebElement = _driver.FindElements(By.Id("grid-fap")).FirstOrDefault()
        ' Empty when no card is on screen, so any card that appears afterwards differs from the
        ' snapshot.
        _cardAnterior = If(card Is Nothing, "", card.GetAttribute("outerHTML"))
        Rolar(btn)
        Clicar(btn)
    End Sub

    Private Function AcharBotaoConsultar(d As IWebDriver) As IWebElement
        ' translate lowercases only the letters of "CONSULTAR", enough to match the caption in any
        ' case; a candidate must be both displayed and enabled.
        Dim vis As ReadOnlyCollection(Of IWebElement) = d.FindElements(By.XPath("//button[contains(@class,'br-button')][contains(translate(normalize-space(.),'CONSULTAR','consultar'),'consultar')]"))
        For Each e As IWebElement In vis
            Try
                If e.Displayed AndAlso e.Enabled Then Return e
            Catch
            End Try
        Next
        ' Fallback for a primary submit button whose caption did not match; here only visibility
        ' is checked.
        vis = d.FindElements(By.CssSelector("button.br-button.primary[type='submit']"))
        For Each e As IWebElement In vis
            Try
                If e.Displayed Then Return e
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ' ---- Aguarda resultado OU mensagem de estabelecimento inexistente ----
    ' Retorna True se houve resultado (grid-fap carregado); False se o site
    ' acusou "inexistente"/"não constante".
    Private Function EsperarResultadoOuErro(estabEsperado As String) As Boolean
        ' A card is accepted only when the digits of its first span.label match the target by
        ' containment either way, so a card left over from the previous establishment is not
        ' taken; nor, until the timeout, the card shown before Consultar (the same establishment
        ' in the previous vigência). If the target has no digits, any card is accepted.
        AguardarReady(TimeoutPadraoSeg)
        ' Polls every POLL_MS until TimeoutPadraoSeg; only the first span.label inside the first
        ' #grid-fap is compared with the target digits.
        Dim digAlvo As String = SomenteDigitos(estabEsperado)
        Dim fim As DateTime = DateTime.Now.AddSeconds(TimeoutPadraoSeg)
        While DateTime.Now < fim
            If _cancelado Then Return False

            ' Sucesso: #grid-fap aparece e o CNPJ do card bate com o definido
            ' (descarta resíduo da consulta anterior).
            Try
                Dim grids As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.Id("grid-fap"))
                If grids.Count > 0 Then
                    Dim labs As ReadOnlyCollection(Of IWebElement) = grids(0).FindElements(By.CssSelector("span.label"))
                    If labs.Count > 0 Then
                        Dim cnpj As String = SomenteDigitos(labs(0).Text)
                        If (String.IsNullOrEmpty(digAlvo) OrElse
                           cnpj.Contains(digAlvo) OrElse digAlvo.Contains(cnpj)) AndAlso
                           grids(0).GetAttribute("outerHTML") <> _cardAnterior Then
                            ' A short pause before returning lets the new card finish rendering
                            ' before ParsearResultado reads it.
                            Threading.Thread.Sleep(200)
                            Return True
                        End If
                    End If
                End If
            Catch : End Try

            ' Erro de estabelecimento inexistente/não constante.
            If MensagemInexistente() Then Return False

            Threading.Thread.Sleep(POLL_MS)
        End While

        ' fallback: admite sucesso se já aparecer com CNPJ correto
        Try
            ' After the deadline the card is accepted by digits alone, without comparing it to
            ' _cardAnterior.
            Dim grids As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.Id("grid-fap"))
            If grids.Count > 0 Then
                Dim labs As ReadOnlyCollection(Of IWebElement) = grids(0).FindElements(By.CssSelector("span.label"))
                If labs.Count > 0 Then
                    Dim cnpj As String = SomenteDigitos(labs(0).Text)
                    If String.IsNullOrEmpty(digAlvo) OrElse
                       cnpj.Contains(digAlvo) OrElse digAlvo.Contains(cnpj) Then Return True
                End If
            End If
        Catch : End Try

        Return False
    End Function

    ' varre várias bolhas/alertas procurando o texto "inexistente"
    Private Function MensagemInexistente() As Boolean
        ' Only displayed elements of these selectors are read; the text is lowercased and matched
        ' in accented and unaccented forms of "não constante".
        For Each sel In {".br-message", "[role='alert']", ".feedback", ".alert", ".br-notification"}
            Try
                For Each m As IWebElement In _driver.FindElements(By.CssSelector(sel))
                    Try
                        If m.Displayed Then
                            Dim txt As String = m.Text.ToLowerInvariant()
                            If txt.Contains("inexistente") OrElse txt.Contains("não constante") OrElse txt.Contains("nao constante") Then
                                Return True
                            End If
                        End If
                    Catch : End Try
                Next
            Catch : End Try
        Next
        Return False
    End Function

    Private Function ElementoPorIdSimples(d As IWebDriver, id As String) As IWebElement
        ' Returns the first element with the id whether or not it is displayed, unlike
        ' ElementoPorId.
        Dim list As ReadOnlyCollection(Of IWebElement) = d.FindElements(By.Id(id))
        If list.Count > 0 Then Return list(0)
        Return Nothing
    End Function

    ' ------------------- parse do resultado (via #grid-fap) -----------------
    Private Function ParsearResultado() As FapRegistro
        ' O site renderiza o card dentro do elemento id="grid-fap"; quando achado,
        ' extrai os campos dele. Caso contrário, guarda o HTML bruto.
        Dim grids As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.Id("grid-fap"))
        ' Without a card the record keeps its default zeros and empty strings with only RawHtml
        ' set, and SalvarFap still inserts it.
        If grids.Count > 0 Then Return ParsearCard(grids(0))
        ' ponto de depuração: #grid-fap não foi achado — salva o HTML do resultado
        Dim falha As New FapRegistro() : falha.RawHtml = CapturarRawResultado()
        RegistrarLog("#grid-fap não encontrado — RAW capturado.")
        Return falha
    End Function

    Private Function ParsearCard(grid As IWebElement) As FapRegistro
        Dim r As New FapRegistro()
        ' Raw HTML is stored even when parsing succeeds, so the saved row keeps the card exactly
        ' as it was rendered.
        r.RawHtml = grid.GetAttribute("outerHTML")      ' bloco exato do card

        r.Responsavel = SafeTextEl(grid, ".//span[contains(@class,'text-up-01')]")  ' RESPONSÁVEL
        ' @class='label' requires the class attribute to be exactly "label", so a span with an
        ' extra class is not picked.
        r.CnpjCard = SafeTextEl(grid, ".//span[@class='label']")                    ' CNPJ do card
        Dim vfap As String = SafeTextEl(grid, ".//span[contains(@class,'text-up-04')]")  ' VALOR FAP
        r.ValorFap = ToDecimalBr(vfap)

        ' métricas: cada bloco valor (text-up-03) + rótulo (text-base) na ordem
        ' do HTML. Tipificamos pelo rótulo.
        For Each bloco As IWebElement In grid.FindElements(By.XPath(".//div[contains(@class,'MuiGrid-grid-sm-4')]"))
            Dim numTxt As String = SafeTextEl(bloco, ".//span[contains(@class,'text-up-03')]")
            Dim rotulo As String = SafeTextEl(bloco, ".//span[contains(@class,'text-base')]")
            If rotulo = "" Then Continue For
            ' ToIntBr keeps digits only, so "1.234" becomes 1234 and an empty number text becomes
            ' 0.
            Dim qtd As Integer = ToIntBr(numTxt)
            Dim rotuloUp As String = rotulo.ToUpperInvariant()
            ' After ToUpperInvariant the accented phrase keeps its accents in capital form, so the
            ' literal here is written in uppercase with them.
            If rotuloUp.Contains("(CAT)") OrElse rotuloUp.Contains("COMUNICAÇÃO DE ACIDENTE") Then
                r.QtdCat = qtd
            ElseIf rotuloUp.Contains("(B91)") Then
                r.QtdB91 = qtd
            ElseIf rotuloUp.Contains("(B92)") Then
                r.QtdB92 = qtd
            ElseIf rotuloUp.Contains("(B93)") Then
                r.QtdB93 = qtd
            ElseIf rotuloUp.Contains("(B94)") Then
                r.QtdB94 = qtd
            End If
        Next

        Return r
    End Function

    ' fallback: o HTML do bloco de resultado/grid inteiro (para depuração e
    ' atualização dos seletores caso a interface real seja outra).
    Private Function CapturarRawResultado() As String
        ' Selectors run from the narrowest to body; the first with non-empty outer HTML wins, and
        ' an empty string is returned when none yields any.
        For Each sel In {"#grid-fap", "main", "#conteudo", ".br-card", "#root", "body"}
            Try
                Dim els As ReadOnlyCollection(Of IWebElement) = _driver.FindElements(By.CssSelector(sel))
                If els.Count > 0 Then
                    Dim html As String = els(0).GetAttribute("outerHTML")
                    If Not String.IsNullOrEmpty(html) Then Return html
                End If
            Catch : End Try
        Next
        Return ""
    End Function

    ' ========================================================================
    '  Persistência
    ' ========================================================================
    ' INSERT único da linha (coluna-alvo padrão).
    Private Sub SalvarFap(raiz8 As String, ano As String, estab As String, reg As FapRegistro)
        ' One row per establishment and year; DT_COLETA comes from the SQL Server clock, and the
        ' table has no uniqueness rule, so repeated runs append new rows.
        Dim sql As String = "INSERT INTO ESOCIAL_FAP_COLETA " &
            "(DT_COLETA, CNPJ_RAIZ, ANO_VIGENCIA, ESTABELECIMENTO, CNPJ_CARD, RESPONSAVEL,  VALOR_FAP, QTD_CAT, QTD_B91, QTD_B92, QTD_B93, QTD_B94, RAW_HTML) " &
            "VALUES (GETDATE(), @RAIZ, @ANO, @ESTAB, @CNPJ, @RESP, @FAP, @CAT, @B91, @B92, @B93, @B94, @RAW)"
        ' A connection is opened per insert and disposed at once, so no connection is held while
        ' the browser waits.
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.Parameters.Add("@RAIZ", SqlDbType.VarChar, 8).Value = raiz8
                ' Only the digits of the year label are stored, matching the four-character
                ' column.
                cmd.Parameters.Add("@ANO", SqlDbType.VarChar, 4).Value = SomenteDigitos(ano)
                ' Cut to the column width: "11.111.111/0001-11 - FILIAL" is stored as
                ' "11.111.111/0001-11 -", its first twenty characters.
                cmd.Parameters.Add("@ESTAB", SqlDbType.VarChar, 20).Value = If(estab.Length > 20, estab.Substring(0, 20), estab)
                ' Empty strings become NULL, while counts and the FAP value are always written as
                ' numbers, 0 when nothing was parsed.
                cmd.Parameters.Add("@CNPJ", SqlDbType.VarChar, 20).Value = NuloSeVazio(reg.CnpjCard)
                cmd.Parameters.Add("@RESP", SqlDbType.VarChar, 200).Value = NuloSeVazio(reg.Responsavel)
                cmd.Parameters.Add("@FAP", SqlDbType.Decimal).Value = reg.ValorFap
                cmd.Parameters.Add("@CAT", SqlDbType.Int).Value = reg.QtdCat
                cmd.Parameters.Add("@B91", SqlDbType.Int).Value = reg.QtdB91
                cmd.Parameters.Add("@B92", SqlDbType.Int).Value = reg.QtdB92
                cmd.Parameters.Add("@B93", SqlDbType.Int).Value = reg.QtdB93
                cmd.Parameters.Add("@B94", SqlDbType.Int).Value = reg.QtdB94
                cmd.Parameters.Add("@RAW", SqlDbType.NVarChar).Value = NuloSeVazio(reg.RawHtml)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ' Cria a tabela de coleta (e o índice) caso ainda não exista.
    Private Sub GarantirTabela()
        ' The check looks the name up in sys.tables, so the script is harmless to run on every
        ' ColetarFap; the index on root, year and establishment supports lookups but allows
        ' duplicates.
        Dim sql As String = "IF NOT EXISTS (SELECT 1 FROM sys.tables WHERE name = 'ESOCIAL_FAP_COLETA') BEGIN " &
            "  CREATE TABLE ESOCIAL_FAP_COLETA ( " &
            "    ID            INT IDENTITY(1,1) PRIMARY KEY, " &
            "    DT_COLETA     DATETIME NOT NULL DEFAULT(GETDATE()), " &
            "    CNPJ_RAIZ     VARCHAR(8)  NOT NULL, " &
            "    ANO_VIGENCIA  VARCHAR(4)  NOT NULL, " &
            "    ESTABELECIMENTO VARCHAR(20) NOT NULL, " &
            "    CNPJ_CARD     VARCHAR(20) NULL, " &
            "    RESPONSAVEL   VARCHAR(200) NULL, " &
            "    VALOR_FAP     DECIMAL(9,4) NULL, " &
            "    QTD_CAT       INT NULL, " &
            "    QTD_B91       INT NULL, " &
            "    QTD_B92       INT NULL, " &
            "    QTD_B93       INT NULL, " &
            "    QTD_B94       INT NULL, " &
            "    RAW_HTML      NVARCHAR(MAX) NULL " &
            "  ); " &
            "  CREATE INDEX IX_FAP_CHAVE ON ESOCIAL_FAP_COLETA(CNPJ_RAIZ, ANO_VIGENCIA, ESTABELECIMENTO); " &
            "END"
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Function TextoSeguro(it As IWebElement) As String
        Try
            ' Returns the trimmed visible text, or an empty string when reading fails.
            Return it.Text.Trim()
        Catch
            Return ""
        End Try
    End Function

    ' ------------------- infraestrutura -------------------
    ' Scroll: o elemento entra no campo de visão antes do clique.
    Private Sub Rolar(el As IWebElement)
        Try
            ' Centres the element so fixed headers or panel edges do not cover the click point;
            ' the 150 ms pause lets scrolling settle.
            CType(_driver, IJavaScriptExecutor).ExecuteScript("arguments[0].scrollIntoView({block:'center'});", el)
            Threading.Thread.Sleep(150)
        Catch
        End Try
    End Sub

    ' Tenta clique nativo; se falhar, usa JS.
    Private Sub Clicar(el As IWebElement)
        If el Is Nothing Then Return
        Try
            ' A native click can fail when another element covers the target; the JS click then
            ' fires directly on the element regardless of what lies on top.
            el.Click()
        Catch
            Try
                CType(_driver, IJavaScriptExecutor).ExecuteScript("arguments[0].click();", el)
            Catch
            End Try
        End Try
    End Sub

    Private Sub AguardarReady(timeoutSeg As Integer)
        ' Waits for readyState "complete" and carries on silently at timeout, so callers must
        ' check the page themselves afterwards.
        AteBooleanoOuIgnora(timeoutSeg, Function(d) Convert.ToString(CType(d, IJavaScriptExecutor).ExecuteScript("return document.readyState")) = "complete")
    End Sub

    Private Sub SetValorInput(el As IWebElement, valor As String)
        Dim js As IJavaScriptExecutor = CType(_driver, IJavaScriptExecutor)
        ' The prototype is chosen by tag so the value setter matches the element type; calling it
        ' through the prototype reaches the native setter, and the bubbling input and change
        ' events let the page pick up the new value. Errors are not caught here.
        Dim script As String = "var el=arguments[0], v=arguments[1];" &
            "var proto = el.tagName==='TEXTAREA' ? window.HTMLTextAreaElement.prototype : window.HTMLInputElement.prototype;" &
            "var setter = Object.getOwnPropertyDescriptor(proto,'value').set;" &
            "setter.call(el, v);" &
            "el.dispatchEvent(new Event('input', {bubbles:true}));" &
            "el.dispatchEvent(new Event('change', {bubbles:true}));"
        js.ExecuteScript(script, el, valor)
    End Sub

    Private Sub DispararChangeBlur(el As IWebElement)
        Try
            ' Bubbling input and change followed by blur make the page treat the field as edited
            ' and left, as after real typing.
            CType(_driver, IJavaScriptExecutor).ExecuteScript(
                "arguments[0].dispatchEvent(new Event('input',{bubbles:true}));" &
                "arguments[0].dispatchEvent(new Event('change',{bubbles:true}));" &
                "arguments[0].blur();", el)
        Catch
        End Try
    End Sub

    Private Function SafeTextEl(raiz As IWebElement, xpath As String) As String
        Try
            Dim col As ReadOnlyCollection(Of IWebElement) = raiz.FindElements(By.XPath(xpath))
            ' Only the first match is read, trimmed; no match or an error gives an empty string.
            If col.Count > 0 Then Return col(0).Text.Trim()
        Catch : End Try
        Return ""
    End Function

    Private Function ToDecimalBr(texto As String) As Decimal
        If String.IsNullOrWhiteSpace(texto) Then Return 0D
        Dim d As Decimal
        ' pt-BR parsing first: "0,9876" gives 0.9876 and "1.234,5" gives 1234.5 since
        ' NumberStyles.Any allows the thousands dot.
        If Decimal.TryParse(texto.Trim(), NumberStyles.Any, _ptBr, d) Then Return d
        ' Fallback strips dots and turns the comma into a dot under the invariant culture; text
        ' that fails both returns 0, the same as a real zero.
        If Decimal.TryParse(texto.Trim().Replace(".", "").Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then Return d
        Return 0D
    End Function

    Private Function ToIntBr(texto As String) As Integer
        If String.IsNullOrWhiteSpace(texto) Then Return 0
        ' Every non-digit is dropped, so "1.234" gives 1234 but "-3" gives 3 and "1,5" gives 15; a
        ' result too long for Integer gives 0.
        Dim dig As String = New String(texto.Trim().Where(Function(ch As Char) Char.IsDigit(ch)).ToArray())
        Dim n As Integer
        If Integer.TryParse(dig, n) Then Return n
        Return 0
    End Function

    Private Function SomenteDigitos(s As String) As String
        If s Is Nothing Then Return ""
        ' Char.IsDigit also accepts Unicode decimal digits outside ASCII; null input returns an
        ' empty string instead of throwing.
        Return New String(s.Where(Function(ch As Char) Char.IsDigit(ch)).ToArray())
    End Function

    Private Function NormalizarChave(s As String) As String
        If s Is Nothing Then Return ""
        ' Decomposes characters and drops the non-spacing marks, removing accents, then uppercases
        ' and strips spaces and colons: "Vigência: 2024" becomes "VIGENCIA2024".
        Dim norm = s.Normalize(NormalizationForm.FormD)
        Dim sb As New StringBuilder
        For Each ch As Char In norm
            If CharUnicodeInfo.GetUnicodeCategory(ch) <> UnicodeCategory.NonSpacingMark Then sb.Append(ch)
        Next
        Return sb.ToString().ToUpperInvariant().Replace(" ", "").Replace(":", "").Trim()
    End Function

    Private Function NuloSeVazio(s As String) As Object
        ' Null and empty both become DBNull, so the column is stored as NULL rather than an empty
        ' string.
        If String.IsNullOrEmpty(s) Then Return DBNull.Value
        Return s
    End Function

    Private Sub RegistrarLog(msg As String)
        ' Runs the callback on the calling thread; a missing callback means messages are simply
        ' dropped.
        If LogCallback IsNot Nothing Then
            Try
                LogCallback.Invoke("[FAP] " & msg)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Defaults are set so fields the card does not provide stay empty or zero instead of null.
    ''' </summary>
    Private Class FapRegistro
        Public Property Responsavel As String = ""
        Public Property CnpjCard As String = ""
        Public Property ValorFap As Decimal = 0
        Public Property QtdCat As Integer = 0
        Public Property QtdB91 As Integer = 0
        Public Property QtdB92 As Integer = 0
        Public Property QtdB93 As Integer = 0
        Public Property QtdB94 As Integer = 0
        Public Property RawHtml As String = ""
    End Class

End Class
