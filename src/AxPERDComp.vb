Imports System.IO

Public Class AxPERDComp

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    ' Mesmo banco do DCTFWeb: as tabelas PERDCOMP guardam todas as empresas e são filtradas pelo CNPJ.
    Private Const CONNECTION_STRING As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=<senha>;MultipleActiveResultSets=True;Connect Timeout=30;Encrypt=False;TrustServerCertificate=True;"
    ''' <summary>
    ''' Starting folder for the dialogs until the user picks one. After that, _pastaBase keeps the
    ''' last choice for the whole session.
    ''' </summary>
    Private Const PASTA_PADRAO As String = "C:\Downloads\ReceitaFederal\PERDCOMP"

    Private _processando As Boolean = False
    ''' <summary>
    ''' Assigned inside the worker on each Prosseguir run, a new instance every time, so Button3 can
    ''' reach the running processor.
    ''' </summary>
    Private _processador As ProcessadorPERDCOMP = Nothing
    ' Pasta base escolhida no Prosseguir; os recibos ficam na subpasta eCac_PERDCOMP<cnpj>.
    Private _pastaBase As String = PASTA_PADRAO

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        ' Calls from worker threads re-enter on the UI thread through a synchronous Invoke, so
        ' lines appear in the order they were logged.
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New Action(Of String)(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        ' Scrolls the list so the newest line stays visible.
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    Private Function Cnpj() As String
        ' Keeps only digits, so "12.345.678/0001-90" becomes "12345678000190". Nothing here checks
        ' the length.
        Return RpaPastas.SomenteDigitos(Label1.Text)
    End Function

    ''' <summary>Só um job por vez; os botões ficam desabilitados enquanto ele roda.</summary>
    Private Sub Ocupado(sim As Boolean)
        _processando = sim
        ' Only the three job-starting buttons are toggled. Button3 (cancel), Button1 and Button5
        ' stay enabled while a job runs.
        Button2.Enabled = Not sim : Button4.Enabled = Not sim : Button6.Enabled = Not sim
    End Sub

    Private Function PodeIniciar() As Boolean
        ' _processando is written only on the UI thread through Ocupado, so this check cannot
        ' interleave with another click.
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return Not _processando
    End Function

    Private Function EscolherPasta(descricao As String) As String
        Using dlg As New FolderBrowserDialog With {.Description = descricao, .ShowNewFolderButton = True, .SelectedPath = _pastaBase}
            ' An empty string signals a cancelled dialog; every caller checks for it before
            ' starting.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return ""
            Return dlg.SelectedPath
        End Using
    End Function

    ''' <summary>Roda o job numa thread de trabalho; erros vão ao LOG e a uma mensagem.</summary>
    Private Sub Rodar(titulo As String, job As Func(Of String))
        ' Marks the form busy on the UI thread before the task exists, so a quick second click is
        ' already refused.
        Ocupado(True)
        Task.Run(Sub()
                     Try
                         Dim resultado = job()
                         ' Line breaks are flattened so the result fits on one log line. The
                         ' message box keeps them.
                         Log(resultado.Replace(vbCrLf, " "))
                         Invoke(Sub() MessageBox.Show(resultado, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information))
                     Catch ex As Exception
                         Log("ERRO: " & ex.Message)
                         Invoke(Sub() MessageBox.Show(ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning))
                     Finally
                         Try
                             ' The reset sits in Finally, so the buttons return after success or
                             ' failure. The empty Catch swallows the exception Invoke throws when
                             ' the form has already been closed.
                             Invoke(Sub() Ocupado(False))
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

#Region "Passo 1 — Chrome de automação"

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' Points the shared logger at this form before opening the browser, so the start-up
            ' messages land in this log.
            SeleniumManager.Logger = AddressOf Log
            If SeleniumManager.AbrirChrome() Then
                Log("[>>>] Faça o LOGIN no e-CAC NESSA janela, abra o PER/DCOMP Web e clique em 'Prosseguir'.")
            End If
        Catch ex As Exception
            Log("[ERRO] " & ex.Message)
            MessageBox.Show(ex.Message, "Erro ao abrir navegador", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Prosseguir / Cancelar — mapeia o grid e baixa os recibos"

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If Not PodeIniciar() Then Return
        Dim pasta = EscolherPasta("Selecione a pasta onde os recibos PER/DCOMP e o CSV serão gravados:")
        If pasta = "" Then
            Log("Operação cancelada: nenhuma pasta selecionada.")
            Return
        End If
        _pastaBase = pasta
        ' The CNPJ is read on the UI thread before Rodar, because the job runs on the thread pool
        ' and must not touch Label1.
        Dim cnpjSolicitado = Cnpj()
        Rodar("PER/DCOMP", Function()
                               SeleniumManager.Logger = AddressOf Log
                               Dim driver = SeleniumManager.ObterDriver(pasta)
                               _processador = New ProcessadorPERDCOMP()
                               ' The handler is attached before processing starts, so every
                               ' message from the run reaches the log.
                               AddHandler _processador.LogEvent, AddressOf Log
                               Dim registros = _processador.ProcessarTodoGrid(driver, pasta, cnpjSolicitado)
                               ' Reports all mapped rows, then only those whose ReciboDownloaded
                               ' is True.
                               Return $"Registros mapeados: {registros.Count}{vbCrLf}" &
                                      $"Recibos gravados: {registros.Where(Function(r) r.ReciboDownloaded).Count()}{vbCrLf}Pasta: {pasta}"
                           End Function)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Ignored when idle, or when the worker has not yet created the processor. Cancelar only
        ' requests the stop; the job ends on its own later.
        If Not _processando OrElse _processador Is Nothing Then Return
        _processador.Cancelar()
        Log("Cancelamento solicitado — o processamento para na próxima página/lote.")
    End Sub

#End Region

#Region "Importar PDFs e Gerar Excel"

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        If Not PodeIniciar() Then Return
        Dim pasta = EscolherPasta("Selecione a pasta usada no 'Prosseguir' (os recibos estão na subpasta eCac_PERDCOMP<CNPJ>):")
        If pasta = "" Then Return
        _pastaBase = pasta
        Dim cnpjSolicitado = Cnpj()
        ' The PDFs are expected in a subfolder named after the CNPJ digits. For example, base
        ' "C:\Downloads\ReceitaFederal\PERDCOMP" with CNPJ 12345678000190 gives
        ' "C:\Downloads\ReceitaFederal\PERDCOMP\eCac_PERDCOMP12345678000190".
        Dim pastaPdfs = Path.Combine(pasta, "eCac_PERDCOMP" & cnpjSolicitado)
        Rodar("Importação PER/DCOMP", Function()
                                          ' FiltroCnpj restricts the import to the company shown
                                          ' in Label1. The returned list's count becomes the
                                          ' summary.
                                          Dim docs = New ImportadorPerdcompPdf With {
                                              .ConnString = CONNECTION_STRING,
                                              .LogCallback = AddressOf Log,
                                              .FiltroCnpj = cnpjSolicitado}.Executar(pastaPdfs)
                                          Return $"{docs.Count} ficha(s) importada(s) de:{vbCrLf}{pastaPdfs}"
                                      End Function)
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If Not PodeIniciar() Then Return
        Dim cnpjSolicitado = Cnpj()
        Dim caminhoExcel As String
        ' The suggested name joins the CNPJ digits and today's date as yyyyMMdd. The dialog opens
        ' in the last base folder chosen.
        Using dlg As New SaveFileDialog With {
            .Title = "Salvar planilha PER/DCOMP",
            .Filter = "Pasta de Trabalho do Excel (*.xlsx)|*.xlsx",
            .InitialDirectory = _pastaBase,
            .FileName = $"Perdcomp_{cnpjSolicitado}_{Date.Now:yyyyMMdd}.xlsx"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Geração de Excel cancelada.")
                Return
            End If
            caminhoExcel = dlg.FileName
        End Using
        Rodar("Excel PER/DCOMP", Function()
                                     ' Call is needed because a Visual Basic statement cannot
                                     ' begin with a New expression. Whatever Executar returns is
                                     ' discarded.
                                     Call New ExportadorExcelPerdcomp With {.ConnString = CONNECTION_STRING}.Executar(caminhoExcel, cnpjSolicitado)
                                     Return $"Planilha gerada:{vbCrLf}{caminhoExcel}"
                                 End Function)
    End Sub

#End Region

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Shows the default FrmPrincipal instance, then closes this form. A job still running
        ' keeps going, and Rodar's Finally tolerates the closed form.
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
