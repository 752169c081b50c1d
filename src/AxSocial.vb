''' <summary>
''' Drives the eSocial robot for the CNPJ in Label1. On load it finds the client's workspace
''' database and a free DevTools port, then builds one RpaEngine wired to this form's log, progress
''' bar and status label; both are released when the form closes. Robot buttons go through Executar,
''' which allows one job at a time on a thread-pool task with the robot buttons disabled. Concluir
''' shows each job's result, listed through reflection. The vigências, partições and dashboard
''' buttons use only the client database found on load, checked by TemWorkspace, not the robot.
''' </summary>
Public Class AxSocial

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    Private Const URL_ESOCIAL As String = "https://login.esocial.gov.br/Login.aspx"

    ' Banco do cliente (ESOCIAL_WORKSPACE) e porta DevTools do Chrome desta sessão RPA.
    Private _ws As WorkspaceManager.WorkspaceInfo
    ''' <summary>
    ''' Taken from RpaPortaManager in Load and returned in FormClosed. It is also handed to
    ''' FapScraper, so the FAP is read from this session's Chrome.
    ''' </summary>
    Private _porta As Integer
    ' Robô do eSocial deste CNPJ; um trabalho por vez (_processando).
    Private _rpa As RpaEngine
    Private _processando As Boolean = False

    ''' <summary>CNPJ do Label1, só dígitos (as consultas comparam CNPJ=@CNPJ).</summary>
    Private Function CnpjDigitos() As String
        Return RpaPastas.SomenteDigitos(Label1.Text)
    End Function

    Private Sub AxSocial_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' On failure Load returns early. _rpa stays Nothing and the date pickers are never set;
        ' Executar and FormClosed both check for this.
        _ws = WorkspaceManager.BuscarWorkspace(CnpjDigitos())
        If Not _ws.Encontrado Then
            Log("[ERRO] " & _ws.MensagemErro)
            MessageBox.Show(_ws.MensagemErro, "eSocial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _porta = RpaPortaManager.ObterPortaLivre()
        ' The RpaEngine built next gets callbacks that marshal through NaTela. The progress
        ' callback clamps to 0–100, so 130 shows as 100 and -5 as 0.
        Log($"Workspace {_ws.NomeBancoDados} — porta {_porta}.")
        ' Os callbacks do robô chegam de outra thread: passam pela thread da tela.
        _rpa = New RpaEngine(_porta, CnpjDigitos(), AddressOf Log,
                             Sub(passo, texto) Log($"[{passo}] {texto}"),
                             Sub(pct) NaTela(Sub() pbProgresso.Value = Math.Max(0, Math.Min(100, pct))),
                             Sub(texto) NaTela(Sub() lblStatus.Text = texto),
                             Sub() NaTela(Sub() HabilitarBotoes(True))) With {
            .ConnString = _ws.ConnStringCliente,
            .SiglaCliente = _ws.Sigla,
            .MaxDownloadsParalelos = 3,
            .TimeoutDownloadMin = 5,
            .MaxTentativasDownload = 3,
            .PausaEntrePedidosMs = 500,
            .UsarFallbackNavegador = True,
            .ReciclarPedidosExpirados = True}
        ' Totalizadores: por padrão os dois últimos meses fechados, fase ANTES.
        dtpInicio.Value = Date.Today.AddMonths(-2)
        ' AddMonths keeps the day of month, clamping it to the target month's last day.
        ' btnTotalizadores later uses only the year and month.
        dtpFim.Value = Date.Today.AddMonths(-1)
        ' Selects the first phase entry, which the comment above calls ANTES.
        cboFase.SelectedIndex = 0
    End Sub

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        ' Worker and robot calls are forwarded to the UI thread with a blocking Invoke, so lines
        ' keep their order.
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New Action(Of String)(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    Private Sub NaTela(acao As Action)
        ' Runs directly when already on the UI thread, so callbacks work from either thread.
        If InvokeRequired Then Invoke(acao) Else acao()
    End Sub

    Private Sub HabilitarBotoes(ativo As Boolean)
        ' btnCancelar, the screen-opening buttons and Button5 are not in this list, so they stay
        ' usable while a job runs.
        For Each b In {btnAbrirEsocial, btnSelecionarEmpresa, btnMapearFolha, btnSolicitarXml, btnCapturarNumeros, btnBaixarXml, btnTotalizadores, btnFap}
            b.Enabled = ativo
        Next
    End Sub

    ''' <summary>Roda um trabalho do robô em segundo plano, com os botões desabilitados até o fim.</summary>
    Private Sub Executar(nome As String, trabalho As Action)
        ' A Nothing robot means Load stopped at the workspace check, so the same error text is
        ' shown again.
        If _rpa Is Nothing Then
            MessageBox.Show(_ws?.MensagemErro, "eSocial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The flag and buttons are set on the UI thread before the task starts, so a second click
        ' is refused at once.
        _processando = True
        HabilitarBotoes(False)
        pbProgresso.Value = 0
        Log($"{nome}...")
        Task.Run(Sub()
                     Try
                         trabalho()
                     Catch ex As Exception
                         Log($"[ERRO] {nome}: {ex.Message}")
                         Invoke(Sub() MessageBox.Show(ex.Message, nome, MessageBoxButtons.OK, MessageBoxIcon.Error))
                     Finally
                         ' Invoke falha se a tela já foi fechada (Voltar durante o trabalho): ignorado.
                         Try
                             Invoke(Sub()
                                        _processando = False
                                        HabilitarBotoes(True)
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

    ''' <summary>Registra no LOG e mostra as contagens e a MensagemErro do resultado de um trabalho.</summary>
    Private Sub Concluir(nome As String, resultado As Object)
        ' Lists the result's public properties through reflection. For example, an object with
        ' RegistrosGravados = 7 becomes "RegistrosGravados: 7". It runs on the worker, hence the
        ' Invoke for the message box.
        Dim texto = String.Join(" | ", resultado.GetType().GetProperties().Select(Function(p) $"{p.Name}: {p.GetValue(resultado)}"))
        Log($"{nome}: {texto}")
        Invoke(Sub() MessageBox.Show(texto.Replace(" | ", vbCrLf), nome, MessageBoxButtons.OK, MessageBoxIcon.Information))
    End Sub

#Region "eSocial — trabalhos do robô"

    Private Sub btnAbrirEsocial_Click(sender As Object, e As EventArgs) Handles btnAbrirEsocial.Click
        Executar("Abrir eSocial", Sub()
                                      ' Runs as a job, so the robot buttons stay locked while
                                      ' Chrome starts.
                                      _rpa.AbrirChrome(URL_ESOCIAL)
                                      Log("[>>>] Faça o login no eSocial nessa janela e depois clique em 'Selecionar empresa'.")
                                  End Sub)
    End Sub

    Private Sub btnSelecionarEmpresa_Click(sender As Object, e As EventArgs) Handles btnSelecionarEmpresa.Click
        ' Relies on the login done in the window opened by btnAbrirEsocial.
        Executar("Selecionar empresa", Sub() _rpa.PreencherCNPJNoPortal())
    End Sub

    Private Sub btnMapearFolha_Click(sender As Object, e As EventArgs) Handles btnMapearFolha.Click
        Executar("Mapear situação da folha", Sub() Concluir("Mapear situação da folha", _rpa.RPAResumoFolha()))
    End Sub

    Private Sub btnSolicitarXml_Click(sender As Object, e As EventArgs) Handles btnSolicitarXml.Click
        Executar("Solicitar XML", Sub() Concluir("Solicitar XML", _rpa.RPASolicitaXML()))
    End Sub

    Private Sub btnCapturarNumeros_Click(sender As Object, e As EventArgs) Handles btnCapturarNumeros.Click
        Executar("Capturar números", Sub() Concluir("Capturar números", _rpa.RPAConsultaSolicitacoes()))
    End Sub

    Private Sub btnBaixarXml_Click(sender As Object, e As EventArgs) Handles btnBaixarXml.Click
        Executar("Baixar XML", Sub() Concluir("Baixar XML", _rpa.RPADownloadDireto()))
    End Sub

    Private Sub btnTotalizadores_Click(sender As Object, e As EventArgs) Handles btnTotalizadores.Click
        ' Dates and phase are read on the UI thread before the job, since the worker must not
        ' touch the controls.
        Dim ini = dtpInicio.Value, fim = dtpFim.Value, fase = cboFase.Text
        Executar("Capturar totalizadores", Sub()
                                               ' Order matters: the phase is set, the structure
                                               ' ensured and the year/month period defined before
                                               ' the capture runs.
                                               _rpa.FaseCaptura = fase
                                               _rpa.GarantirEstruturaTotalizador()
                                               _rpa.DefinirPeriodoImplementacao(ini.Year, ini.Month, fim.Year, fim.Month)
                                               Concluir("Capturar totalizadores", _rpa.RPACapturarTotalizadores())
                                           End Sub)
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        If _rpa Is Nothing Then Return
        ' Cancels the robot and, if a FAP run was ever started, the scraper too.
        _rpa.Cancelar()
        _fap?.Cancelar()
        Log("Cancelamento solicitado — o trabalho para no próximo item.")
    End Sub

    ''' <summary>
    ''' Set by btnFap inside the worker, a new scraper per run, so btnCancelar can reach it.
    ''' </summary>
    Private _fap As FapScraper

    ''' <summary>FAP da raiz do CNPJ, lido no Chrome desta sessão (porta _porta), para ESOCIAL_FAP_COLETA do banco do cliente.</summary>
    Private Sub btnFap_Click(sender As Object, e As EventArgs) Handles btnFap.Click
        Dim cnpj = CnpjDigitos()
        Executar("FAP", Sub()
                            _fap = New FapScraper With {.Porta = _porta, .ConnString = _ws.ConnStringCliente, .LogCallback = AddressOf Log}
                            ' The count is wrapped in an anonymous object so Concluir can print it
                            ' as "RegistrosGravados: n".
                            Concluir("FAP", New With {.RegistrosGravados = _fap.ColetarFap(cnpj)})
                        End Sub)
    End Sub

    ''' <summary>Ao fechar: encerra o Chrome do robô e devolve a porta ao pool.</summary>
    Private Sub AxSocial_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' When Load stopped at the workspace check, no robot was built and there is nothing to
        ' release.
        If _rpa Is Nothing Then Return
        ' The job is cancelled first, then the robot's Chrome is closed. The port goes back to the
        ' pool last.
        _rpa.Cancelar()
        _rpa.FecharChrome()
        RpaPortaManager.LiberarPorta(_porta)
    End Sub

#End Region

#Region "Vigências, partições e dashboard"

    ''' <summary>Banco do cliente encontrado no Load; senão avisa e devolve False.</summary>
    Private Function TemWorkspace() As Boolean
        ' Used by the buttons outside Executar, which need only the client database.
        If _ws.Encontrado Then Return True
        MessageBox.Show(_ws.MensagemErro, "eSocial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    Private Sub btnVigencias_Click(sender As Object, e As EventArgs) Handles btnVigencias.Click
        If Not TemWorkspace() Then Return
        ' The default FrmVigencias instance gets the CNPJ and database name through its labels,
        ' then opens non-modal.
        FrmVigencias.Label2.Text = CnpjDigitos()
        FrmVigencias.Label3.Text = _ws.NomeBancoDados
        FrmVigencias.Show()
    End Sub

    Private Sub btnParticoes_Click(sender As Object, e As EventArgs) Handles btnParticoes.Click
        If Not TemWorkspace() Then Return
        ' Opens modal, and the form is disposed when it closes.
        Using f As New FrmParticaoSolicitacao(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnDashboard_Click(sender As Object, e As EventArgs) Handles btnDashboard.Click
        If Not TemWorkspace() Then Return
        ' This button and btnDashboardNavegador pass the same arguments and differ only in which
        ' DashboardSolicitacoes method they call.
        DashboardSolicitacoes.AbrirNoSistema(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
    End Sub

    Private Sub btnDashboardNavegador_Click(sender As Object, e As EventArgs) Handles btnDashboardNavegador.Click
        If Not TemWorkspace() Then Return
        DashboardSolicitacoes.Abrir(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
    End Sub

#End Region

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Shows the default FrmPrincipal instance. Closing this form raises FormClosed, which
        ' frees the robot's Chrome and port.
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
