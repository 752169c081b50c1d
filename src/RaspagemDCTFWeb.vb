Imports System.IO
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

''' <summary>
''' Raspagem da lista de declarações da DCTF Web (ListaDctfs.aspx) no Chrome de
''' automação que o "Acessar" do AxDCTFWeb abriu (porta de depuração): lê a grade
''' página a página, baixa recibo (PDF) e XML de cada declaração do CNPJ solicitado
''' e grava cada linha em dbo.DctfWebDeclaracoes (RepositorioDCTFWeb).
''' </summary>
Public Class RaspagemDCTFWeb

    ''' <summary>
    ''' Debugging port of the already-open Chrome that Conectar attaches to; nothing is launched
    ''' here.
    ''' </summary>
    Public Property Porta As Integer = 9222
    Public Property ConnString As String = ""
    Public Property Cnpj As String = ""
    Public Property PastaDestino As String = ""
    Public Property FiltrarPorCnpj As Boolean = True
    Public Property IncluirFiliais As Boolean = False   ' mesma raiz (8 dígitos) do CNPJ solicitado
    Public Property BaixarRecibo As Boolean = True
    Public Property BaixarXml As Boolean = True
    Public Property LogCallback As Action(Of String) = Nothing
    ''' <summary>(declarações gravadas, recibos baixados, XMLs baixados, páginas lidas)</summary>
    Public Property FinalizadoCallback As Action(Of Integer, Integer, Integer, Integer) = Nothing

    Private Const URL_LISTA As String = "https://dctfweb.cav.receita.fazenda.gov.br/AplicacoesWeb/DCTFWeb/Paginas/ListaDctfs.aspx"
    Private Const HOST_DCTF As String = "dctfweb.cav.receita.fazenda.gov.br"

    ''' <summary>
    ''' Set by Conectar and cleared by Desconectar; every browser method assumes it is set.
    ''' </summary>
    Private _driver As IWebDriver

    Private Sub Log(msg As String)
        LogCallback?.Invoke(msg)
    End Sub

    Public Sub Executar()
        Dim gravados = 0, recibos = 0, xmls = 0, paginas = 0
        ' Digits only; both the filter and Salvar receive this form.
        Dim alvo As String = RpaPastas.SomenteDigitos(Cnpj)

        ' Falha de banco aparece antes de anexar ao navegador.
        Dim repo As New RepositorioDCTFWeb(ConnString)
        repo.GarantirTabela()
        ' When PastaDestino is empty, Path.Combine leaves just the file name, so downloads land in
        ' the process's current directory.
        If PastaDestino <> "" Then Directory.CreateDirectory(PastaDestino)

        ' Outside the Try, so a failed attach skips Desconectar; _driver is never assigned in that
        ' case.
        Conectar()
        Try
            AbrirLista()
            ' Do...Loop While reads at least one page before asking for the next.
            Do
                paginas += 1
                Dim linhas = LerPagina()
                Log($"Página {paginas}: {linhas.Count} declaração(ões).")

                For Each l In linhas
                    Dim ni As String = RpaPastas.SomenteDigitos(l("ni"))
                    ' With FiltrarPorCnpj off, every row is processed.
                    If FiltrarPorCnpj AndAlso Not MesmoContribuinte(ni, alvo) Then
                        Log($"  [IGNORADO] {l("ni")} {l("pa")} — não é o CNPJ solicitado.")
                        Continue For
                    End If
                    ' Per-row Try: a failed download or parse logs this row and moves on, and
                    ' files already written stay on disk.
                    Try
                        ' E.g. ni 12345678000190 and pa "03/2024" give
                        ' "DCTFWeb_12345678000190_032024_" followed by the row's data-codigo.
                        Dim base = $"DCTFWeb_{ni}_{RpaPastas.SomenteDigitos(l("pa"))}_{l("codigo")}"
                        Dim caminhoRecibo = "", caminhoXml = ""
                        ' These stay "" when no recibo is downloaded, and Salvar receives them as
                        ' empty strings.
                        Dim numeroRecibo = "", debito = "", saldo = ""

                        If BaixarRecibo AndAlso l("recibo") <> "" Then
                            caminhoRecibo = Path.Combine(PastaDestino, base & "_Recibo.pdf")
                            ' Same name as an earlier run, so the previous file is overwritten.
                            File.WriteAllBytes(caminhoRecibo, Baixar(l("recibo")))
                            recibos += 1
                            ' Número do recibo e valores vêm do próprio recibo de entrega.
                            Dim r = New ReciboDctfParser().Ler(caminhoRecibo)
                            numeroRecibo = r.NumeroRecibo
                            ' Stored as pt-BR text: 1234.5 → "1.234,50"; no tributos sum to
                            ' "0,00".
                            debito = r.Tributos.Sum(Function(t) t.DebitoApurado).ToString("N2", New Globalization.CultureInfo("pt-BR"))
                            saldo = r.Tributos.Sum(Function(t) t.SaldoPagar).ToString("N2", New Globalization.CultureInfo("pt-BR"))
                        End If

                        If BaixarXml AndAlso l("xml") <> "" Then
                            caminhoXml = Path.Combine(PastaDestino, base & ".xml")
                            File.WriteAllBytes(caminhoXml, Baixar(l("xml")))
                            xmls += 1
                        End If

                        ' Counted only when Salvar returns a positive number.
                        If repo.Salvar(alvo, l("tipoNi"), ni, l("pa"), l("transmissao"), l("categoria"), l("origem"), l("tipo"),
                                       l("situacao"), debito, saldo, l("codigo"), numeroRecibo, caminhoRecibo, caminhoXml) > 0 Then gravados += 1
                        Log($"  [OK] {l("ni")} {l("pa")} {l("categoria")} — recibo {numeroRecibo}")
                    Catch ex As Exception
                        Log($"  [ERRO] {l("ni")} {l("pa")}: {ex.Message}")
                    End Try
                Next
            Loop While ProximaPagina()
        Finally
            ' Finally releases the chromedriver even when LerPagina times out; that exception then
            ' leaves Executar, and the summary and FinalizadoCallback are skipped.
            Desconectar()
        End Try

        Log($"DCTF Web: {gravados} gravada(s), {recibos} recibo(s), {xmls} XML(s), {paginas} página(s).")
        FinalizadoCallback?.Invoke(gravados, recibos, xmls, paginas)
    End Sub

    Private Function MesmoContribuinte(ni As String, alvo As String) As Boolean
        ' Exact match of the digit strings comes first; the branch root comparison applies only to
        ' 14-digit numbers.
        If ni = alvo Then Return True
        ' Filiais: mesma raiz de 8 dígitos (só para CNPJ).
        Return IncluirFiliais AndAlso ni.Length = 14 AndAlso alvo.Length = 14 AndAlso ni.Substring(0, 8) = alvo.Substring(0, 8)
    End Function

    ' ========================================================================
    '  Navegador
    ' ========================================================================
    Private Sub Conectar()
        Log($"Conectando ao Chrome (porta {Porta})...")
        ' DebuggerAddress makes ChromeDriver attach to the running browser, keeping its e-CAC
        ' login.
        Dim opt As New ChromeOptions With {.DebuggerAddress = $"127.0.0.1:{Porta}"}
        ' O Selenium localiza o chromedriver (SE_CHROMEDRIVER, quando definido, aponta o do sistema).
        Dim svc = ChromeDriverService.CreateDefaultService()
        svc.HideCommandPromptWindow = True
        _driver = New ChromeDriver(svc, opt)
        ' Caps each Baixar call: ExecuteAsyncScript waits at most 120 s for the callback.
        _driver.Manage().Timeouts().AsynchronousJavaScript = TimeSpan.FromSeconds(120)
    End Sub

    Private Sub Desconectar()
        ' Anexado: Quit encerra só o chromedriver; o Chrome (e o login) continua aberto.
        Try
            _driver?.Quit()
        Catch
        End Try
        ' Cleared so a second call does nothing.
        _driver = Nothing
    End Sub

    ''' <summary>Usa a aba da DCTF Web já aberta (ou a atual) e vai para a primeira página da lista.</summary>
    Private Sub AbrirLista()
        ' Stops at the first tab on the DCTF Web host; with none, the loop ends on the last tab,
        ' and that tab is used.
        For Each h In _driver.WindowHandles
            _driver.SwitchTo().Window(h)
            If _driver.Url.IndexOf(HOST_DCTF, StringComparison.OrdinalIgnoreCase) >= 0 Then Exit For
        Next
        ' Always reloads the list, so reading starts at page one whatever the tab showed.
        _driver.Navigate().GoToUrl(URL_LISTA)
    End Sub

    ''' <summary>Linhas da grade da página atual (tudo lido antes de baixar).</summary>
    Private Function LerPagina() As List(Of Dictionary(Of String, String))
        Dim lista As New List(Of Dictionary(Of String, String))
        ' Polls every 300 ms for up to 30 s.
        Dim limite = Date.Now.AddSeconds(30)
        Do While _driver.FindElements(By.Id("tblDeclaracoes")).Count = 0
            If Date.Now > limite Then Throw New Exception("A lista de declarações (ListaDctfs.aspx) não carregou. Confira o login no e-CAC.")
            Threading.Thread.Sleep(300)
        Loop

        For Each tr In _driver.FindElements(By.CssSelector("#tblDeclaracoes tbody tr.declaracao"))
            Dim td = tr.FindElements(By.TagName("td"))
            ' Keys depend on cell order: tipoNi, ni, pa, transmissao, categoria, origem, tipo,
            ' situacao. Shorter rows are skipped.
            If td.Count < 8 Then Continue For
            lista.Add(New Dictionary(Of String, String) From {
                {"codigo", tr.GetAttribute("data-codigo")},
                {"tipoNi", td(0).Text.Trim()}, {"ni", td(1).Text.Trim()}, {"pa", td(2).Text.Trim()},
                {"transmissao", td(3).Text.Trim()}, {"categoria", td(4).Text.Trim()}, {"origem", td(5).Text.Trim()},
                {"tipo", td(6).Text.Trim()}, {"situacao", td(7).Text.Trim()},
                {"recibo", Link(tr, "a.recibo")}, {"xml", Link(tr, "a.xml")}})
        Next
        Return lista
    End Function

    Private Shared Function Link(tr As IWebElement, css As String) As String
        Dim a = tr.FindElements(By.CssSelector(css))
        ' "" means no link, which makes Executar skip that download.
        Return If(a.Count = 0, "", a(0).GetAttribute("href"))
    End Function

    Private Function ProximaPagina() As Boolean
        Dim prox = _driver.FindElements(By.Id("lnkProximaPagina"))
        If prox.Count = 0 Then Return False
        ' Navigates to the link's href instead of clicking it; false ends the page loop.
        _driver.Navigate().GoToUrl(prox(0).GetAttribute("href"))
        Return True
    End Function

    ''' <summary>Baixa pela própria sessão do navegador (cookies do e-CAC) e devolve os bytes.</summary>
    Private Function Baixar(url As String) As Byte()
        ' Runs inside the page, so credentials:'include' sends the session cookies. The bytes are
        ' turned into a string in 8192-byte chunks before btoa, and every failure goes back
        ' through cb as "ERRO:..." so the callback is always called.
        Dim js = "var cb=arguments[arguments.length-1];" &
                 "fetch(arguments[0],{credentials:'include'}).then(function(r){if(!r.ok)throw new Error('HTTP '+r.status);return r.arrayBuffer();})" &
                 ".then(function(b){var a=new Uint8Array(b),s='';for(var i=0;i<a.length;i+=8192)s+=String.fromCharCode.apply(null,a.subarray(i,i+8192));cb(btoa(s));})" &
                 ".catch(function(e){cb('ERRO:'+e.message);});"
        Dim r = CStr(CType(_driver, IJavaScriptExecutor).ExecuteAsyncScript(js, url))
        ' Substring(5) removes the "ERRO:" prefix.
        If r.StartsWith("ERRO:") Then Throw New Exception($"Download falhou ({url}): {r.Substring(5)}")
        Return Convert.FromBase64String(r)
    End Function

End Class
