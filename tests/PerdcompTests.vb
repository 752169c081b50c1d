Imports ClosedXML.Excel
Imports OpenQA.Selenium.Chrome
Imports Portal

''' <summary>The grid run, once against the PER/DCOMP part of the portal stand-in; the import and Excel tests use what it saved.</summary>
Public Class PerdcompExecucao
    Implements IDisposable

    ''' <summary>
    ''' Bare digits, given to the portal's registration, to the grid run, to the import filter and
    ''' to the receipts folder name.
    ''' </summary>
    Public Const CNPJ As String = "11222333000181"
    ''' <summary>
    ''' Filled through the ByRef argument of Iniciar, so the tests can read the documents the portal
    ''' serves.
    ''' </summary>
    Public Parte As PortalPerdcomp
    Public ReadOnly Pc As PortalChromium
    Public ReadOnly Logs As New List(Of String)
    ''' <summary>
    ''' Result of the single grid run made in the constructor; as an xUnit class fixture, this
    ''' instance is shared by every PerdcompTests test.
    ''' </summary>
    Public ReadOnly Registros As List(Of RegistroPERDCOMP)

    Public Sub New()
        ' Iniciar must fill Parte before Rodar runs, because the tests compare the run against
        ' Parte's documents.
        Pc = Iniciar(Parte)
        Registros = Rodar(Pc, Logs, Nothing)
    End Sub

    Public ReadOnly Property PastaRecibos As String
        Get
            ' The tests expect ProcessarTodoGrid to save receipts and its CSV in this subfolder of
            ' the browser's folder.
            Return Path.Combine(Pc.Pasta, "eCac_PERDCOMP" & CNPJ)
        End Get
    End Property

    Public Shared Function Iniciar(ByRef parte As PortalPerdcomp, Optional caminho As String = "/perdcomp-web/") As PortalChromium
        ' VB lambdas cannot capture a ByRef parameter, so the callback writes this local, which is
        ' copied into parte afterwards.
        Dim p As PortalPerdcomp = Nothing
        ' PortalChromium calls the callback inside its constructor, before the server starts, so p
        ' is set once this line returns; caminho chooses the page the browser opens first.
        Dim pc As New PortalChromium(Sub(srv) p = PortalPerdcomp.Registrar(srv, New Dictionary(Of String, String) From {{"cnpj", CNPJ}}),
                                     $"https://{PortalPerdcomp.Host}{caminho}")
        parte = p
        Return pc
    End Function

    ''' <summary>ProcessarTodoGrid on a driver attached to the test's Chromium; aoLogar sees each log line.</summary>
    Public Shared Function Rodar(pc As PortalChromium, logs As List(Of String), aoLogar As Action(Of ProcessadorPERDCOMP, String)) As List(Of RegistroPERDCOMP)
        ' DebuggerAddress attaches the driver to the Chromium already running, so the run uses
        ' that browser's session, host mapping and folder.
        Using driver As New ChromeDriver(New ChromeOptions With {.DebuggerAddress = $"127.0.0.1:{pc.PortaDebug}"})
            Dim proc As New ProcessadorPERDCOMP()
            ' Every line is recorded first; aoLogar then receives the processor too, so a test can
            ' call Cancelar while the run is in progress.
            AddHandler proc.LogEvent, Sub(m)
                                          logs.Add(m)
                                          aoLogar?.Invoke(proc, m)
                                      End Sub
            Return proc.ProcessarTodoGrid(driver, pc.Pasta, CNPJ)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops Chromium and the portal server that the shared run used.
        Pc.Dispose()
    End Sub
End Class

''' <summary>
''' Checks the fixture's single grid run, the import of its receipts into three tables, the Excel
''' export, cancellation, grids inside frames, and re-saving by number.
''' </summary>
Public Class PerdcompTests
    Inherits BancoTeste
    Implements IClassFixture(Of PerdcompExecucao)

    ' The form's database (Data Source is never contacted by the SQL stand-in), in a new folder per test.
    Private Const CONN As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=x;"
    Private ReadOnly _execucao As PerdcompExecucao

    Public Sub New(execucao As PerdcompExecucao)
        _execucao = execucao
    End Sub

    ''' <summary>
    ''' Reads the receipts saved by the shared run; several tests call it, so a repeated import must
    ''' replace rows rather than add to them.
    ''' </summary>
    Private Function Importar() As List(Of PerdcompDocumento)
        Return New ImportadorPerdcompPdf With {.ConnString = CONN, .FiltroCnpj = PerdcompExecucao.CNPJ}.Executar(_execucao.PastaRecibos)
    End Function

    <Fact>
    Public Sub MapeiaAsDuasPaginasGravaRecibosECsvEPulaOReciboQueAApiNaoTem()
        Dim docs = _execucao.Parte.Documentos
        ' More documents than one page holds, so the run has to page through the grid.
        Assert.True(docs.Count > PortalPerdcomp.POR_PAGINA)
        Assert.Equal(docs.Select(Function(d) d.Numero), _execucao.Registros.Select(Function(r) r.NumeroPERDCOMP))
        ' The document sent today has no copy yet: logged with the 404 and left without a receipt.
        Dim hoje = _execucao.Registros.Single(Function(r) r.Tipo = "E")
        Assert.False(hoje.ReciboDownloaded)
        Assert.Contains(_execucao.Logs, Function(l) l.Contains("✘ " & hoje.NumeroPERDCOMP & " — API status 404"))
        Dim pdfs = Directory.GetFiles(_execucao.PastaRecibos, "*.pdf")
        ' Every document except the one sent today has a PDF.
        Assert.Equal(docs.Count - 1, pdfs.Length)
        Assert.All(_execucao.Registros.Where(Function(r) r.Tipo = "R"), Sub(r) Assert.True(r.ReciboDownloaded AndAlso File.Exists(r.ArquivoRecibo)))
        Dim csv = File.ReadAllLines(Directory.GetFiles(_execucao.PastaRecibos, "PERDCOMP_*.csv").Single())
        ' One header line plus one line per document, including the one without a receipt.
        Assert.Equal(docs.Count + 1, csv.Length)
        ' csv(2) is the second document: quoted fields separated by semicolons, with the escaped
        ' slashes printing the date literally as dd/MM/yyyy.
        Assert.StartsWith($"""R"";""{docs(1).Data:dd\/MM\/yyyy}"";""{docs(1).Numero}""", csv(2))
    End Sub

    <Fact>
    Public Sub ImportaOsRecibosNasTresTabelasEUmaSegundaImportacaoSubstitui()
        ' Only type R documents have receipts, so only they are imported.
        Dim comRecibo = _execucao.Parte.Documentos.Where(Function(d) d.Tipo = "R").ToList()
        Assert.Equal(comRecibo.Count, Importar().Count)
        Importar()
        ' After two imports the counts of documents, origins and debits still match one import.
        Assert.Equal(comRecibo.Count, CInt(Escalar(CONN, "SELECT COUNT(*) FROM dbo.PerdcompDocumentos")))
        Assert.Equal(comRecibo.Sum(Function(d) d.Origens.Count), CInt(Escalar(CONN, "SELECT COUNT(*) FROM dbo.PerdcompOrigensCredito")))
        Assert.Equal(comRecibo.Sum(Function(d) d.Debitos.Count), CInt(Escalar(CONN, "SELECT COUNT(*) FROM dbo.PerdcompDebitos")))
        Dim doc = comRecibo.Last()
        ' The stored total for the last document equals the sum of principal, multa and juros over
        ' its debits.
        Assert.Equal(doc.Debitos.Sum(Function(b) b.Principal + b.Multa + b.Juros),
                     CDec(Escalar(CONN, "SELECT TotalGeralDebitos FROM dbo.PerdcompDocumentos WHERE NumeroPerdcomp = @p0", doc.Numero)))
    End Sub

    <Fact>
    Public Sub ExcelTemAsTresAbasComAsLinhasImportadas()
        Dim docs = Importar()
        ' _pasta is the per-test folder provided by BancoTeste.
        Dim xlsx = Path.Combine(_pasta, "perdcomp.xlsx")
        Call New ExportadorExcelPerdcomp With {.ConnString = CONN}.Executar(xlsx, PerdcompExecucao.CNPJ)
        Using wb As New XLWorkbook(xlsx)
            Assert.Equal({"Documentos", "OrigensCredito", "Debitos"}, wb.Worksheets.Select(Function(w) w.Name))
            ' Each sheet has a header row plus one row per imported item.
            Assert.Equal(docs.Count + 1, wb.Worksheet("Documentos").LastRowUsed().RowNumber())
            Assert.Equal(docs.Sum(Function(d) d.Origens.Count) + 1, wb.Worksheet("OrigensCredito").LastRowUsed().RowNumber())
            Assert.Equal(docs.Sum(Function(d) d.Debitos.Count) + 1, wb.Worksheet("Debitos").LastRowUsed().RowNumber())
            ' The CNPJ is written masked, in the form PortalPerdcomp.FormatarCnpj produces.
            Assert.Equal(PortalPerdcomp.FormatarCnpj(PerdcompExecucao.CNPJ), wb.Worksheet("Documentos").Cell(2, 2).GetString())
        End Using
    End Sub

    <Fact>
    Public Sub CancelarParaEntrePaginasESemBaixar()
        Dim parte As PortalPerdcomp = Nothing
        Dim logs As New List(Of String)
        ' Uses its own portal and browser so the cancellation does not touch the shared fixture
        ' run.
        Using pc = PerdcompExecucao.Iniciar(parte)
            ' Cancels at the first log line containing "  • "; the result of exactly one page and
            ' no downloads shows the run stops between pages, before any download.
            Dim regs = PerdcompExecucao.Rodar(pc, logs, Sub(proc, m) If m.Contains("  • ") Then proc.Cancelar())
            Assert.Equal(PortalPerdcomp.POR_PAGINA, regs.Count)
            Assert.All(regs, Sub(r) Assert.False(r.ReciboDownloaded))
            Dim pasta = Path.Combine(pc.Pasta, "eCac_PERDCOMP" & PerdcompExecucao.CNPJ)
            Assert.Empty(Directory.GetFiles(pasta, "*.pdf"))
            ' The CSV is still written, with a header plus one line per mapped record.
            Assert.Equal(regs.Count + 1, File.ReadAllLines(Directory.GetFiles(pasta, "PERDCOMP_*.csv").Single()).Length)
        End Using
    End Sub

    <Fact>
    Public Sub GridNumFrameDentroDoFrameDoECacMapeiaTodasAsPaginas()
        Dim parte As PortalPerdcomp = Nothing
        Dim logs As New List(Of String)
        ' This start page places the grid in a frame inside the e-CAC frame.
        Using pc = PerdcompExecucao.Iniciar(parte, "/ecac/Aplicacao.aspx")
            ' Only the mapping is looked at: cancelled before the downloads.
            Dim regs = PerdcompExecucao.Rodar(pc, logs, Sub(proc, m) If m.Contains("Mapeamento concluído") Then proc.Cancelar())
            ' All pages are mapped in portal order even through the nested frames.
            Assert.Equal(parte.Documentos.Select(Function(d) d.Numero), regs.Select(Function(r) r.NumeroPERDCOMP))
        End Using
    End Sub

    <Fact>
    Public Sub ReimportarNumeroComEspacosSubstituiODocumento()
        Dim repo As New RepositorioPerdcomp(CONN)
        repo.GarantirTabelas()
        ' Leading and trailing spaces around the number.
        Dim doc As New PerdcompDocumento With {.NumeroPerdcomp = " 12345.12345.123456.1.3.04-1234 "}
        repo.Salvar(doc)
        repo.Salvar(doc)
        ' Both saves land on one row under the trimmed number, so the number is trimmed when
        ' stored and when matched.
        Assert.Equal(1, CInt(Escalar(CONN, "SELECT COUNT(*) FROM dbo.PerdcompDocumentos WHERE NumeroPerdcomp = @p0", "12345.12345.123456.1.3.04-1234")))
    End Sub

End Class
