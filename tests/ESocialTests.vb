Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Data.SqlClient
Imports Portal
Imports Xunit.Abstractions

''' <summary>
''' eSocial: RpaEngine against the eSocial part of the portal stand-in in headless Chromium, on a client
''' catalog each test creates. The portal's payroll has three periods: the two months before this one (closed) and
''' this month (open).
''' </summary>
Public Class ESocialTests
    Inherits BancoTeste

    Private Const CNPJ As String = "11222333000181"
    ''' <summary>
    ''' First day of the month two months back. On day 17 of month M, AddDays(1 - 17) gives day 1 of
    ''' M, and AddMonths(-2) then gives day 1 of M-2. It is computed once, so every test of a run
    ''' shares it.
    ''' </summary>
    Private Shared ReadOnly Mes1 As Date = Date.Today.AddDays(1 - Date.Today.Day).AddMonths(-2)
    Private ReadOnly _saida As ITestOutputHelper
    Private ReadOnly _conn As String = "Data Source=.;Initial Catalog=TST_DB;"

    Public Sub New(saida As ITestOutputHelper)
        _saida = saida
        ' Runs after the base constructor has pointed SELDAREN_SQL_DIR at a new folder, so each
        ' test starts from a freshly applied schema; Assert.Single and Assert.Empty below rely on
        ' that.
        AplicarSchema(_conn)
    End Sub

    ''' <summary>
    ''' cnpjPortal can list several profiles separated by commas; "inicio" makes the portal's three
    ''' periods start at Mes1.
    ''' </summary>
    Private Function Portal(Optional cnpjPortal As String = CNPJ, Optional url As String = "https://www.esocial.gov.br/portal/Home") As PortalChromium
        Return New PortalChromium(Sub(srv) PortalESocial.Registrar(srv, New Dictionary(Of String, String) From {
                                      {"cnpj", cnpjPortal}, {"inicio", Mes1.ToString("MM/yyyy")}}), url)
    End Function

    Private Function NovoRobo(pc As PortalChromium, Optional barra As Action(Of Integer) = Nothing) As RpaEngine
        Return New RpaEngine(pc.PortaDebug, CNPJ, AddressOf _saida.WriteLine, Nothing, If(barra, Sub(p) _saida.WriteLine($"{p}%")),
                             AddressOf _saida.WriteLine, Nothing) With {.ConnString = _conn, .SiglaCliente = "TST", .PastaDownload = pc.Pasta}
    End Function

    Private Function Executar(sql As String, ParamArray valores As Object()) As List(Of String)
        Dim linhas As New List(Of String)
        Using cn As New SqlConnection(_conn)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                For i = 0 To valores.Length - 1
                    cmd.Parameters.AddWithValue($"@p{i}", valores(i))
                Next
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        ' Convert.ToString turns DBNull into an empty string, so a row of two
                        ' NULLs reads "|".
                        linhas.Add(String.Join("|", Enumerable.Range(0, dr.FieldCount).Select(Function(c) Convert.ToString(dr(c)))))
                    End While
                End Using
            End Using
        End Using
        Return linhas
    End Function

    ''' <summary>The three periods of the portal, without situation.</summary>
    Private Sub InserirCompetencias()
        For i = 0 To 2
            ' Year and month go in unpadded, and Situacao is not set.
            Executar("INSERT INTO ESOCIAL_FolhaSituacao (CNPJ, Ano, Mes) VALUES (@p0, @p1, @p2)", CNPJ, Mes1.AddMonths(i).Year.ToString(), Mes1.AddMonths(i).Month.ToString())
        Next
    End Sub

    Private Sub SolicitarEConsultar(robo As RpaEngine)
        Dim s = robo.RPASolicitaXML()
        Assert.True(s.Sucesso, s.MensagemErro)
        ' Two: only the closed months are requested, not the open current one.
        Assert.Equal(2, s.TotalProcessados)
        Dim c = robo.RPAConsultaSolicitacoes()
        Assert.True(c.Sucesso, c.MensagemErro)
        Assert.Equal(2, c.TotalCapturados)
    End Sub

    ''' <summary>Signed in as another employer, the robot takes the company's profile as its attorney; the jobs then run.</summary>
    <Fact>
    Public Sub PreencherCNPJ_TrocaParaOPerfilDaEmpresa()
        ' The company's profile is on offer after the other employer's, and PreencherCNPJNoPortal
        ' has to switch to it before the job can run.
        Using pc = Portal("44555666000199," & CNPJ, "https://login.esocial.gov.br/Login.aspx")
            Dim robo = NovoRobo(pc)
            robo.PreencherCNPJNoPortal()
            Dim r = robo.RPAResumoFolha()
            Assert.True(r.Sucesso, r.MensagemErro)
        End Using
    End Sub

    <Fact>
    Public Sub ResumoFolha_GravaASituacaoDeCadaMes()
        Using pc = Portal()
            Dim r = NovoRobo(pc).RPAResumoFolha()
            Assert.True(r.Sucesso, r.MensagemErro)
            Assert.Equal(3, r.TotalMeses)
        End Using
        ' Rows in Id order: the two past months closed and the current one open. The month is
        ' compared as an unpadded number.
        Assert.Equal({$"{Mes1.Year}|{Mes1.Month}|Fechada", $"{Mes1.AddMonths(1).Year}|{Mes1.AddMonths(1).Month}|Fechada",
                      $"{Mes1.AddMonths(2).Year}|{Mes1.AddMonths(2).Month}|Aberta"},
                     Executar("SELECT Ano, Mes, Situacao FROM ESOCIAL_FolhaSituacao WHERE CNPJ = @p0 ORDER BY Id", CNPJ))
    End Sub

    ''' <summary>Cancelar during the first month: the job stops there, reports no success and keeps that month.</summary>
    <Fact>
    Public Sub Cancelar_ParaOTrabalhoNoMesSeguinte()
        Using pc = Portal()
            Dim robo As RpaEngine = Nothing
            ' robo is declared first because the progress action refers to it. It is assigned
            ' before RPAResumoFolha runs, so the first progress report cancels the job.
            robo = NovoRobo(pc, Sub(p) robo.Cancelar())
            Dim r = robo.RPAResumoFolha()
            Assert.False(r.Sucesso)
            Assert.Equal(1, r.TotalMeses)
        End Using
        Assert.Single(Executar("SELECT Id FROM ESOCIAL_FolhaSituacao"))
    End Sub

    ''' <summary>Only past months are requested; each request's number is then read back into its month.</summary>
    <Fact>
    Public Sub SolicitaEDepoisCapturaONumeroDeCadaMesFechado()
        InserirCompetencias()
        Using pc = Portal()
            SolicitarEConsultar(NovoRobo(pc))
        End Using
        Dim linhas = Executar("SELECT NumSolicitacao, DataSolicitacao FROM ESOCIAL_FolhaSituacao ORDER BY Id")
        ' The two closed months get a numeric NumSolicitacao and a DataSolicitacao, with different
        ' numbers; the open month keeps both NULL, which reads "|".
        Assert.All(linhas.Take(2), Sub(l) Assert.Matches("^\d+\|.+", l))
        Assert.NotEqual(linhas(0).Split("|"c)(0), linhas(1).Split("|"c)(0))
        Assert.Equal("|", linhas(2))
    End Sub

    ''' <summary>The robot's own HttpClient downloads each request's ZIP (through <see cref="ProxyPortal"/>).</summary>
    <Fact>
    Public Sub DownloadDireto_BaixaOZipDeCadaPedidoEMarcaDataDownload()
        InserirCompetencias()
        ' Using disposes proxy before pc, so https_proxy and the trust anchors are put back before
        ' the portal stops.
        Using pc = Portal(), proxy As New ProxyPortal(pc.Servidor.Porta)
            Dim robo = NovoRobo(pc)
            SolicitarEConsultar(robo)
            Dim r = robo.RPADownloadDireto()
            Assert.True(r.Sucesso, r.MensagemErro)
            Assert.Equal(2, r.TotalBaixados)
        End Using
        ' Each file is a ZIP holding the S-1200 of its own month.
        Dim baixados = Executar("SELECT Ano, Mes, ArquivoDownload FROM ESOCIAL_FolhaSituacao WHERE DataDownload IS NOT NULL ORDER BY Id")
        Assert.Equal(2, baixados.Count)
        For Each l In baixados
            ' The ZIP is read as ASCII text: "PK" opens a ZIP file, and entry names are stored
            ' uncompressed in its headers, so the S-1200 name is found without unpacking. The
            ' month is padded to two digits because Mes is stored unpadded.
            Dim c = l.Split("|"c), zip = Text.Encoding.ASCII.GetString(File.ReadAllBytes(c(2)))
            Assert.StartsWith("PK", zip)
            Assert.Contains($"S-1200_{c(0)}{CInt(c(1)):00}_", zip)
        Next
    End Sub

    ''' <summary>Each phase keeps its own rows, date and print.</summary>
    <Fact>
    Public Sub Totalizadores_GravaResumoEPrintPorFase()
        InserirCompetencias()
        Using pc = Portal()
            Dim robo = NovoRobo(pc)
            robo.GarantirEstruturaTotalizador()
            For Each fase In {"ANTES", "DEPOIS"}
                robo.FaseCaptura = fase
                ' 2: the closed months Mes1 and the one after it.
                Assert.Equal(2, robo.DefinirPeriodoImplementacao(Mes1.Year, Mes1.Month, Mes1.AddMonths(1).Year, Mes1.AddMonths(1).Month))
                Dim r = robo.RPACapturarTotalizadores()
                Assert.True(r.Sucesso, r.MensagemErro)
                Assert.Equal(2, r.TotalCapturados)
            Next
        End Using
        ' Each phase keeps its own 8 rows over the two months, so capturing DEPOIS leaves the
        ' ANTES rows in place.
        Assert.Equal({"ANTES|8", "DEPOIS|8"}, Executar("SELECT Fase, COUNT(*) FROM ESOCIAL_FolhaResumo WHERE CNPJ = @p0 GROUP BY Fase ORDER BY Fase", CNPJ))
        ' Among ANTES rows, only the ContribuicoesSegurado group carries ValorSecundario, once per
        ' month.
        Assert.Equal({"2|ContribuicoesSegurado"}, Executar("SELECT COUNT(*), Grupo FROM ESOCIAL_FolhaResumo WHERE ValorSecundario IS NOT NULL AND Fase = 'ANTES' GROUP BY Grupo"))
        Dim prints = Executar("SELECT PrintTotalizador, PrintTotalizadorDepois FROM ESOCIAL_FolhaSituacao WHERE DataTotalizador IS NOT NULL AND DataTotalizadorDepois IS NOT NULL")
        Assert.Equal(2, prints.Count)
        For Each arquivo In prints.SelectMany(Function(l) l.Split("|"c))
            Assert.Equal({&H89, &H50, &H4E, &H47}, File.ReadAllBytes(arquivo).Take(4).Select(Function(b) CInt(b)))
        Next
    End Sub

    <Fact>
    Public Sub Perfil_OutroEmpregadorNoPortal_ParaComAMensagemDoRobo()
        Using pc = Portal("44555666000199")
            Dim r = NovoRobo(pc).RPAResumoFolha()
            ' With only the other employer's profile on offer, the job stops with the robot's
            ' message before writing any row.
            Assert.False(r.Sucesso)
            Assert.Contains("DIFERENTE do CNPJ desta operacao", r.MensagemErro)
        End Using
        Assert.Empty(Executar("SELECT Id FROM ESOCIAL_FolhaSituacao"))
    End Sub

    ''' <summary>
    ''' The robot's HttpClient goes to https://www.esocial.gov.br on port 443. While a test runs, https_proxy points it
    ''' at this CONNECT proxy, which takes the eSocial hosts to the stand-in (other hosts pass through), and Mono's TLS
    ''' trusts the stand-in's test CA. Both are put back afterwards; nothing outside the test process changes.
    ''' </summary>
    Private NotInheritable Class ProxyPortal
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free port, which is read back after Start for https_proxy.
        ''' </summary>
        Private ReadOnly _escuta As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Mono.Security's TLS settings are reached by reflection, so the project needs no
        ''' reference to it. Where that type isn't loaded, Type.GetType gives Nothing and
        ''' construction fails here.
        ''' </summary>
        Private ReadOnly _tls As Object = Type.GetType("Mono.Security.Interface.MonoTlsSettings, Mono.Security").GetProperty("DefaultSettings").GetValue(Nothing)
        Private ReadOnly _ancoras As Object = _tls.TrustAnchors

        Public Sub New(portaPortal As Integer)
            _escuta.Start()
            ' A background thread, so it can't keep the process alive; each connection is
            ' forwarded on the thread pool. Stopping the listener in Dispose makes AcceptTcpClient
            ' throw, which ends the loop through the empty Catch.
            Dim t As New Threading.Thread(Sub()
                                              Try
                                                  Do
                                                      Dim cli = _escuta.AcceptTcpClient()
                                                      Threading.ThreadPool.QueueUserWorkItem(Sub() Encaminhar(cli, portaPortal))
                                                  Loop
                                              Catch ' parado
                                              End Try
                                          End Sub) With {.IsBackground = True}
            t.Start()
            Environment.SetEnvironmentVariable("https_proxy", $"http://127.0.0.1:{CType(_escuta.LocalEndpoint, IPEndPoint).Port}")
            _tls.TrustAnchors = New X509CertificateCollection({New X509Certificate2(Path.Combine(Path.GetTempPath(), "portal-teste-cert", "ca.crt"))})
        End Sub

        Private Shared Sub Encaminhar(cli As TcpClient, portaPortal As Integer)
            Try
                Dim s = cli.GetStream(), cabecalho As New Text.StringBuilder()
                ' The CONNECT header is read one byte at a time up to the blank line, so no byte
                ' of the TLS stream that follows is taken from the socket into a buffer.
                Do Until cabecalho.ToString().EndsWith(vbCrLf & vbCrLf)
                    Dim b = s.ReadByte()
                    If b < 0 Then Return
                    cabecalho.Append(ChrW(b))
                Loop
                Dim alvo = cabecalho.ToString().Split(" "c)(1).Split(":"c)
                Using destino = If(alvo(0).EndsWith("esocial.gov.br"), New TcpClient("127.0.0.1", portaPortal), New TcpClient(alvo(0), CInt(alvo(1))))
                    ' The 200 reply goes out only once the destination connection exists; if
                    ' connecting fails, the Catch closes the client without a reply.
                    Dim ok = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    s.Write(ok, 0, ok.Length)
                    ' Copies both ways and returns when either side ends; Using then closes the
                    ' destination and Finally closes the client, which stops the other copy.
                    Task.WaitAny(s.CopyToAsync(destino.GetStream()), destino.GetStream().CopyToAsync(s))
                End Using
            Catch ' conexão desfeita por um dos lados
            Finally
                cli.Close()
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Puts back what the constructor changed, then stops the listener, which ends the
            ' accept thread.
            Environment.SetEnvironmentVariable("https_proxy", Nothing)
            _tls.TrustAnchors = _ancoras
            _escuta.Stop()
        End Sub
    End Class

End Class
