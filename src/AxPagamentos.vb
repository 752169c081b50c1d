''' <summary>
''' Imports payment-receipt PDFs, exports them to Excel and reconciles payments against receipts,
''' each scoped to the CNPJ or CPF in Label1. Each button first validates that document and collects
''' its folder or file on the UI thread. It then hands an Action to Rodar, which sets the shared
''' _processando flag, disables the three action buttons and runs the work on a thread-pool task.
''' The work reports only through Log and Aviso, which marshal to the UI thread. Rodar's Finally
''' clears the flag and re-enables the buttons whether the work succeeded or threw.
''' </summary>
Public Class AxPagamentos

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    ' Mesmo banco dos módulos da Receita (AxDCTFWeb): as tabelas têm a coluna CNPJ e cada
    ' consulta filtra pelo CNPJ do Label1.
    Private Const CONNECTION_STRING As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=<senha>;MultipleActiveResultSets=True;Connect Timeout=30;Encrypt=False;TrustServerCertificate=True;"

    ' Um trabalho por vez: os três botões ficam desabilitados enquanto ele roda.
    Private _processando As Boolean = False

    ''' <summary>CNPJ (14 dígitos) ou CPF (11) do Label1; "" e aviso quando ausente/inválido.</summary>
    Private Function CnpjSolicitado() As String
        Dim d = RpaPastas.SomenteDigitos(Label1.Text)
        ' Punctuation is stripped first, so 14 digits (CNPJ) or 11 (CPF) pass. For example,
        ' "123.456.789-09" yields "12345678909", while "1234" logs an error and warns.
        If d.Length = 14 OrElse d.Length = 11 Then Return d
        Log("[ERRO] CNPJ solicitado ausente ou inválido no Label1: '" & Label1.Text & "'")
        MessageBox.Show("O CNPJ solicitado não foi informado corretamente (Label1).", "CNPJ inválido",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
        ' An empty string is the failure signal; each caller returns at once, since the warning
        ' has already been shown.
        Return ""
    End Function

    Private Function PodeIniciar() As Boolean
        ' Only the UI thread reads and writes the flag, so two clicks cannot both pass this check.
        If Not _processando Then Return True
        MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    ''' <summary>Roda o trabalho em segundo plano com os botões desabilitados; erros vão ao LOG.</summary>
    Private Sub Rodar(titulo As String, trabalho As Action)
        _processando = True
        ' Button5 (Voltar) is not disabled, so the form can close while the work is still running.
        Button1.Enabled = False : Button2.Enabled = False : Button3.Enabled = False
        Task.Run(Sub()
                     Try
                         ' The Action runs off the UI thread, which is why the handlers' lambdas
                         ' touch controls only through Log and Aviso.
                         trabalho()
                     Catch ex As Exception
                         Log("ERRO: " & ex.Message)
                         ' Invoke throws once the form is closed. The inner Try keeps that from
                         ' escaping the task.
                         Try
                             Invoke(Sub() MessageBox.Show(ex.Message, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error))
                         Catch
                         End Try
                     Finally
                         Try
                             ' The flag and buttons are reset together on the UI thread, after
                             ' success or failure alike.
                             Invoke(Sub()
                                        _processando = False
                                        Button1.Enabled = True : Button2.Enabled = True : Button3.Enabled = True
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

    Private Sub Aviso(msg As String, titulo As String)
        ' Invoke blocks the worker until the box is dismissed. The buttons therefore come back
        ' only after the user closes the final message.
        Invoke(Sub() MessageBox.Show(msg, titulo, MessageBoxButtons.OK, MessageBoxIcon.Information))
    End Sub

#Region "Importar comprovantes (PDF)"

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        If Not PodeIniciar() Then Return
        Dim cnpj = CnpjSolicitado()
        If cnpj = "" Then Return

        Dim pasta As String
        Using dlg As New FolderBrowserDialog With {
            .Description = "Selecione a pasta com os PDFs dos comprovantes de arrecadação:"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Importação cancelada: nenhuma pasta selecionada.")
                Return
            End If
            pasta = dlg.SelectedPath
        End Using
        ' Only the selected folder itself is searched, not its subfolders. The check runs before
        ' Rodar, so an empty folder never starts a job.
        If IO.Directory.GetFiles(pasta, "*.pdf").Length = 0 Then
            Log("Nenhum PDF na pasta: " & pasta)
            MessageBox.Show("Nenhum PDF encontrado na pasta selecionada.", "Importar comprovantes",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Rodar("Importar comprovantes",
              Sub()
                  Dim imp As New ImportadorComprovantePdf With {
                      .ConnString = CONNECTION_STRING, .FiltroCnpj = cnpj, .LogCallback = AddressOf Log}
                  ' Executar returns only what this run recorded. TotalNoBanco, read afterwards,
                  ' is the total stored for the CNPJ.
                  Dim gravados = imp.Executar(pasta)
                  Log($"Comprovantes gravados: {gravados.Count} | total no banco (CNPJ {cnpj}): {imp.TotalNoBanco}")
                  Aviso($"Comprovantes gravados: {gravados.Count}{vbCrLf}Total no banco: {imp.TotalNoBanco}",
                        "Importar comprovantes")
              End Sub)
    End Sub

#End Region

#Region "Gerar Excel"

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If Not PodeIniciar() Then Return
        Dim cnpj = CnpjSolicitado()
        If cnpj = "" Then Return

        Dim caminho As String
        ' No InitialDirectory is set. The suggested name is "Comprovantes_" plus the digits plus
        ' today's date as yyyyMMdd.
        Using dlg As New SaveFileDialog With {
            .Title = "Salvar planilha dos comprovantes",
            .Filter = "Pasta de Trabalho do Excel (*.xlsx)|*.xlsx",
            .FileName = $"Comprovantes_{cnpj}_{Date.Now:yyyyMMdd}.xlsx"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Geração de Excel cancelada.")
                Return
            End If
            caminho = dlg.FileName
        End Using

        Rodar("Excel comprovantes",
              Sub()
                  Log($"Gerando Excel: {caminho}")
                  Dim exp As New ExportadorExcelComprovantes With {.ConnString = CONNECTION_STRING}
                  exp.Executar(caminho, cnpj)
                  Log("Excel gerado: " & caminho)
                  Aviso($"Planilha gerada:{vbCrLf}{caminho}", "Excel comprovantes")
              End Sub)
    End Sub

#End Region

#Region "Conciliar pagamentos × comprovantes"

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If Not PodeIniciar() Then Return
        Dim cnpj = CnpjSolicitado()
        If cnpj = "" Then Return

        ' A pasta dos PDFs só serve ao reparo (vincula o CaminhoArquivo da linha reconstruída).
        Dim reparar = chkReparar.Checked
        ' Stays empty when repair is off, so the conciliator gets an empty PastaPdfs and no folder
        ' dialog appears.
        Dim pastaPdfs As String = ""
        If reparar Then
            Using dlg As New FolderBrowserDialog With {
                .Description = "Selecione a pasta dos PDFs de pagamento (PAG_*.pdf) para o reparo:"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then
                    Log("Conciliação cancelada: nenhuma pasta selecionada.")
                    Return
                End If
                pastaPdfs = dlg.SelectedPath
            End Using
        End If

        Rodar("Conciliação",
              Sub()
                  Dim conc As New ConciliadorPagamentosComprovantes With {
                      .ConnString = CONNECTION_STRING, .LogCallback = AddressOf Log,
                      .RepararFaltantes = reparar, .PastaPdfs = pastaPdfs}
                  ' Only counts and totals reach the box. For each check, True prints CONFERE and
                  ' False prints DIVERGE, with sums formatted to two decimals.
                  Dim r = conc.Executar(cnpj)
                  Aviso($"Contagem: {If(r.ContagemConfere, "CONFERE", "DIVERGE")} " &
                        $"({r.QtdArquivosPagamentos} pagamento(s) × {r.QtdComprovantes} comprovante(s)){vbCrLf}" &
                        $"Soma: {If(r.SomaConfere, "CONFERE", "DIVERGE")} " &
                        $"({r.SomaValorPagamentos:N2} × {r.SomaTotalComprovantes:N2}){vbCrLf}" &
                        $"Documentos sem comprovante: {r.DocsSemComprovante.Count}{vbCrLf}" &
                        $"Comprovantes sem pagamento: {r.ComprovantesSemPagamento.Count}{vbCrLf}{vbCrLf}" &
                        "As listas estão na aba LOG.", "Conciliação")
              End Sub)
    End Sub

#End Region

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        ' Worker calls hop to the UI thread and wait there, which keeps lines in call order.
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New Action(Of String)(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        ' Keeps the newest entry in view.
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' Shows the default FrmPrincipal instance again before closing this one.
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
