' A Windows form that drives a DCTFWeb download and report workflow for one taxpayer, whose number
' is always read from Label1 and validated before any action uses it. Button1 starts or reuses a
' Chrome instance with a remote-debugging port and its own profile folder. Button2 checks that
' port, asks for a destination folder and hands the port, connection string and CNPJ to
' RaspagemDCTFWeb on a background task. Button3 and Button6 import XMLs from a chosen folder with
' ImportadorXmlDctfWeb, then write a CSV built here from SQL or an Excel file through
' ExportadorExcelDctfWeb. The _processando flag blocks a second job while one runs, and Log moves
' worker-thread messages onto the list box.
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Microsoft.Data.SqlClient

Public Class AxDCTFWeb

    ''' <summary>
    ''' One port number serves three uses: it is the Chrome launch argument, the port probed at
    ''' /json/version, and the Porta handed to the scraper. It is also part of the profile folder
    ''' name, so changing it starts a fresh, logged-out profile.
    ''' </summary>
    Private Const PORTA_DCTF As Integer = 9222
    Private Const URL_DCTF As String = "https://dctfweb.cav.receita.fazenda.gov.br/AplicacoesWeb/DCTFWeb/Paginas/ListaDctfs.aspx"
    Private Const CONNECTION_STRING As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=<senha>;MultipleActiveResultSets=True;Connect Timeout=30;Encrypt=False;TrustServerCertificate=True;"

    ''' <summary>
    ''' Shared by every probe, and the short timeout makes a closed or hung port fail within 1.5 s
    ''' instead of the HttpClient default. Button1's wait loop relies on this to keep each iteration
    ''' short.
    ''' </summary>
    Private Shared ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromMilliseconds(1500)}

    ' Contribuinte cujas declarações serão baixadas (digitos apenas)
    Private _cnpj As String = ""
    ''' <summary>
    ''' Only touched on the UI thread: it is set in the click handlers before Task.Run and cleared
    ''' through Invoke in each Finally, so the check and the set cannot interleave.
    ''' </summary>
    Private _processando As Boolean = False

    ' -----------------------------------------------------------------------
    ' Solicitante: em todos os fluxos deste RPA o CNPJ solicitado é lido
    ' DIRETAMENTE de Label1 (formato "CNPJ: 00000000000000", também aceita
    ' CPF). Nada é auto-detectado de fora — sempre validamos ANTES de
    ' prosseguir (pasta padrão ReceitaFederal do contribuinte, ImportadorXml,
    ' CSV, Excel, etc.).
    ' -----------------------------------------------------------------------

    ''' <summary>Mantém apenas os dígitos.</summary>
    Private Shared Function SoDigitos(s As String) As String
        ' Null and empty both give "", which CnpjSolicitado then rejects because its length is
        ' neither 11 nor 14.
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New StringBuilder(s.Length)
        For Each ch As Char In s
            If Char.IsDigit(ch) Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Lê o CNPJ/CPF solicitado do Label1 (fonte ÚNICA de identificação do
    ''' solicitante em TODO o RPA). Só aceita 14 dígitos (CNPJ) ou 11
    ''' (CPF); qualquer outro conteúdo retorna "" (inválido / ausente).
    ''' </summary>
    Private Function CnpjSolicitado() As String
        ' Every digit anywhere in the label counts, so punctuation is dropped. For example "CNPJ:
        ' 12.345.678/0001-95" gives "12345678000195", which has 14 digits and is accepted, while
        ' any extra number in the text changes the length and makes the result "".
        Dim d As String = SoDigitos(Label1.Text)
        Return If(d.Length = 14 OrElse d.Length = 11, d, "")
    End Function

    ''' <summary>
    ''' Valida o CNPJ solicitado (Label1) ANTES de qualquer ação que use o
    ''' CNPJ como chave do fluxo. Centraliza o padrão de validação +
    ''' mensagem ao usuário usado em RPA / Baixar XML / Importar XML /
    ''' Gerar CSV / Gerar Excel.
    ''' </summary>
    Private Function ValidarCnpjSolicitado(ByRef cnpj As String) As Boolean
        ' The ByRef argument is overwritten even on failure, so callers receive "" when False is
        ' returned.
        cnpj = CnpjSolicitado()
        If cnpj = "" Then
            ' The raw label text is logged so the user can see which characters produced the wrong
            ' digit count.
            Log("[ERRO] CNPJ solicitado ausente ou inválido no Label1: '" & Label1.Text & "'")
            MessageBox.Show("O CNPJ solicitado não foi informado corretamente (Label1)." & vbCrLf & vbCrLf &
                            "Informe 14 dígitos (CNPJ) ou 11 (CPF) antes de prosseguir.",
                            "CNPJ inválido", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>Carrega o CNPJ solicitado de Label1 ao abrir o formulário.</summary>
    Private Sub AxDCTFWeb_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Only reports the state at load time. Button2 reads Label1 again before downloading, so a
        ' later change to the label still takes effect.
        _cnpj = CnpjSolicitado()
        If _cnpj <> "" Then
            Log($"CNPJ solicitado: {_cnpj} — apenas as declarações deste número serão baixadas.")
        Else
            Log("[AVISO] Nenhum CNPJ válido em Label1. Informe o CNPJ antes de clicar em 'Prosseguir'.")
        End If
    End Sub

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        ' When called from a worker thread, Log re-enters itself on the UI thread. Invoke is
        ' synchronous, so the worker waits until the line has been added.
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New DelegateLog(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        ' Scrolls so the newest entry stays visible.
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

    ''' <summary>
    ''' Gives Control.Invoke a delegate type that carries the message argument back into Log.
    ''' </summary>
    Private Delegate Sub DelegateLog(msg As String)

#Region "Chrome — abertura de automação"

    Private Function ChromeDebugAtivo(porta As Integer) As Boolean
        Try
            ' Blocks the calling thread, which is the UI thread in Button1 and Button2, for at
            ' most the 1.5 s timeout. A port answered by something other than a DevTools endpoint
            ' fails the text check. Refused connections, timeouts and HTTP errors all end in the
            ' Catch and return False.
            Dim r = _http.GetStringAsync($"http://127.0.0.1:{porta}/json/version").GetAwaiter().GetResult()
            Return r.IndexOf("webSocketDebuggerUrl", StringComparison.OrdinalIgnoreCase) >= 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Paths are tried in order and the first existing file wins. An empty result makes Button1
    ''' throw its "not found" error.
    ''' </summary>
    Private Function LocalizarChrome() As String
        Dim candidatos As String() = {
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google\Chrome\Application\chrome.exe"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google\Chrome\Application\chrome.exe"),
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google\Chrome\Application\chrome.exe"),
            "/usr/bin/chromium"}
        For Each c In candidatos
            If IO.File.Exists(c) Then Return c
        Next
        Return ""
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Try
            ' Se já existe um Chrome de automação com a porta de debug aberta, reutiliza.
            If ChromeDebugAtivo(PORTA_DCTF) Then
                Log($"[OK] Chrome de automação já aberto na porta {PORTA_DCTF} — reutilizando.")
                Log("[>>>] Se ainda não fez o login no e-CAC NESSA janela, faça agora e clique em 'Prosseguir'.")
                Return
            End If

            Dim chrome = LocalizarChrome()
            If chrome = "" Then Throw New Exception("chrome.exe não foi encontrado nos caminhos padrão. Instale o Google Chrome ou informe o caminho de instalação.")

            ' Sem --user-data-dir dedicado, um Chrome já aberto com perfil padrão
            ' receberia a nova URL nele, SEM a porta de debug (--remote-debugging-port).
            Dim userDataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                          "RpaDctfWeb", $"P{PORTA_DCTF}")
            ' Does nothing if the folder already exists, so the same profile folder is reused on
            ' every launch.
            Directory.CreateDirectory(userDataDir)

            ' The profile path and the URL are wrapped in quotes so that spaces in them do not
            ' split the command-line arguments.
            Dim args = $"--remote-debugging-port={PORTA_DCTF} " &
                       $"--user-data-dir=""{userDataDir}"" " &
                       "--no-first-run --no-default-browser-check --start-maximized " &
                       $"""{URL_DCTF}"""

            Log($"Abrindo Chrome de automação (porta {PORTA_DCTF})...")
            ' Launches the executable directly with the argument string instead of going through
            ' the shell.
            Process.Start(New ProcessStartInfo(chrome, args) With {.UseShellExecute = False})

            ' Aguarda a porta de depuração responder (até 15 s) e confirma que
            ' este Chrome realmente é a nossa instância de automação.
            Dim limite As Date = Date.Now.AddSeconds(15)
            ' Polls on the UI thread, so the form stops responding during the wait. Each pass can
            ' take up to 1.5 s of probing plus 0.4 s of sleep, which lets the total run somewhat
            ' past 15 s.
            Do While Date.Now < limite AndAlso Not ChromeDebugAtivo(PORTA_DCTF)
                Thread.Sleep(400)
            Loop
            ' One last probe after the deadline decides success, so a port that opens just as the
            ' loop ends is still accepted.
            If Not ChromeDebugAtivo(PORTA_DCTF) Then
                Throw New Exception($"O Chrome abriu, mas a porta de depuração {PORTA_DCTF} não respondeu. " &
                    "Feche TODAS as janelas do Chrome (confira também o Gerenciador de Tarefas) " &
                    "e clique em 'Acessar' novamente.")
            End If

            Log($"[OK] Chrome aberto (porta {PORTA_DCTF}).")
            Log("[>>>] Faça o LOGIN no e-CAC NESSA janela e depois clique em 'Prosseguir'.")

        Catch ex As Exception
            ' Both failures, Chrome not found and port not answering, end here as a log line plus
            ' a dialog, and the form stays usable.
            Log($"[ERRO] {ex.Message}")
            MessageBox.Show(ex.Message, "Erro ao abrir navegador", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region "Prosseguir — baixa recibos e XMLs em pasta escolhida pelo usuário"

    ''' <summary>
    ''' Requires a Chrome instance from Button1 that answers on the port, a valid CNPJ in Label1 and
    ''' a chosen folder. Only then is the download started in the background.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Only confirms that the debug port answers. Whether the user has logged in cannot be
        ' checked here.
        If Not ChromeDebugAtivo(PORTA_DCTF) Then
            MessageBox.Show("O navegador de automação não está aberto." & vbCrLf &
                            "Clique em 'Acessar', faça o login no e-CAC e tente novamente.",
                            "Fluxo incompleto", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' CNPJ solicitado: lido de Label1 (fonte ÚNICA; nada de auto-detectado).
        ' O download passará a baixar SOMENTE as declarações deste contribuinte.
        Dim cnpjSolicitado As String = ""
        If Not ValidarCnpjSolicitado(cnpjSolicitado) Then Return
        _cnpj = cnpjSolicitado
        Log($"CNPJ solicitado: {cnpjSolicitado} — declarações de outros contribuintes serão ignoradas.")

        ' Pergunta ao usuário onde gravar os arquivos baixados.
        Dim pastaArquivos As String = ""
        Using dlg As New FolderBrowserDialog With {
            .Description = "Selecione a pasta onde os recibos e XMLs da DCTF Web serão gravados:",
            .ShowNewFolderButton = True,
            .SelectedPath = IO.Path.Combine("C:\Downloads\ReceitaFederal\DCTFWeb", cnpjSolicitado)}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Operação cancelada: nenhuma pasta selecionada.")
                Return
            End If
            pastaArquivos = dlg.SelectedPath
        End Using

        Log("Pasta de destino selecionada: " & pastaArquivos)

        ' The flag is set and the button disabled before the task starts, so a second click is
        ' refused by the _processando check.
        _processando = True
        Button2.Enabled = False
        ' The task is not awaited, so the handler returns at once. Every exception has to be
        ' caught inside the lambda because nothing observes the task.
        Task.Run(Sub()
                     Try
                         ' Log is passed as the callback because it marshals to the UI thread on
                         ' its own. The completion callback receives four counts and shows them
                         ' together with the CNPJ and the folder.
                         Dim raspagem As New RaspagemDCTFWeb With {
                             .Porta = PORTA_DCTF,
                             .ConnString = CONNECTION_STRING,
                             .Cnpj = cnpjSolicitado,
                             .FiltrarPorCnpj = True,
                             .IncluirFiliais = False,
                             .PastaDestino = pastaArquivos,
                             .BaixarRecibo = True,
                             .BaixarXml = True,
                             .LogCallback = AddressOf Log,
                             .FinalizadoCallback = Sub(gravados, recibos, xmls, paginas)
                                                       ' The completion callback may run off the UI thread,
                                                       ' so the summary dialog is marshalled through the
                                                       ' form's Invoke.
                                                       Invoke(Sub()
                                                                  MessageBox.Show($"DCTF Web concluída!{vbCrLf}{vbCrLf}" &
                                                                       $"CNPJ solicitado: {cnpjSolicitado}{vbCrLf}" &
                                                                       $"Declarações gravadas: {gravados}{vbCrLf}" &
                                                                       $"Recibos baixados: {recibos}{vbCrLf}" &
                                                                       $"XMLs de saída baixados: {xmls}{vbCrLf}" &
                                                                       $"Páginas lidas: {paginas}{vbCrLf}{vbCrLf}" &
                                                                       $"Arquivos gravados em:{vbCrLf}{pastaArquivos}",
                                                                       "Concluído",
                                                                       MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                              End Sub)
                                                   End Sub
                         }
                         ' Runs entirely on the pool thread. Any exception it raises goes to the
                         ' log, not to a dialog.
                         raspagem.Executar()
                     Catch ex As Exception
                         Log("ERRO: " & ex.Message)
                     Finally
                         ' Invoke fails once the form has been closed, for example through
                         ' Button5, while the task runs. The empty Catch swallows that so the
                         ' background task ends quietly.
                         Try
                             Invoke(Sub()
                                        _processando = False
                                        Button2.Enabled = True
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

#End Region

#Region "Gerar Planilha CSV"

    ''' <summary>
    ''' Gera um CSV legível por Excel a partir dos dados já importados para o SQL.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' Same guard as Button2, but this flow does not need Chrome; it only needs a valid CNPJ
        ' and a folder of XMLs.
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' CNPJ solicitado: lido de Label1 (fonte ÚNICA; nada de auto-detectado).
        Dim cnpjSolicitado As String = ""
        If Not ValidarCnpjSolicitado(cnpjSolicitado) Then Return

        ' Pergunta ao usuário qual pasta de XMLs baixados importar.
        Dim pastaXmls As String = ""
        Using dlg As New FolderBrowserDialog With {
            .Description = "Selecione a pasta com os XMLs baixados da DCTF Web:"}
            ' Cancelling this dialog returns without a log line, unlike the other two flows.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            pastaXmls = dlg.SelectedPath
        End Using

        _processando = True
        Button3.Enabled = False
        Task.Run(Sub()
                     Try
                         ' 1) Importa os XMLs da pasta para o SQL.
                         Dim importador As New ImportadorXmlDctfWeb With {
                             .ConnString = CONNECTION_STRING,
                             .PastaOrigem = pastaXmls,
                             .MoverProcessados = True,
                             .LogCallback = AddressOf Log
                         }
                         ' The import runs first, so the CSV includes these XMLs. The query also
                         ' returns any rows already stored for the CNPJ, not only the rows from
                         ' this folder.
                         importador.Executar()

                         ' 2) Gera o CSV com os saldos a pagar do CNPJ solicitado.
                         ExportarCsvResumo(Path.Combine(pastaXmls, $"DctfWeb_Resumo_{cnpjSolicitado}.csv"), cnpjSolicitado)
                     Catch ex As Exception
                         ' If the import throws, the CSV step is skipped and only this log line
                         ' reports it.
                         Log("ERRO: " & ex.Message)
                     Finally
                         Try
                             Invoke(Sub()
                                        _processando = False
                                        Button3.Enabled = True
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Exporta para CSV os créditos a pagar das declarações já importadas no SQL,
    ''' filtrando só o contribuinte de <paramref name="cnpjFiltro"/>.
    ''' </summary>
    Private Sub ExportarCsvResumo(caminho As String, cnpjFiltro As String)
        ' STUFF inserts '/' after the first two characters, e.g. '032024' becomes '03/2024'. The
        ' WHERE clause strips '.', '/' and '-' so a stored "12.345.678/0001-95" matches the
        ' digits-only parameter. NULL becomes '', which never equals an 11 or 14 digit value.
        ' Periods are sorted by year, then month, both descending.
        Dim sql As String =
            "SELECT d.InscContrib, d.NomeContribuinte, STUFF(d.PerApuracao,3,0,'/') AS Periodo," &
            " d.NumRecibo, c.CodReceita, c.CtDescricaoTributo, c.CtValor, c.SaldoAPagar" &
            " FROM dbo.DctfWebXmlCreditos c" &
            " INNER JOIN dbo.DctfWebXmlDeclaracoes d ON d.Id = c.XmlId" &
            " WHERE REPLACE(REPLACE(REPLACE(ISNULL(d.InscContrib,''),'.',''),'/',''),'-','') = @cnpj" &
            " ORDER BY d.InscContrib, SUBSTRING(d.PerApuracao,3,4) DESC, LEFT(d.PerApuracao,2) DESC, c.CodReceita"

        ' The existing file is overwritten (append is False). The BOM lets Excel detect UTF-8 for
        ' accented names. The file is created before the query runs, so a database error leaves a
        ' file containing only the header.
        Using w As New StreamWriter(caminho, False, New UTF8Encoding(True))
            ' Semicolons are used as separators, matching the delimiter Excel uses by default when
            ' the list separator is a comma-decimal one.
            w.WriteLine("CNPJ;Contribuinte;Periodo;Recibo;CodReceita;Tributo;ValorApurado;SaldoAPagar")
            Using con As New SqlConnection(CONNECTION_STRING)
                con.Open()
                Using cmd As New SqlCommand(sql, con)
                    ' Twenty characters is enough for the 11- or 14-digit value that
                    ' ValidarCnpjSolicitado guarantees.
                    cmd.Parameters.Add("@cnpj", SqlDbType.VarChar, 20).Value = cnpjFiltro
                    Using rd = cmd.ExecuteReader()
                        Do While rd.Read()
                            ' String.Join turns DBNull into an empty field. Only the tax
                            ' description has its semicolons replaced with commas, so the other
                            ' text columns are written unchanged. Amounts use N2 with the current
                            ' culture, so 1234.5 becomes "1.234,50" under pt-BR, and NULL amounts
                            ' become "0,00" under the same culture.
                            w.WriteLine(String.Join(";",
                                rd("InscContrib"),
                                rd("NomeContribuinte"),
                                rd("Periodo"),
                                rd("NumRecibo"),
                                rd("CodReceita"),
                                CStr(rd("CtDescricaoTributo")).Replace(";", ","),
                                CDec(If(IsDBNull(rd("CtValor")), 0D, rd("CtValor"))).ToString("N2"),
                                CDec(If(IsDBNull(rd("SaldoAPagar")), 0D, rd("SaldoAPagar"))).ToString("N2")))
                        Loop
                    End Using
                End Using
            End Using
        End Using

        Log("Relatório CSV gerado: " & caminho)
        ' Abre no Explorador (Excel abre se estiver associado)
        Try
            ' Opens the file with whatever application is associated with .csv. Failures are
            ' ignored because the file has already been written and logged.
            Process.Start(New ProcessStartInfo(caminho) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

#End Region

#Region "Voltar"

    ''' <summary>
    ''' A background task may still be running when this form closes; its Finally then fails to
    ''' Invoke and swallows the error.
    ''' </summary>
    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

#Region "Gerar planilha — importa XMLs e gera relatório Excel"

    ''' <summary>
    ''' Needs a valid CNPJ, a folder of downloaded files and a target .xlsx path, collected in that
    ''' order. Cancelling either dialog logs the reason and starts nothing.
    ''' </summary>
    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Solicitante: CNPJ lido de Label1 (única fonte de verdade).
        Dim cnpjSolicitado As String = ""
        If Not ValidarCnpjSolicitado(cnpjSolicitado) Then Return

        ' Pergunta onde estão os XMLs baixados.
        Dim pastaXml As String = ""
        Using dlg As New FolderBrowserDialog With {
            .Description = "Selecione a pasta com os XMLs (e ZIPs) baixados da DCTF Web:",
            .SelectedPath = IO.Path.Combine("C:\Downloads\ReceitaFederal\DCTFWeb", cnpjSolicitado)}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Geração de planilha cancelada: nenhuma pasta selecionada.")
                Return
            End If
            pastaXml = dlg.SelectedPath
        End Using

        ' Escolhe onde salvar o arquivo Excel
        Dim caminhoExcel As String = ""
        ' The suggested name combines the CNPJ with today's date in yyyyMMdd form and starts in
        ' the XML folder. The dialog's own overwrite prompt decides whether an existing file may
        ' be replaced.
        Using dlg As New SaveFileDialog With {
            .Title = "Salvar relatório da DCTF Web",
            .Filter = "Pasta de Trabalho do Excel (*.xlsx)|*.xlsx",
            .InitialDirectory = pastaXml,
            .FileName = $"DctfWeb_Relatorio_{cnpjSolicitado}_{Date.Now:yyyyMMdd}.xlsx"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Log("Geração de Excel cancelada.")
                Return
            End If
            caminhoExcel = dlg.FileName
        End Using

        ' Same single-job guard as the other flows: Button6 is disabled and the flag is set before
        ' the work starts.
        _processando = True
        Button6.Enabled = False
        Task.Run(Sub()
                     Try
                         Log("Importando XMLs da pasta antes de gerar a planilha...")

                         ' 1) Importa XMLs para o SQL antes de gerar a planilha
                         Dim imp As New ImportadorXmlDctfWeb With {
                             .ConnString = CONNECTION_STRING,
                             .PastaOrigem = pastaXml,
                             .MoverProcessados = True,
                             .LogCallback = AddressOf Log
                         }
                         ' Import and export run in sequence on the same pool thread, so the
                         ' export reads the rows this import just stored.
                         imp.Executar()

                         ' 2) Gera o Excel a partir dos dados importados
                         Log($"Gerando Excel: {caminhoExcel}")
                         Dim exp As New ExportadorExcelDctfWeb With {
                             .ConnString = CONNECTION_STRING,
                             .CaminhoArquivo = caminhoExcel,
                             .FiltroCnpj = cnpjSolicitado,
                             .AbrirAposGerar = True,
                             .LogCallback = AddressOf Log
                         }
                         ' An empty string is the only failure signal checked here. Any other text
                         ' is shown to the user as the result.
                         Dim resultado = exp.Executar()
                         ' The result dialog is marshalled to the UI thread. If the form has
                         ' already closed, the exception is caught below and logged.
                         Invoke(Sub()
                                    If resultado <> "" Then
                                        MessageBox.Show(
                                            $"Relatório gerado com sucesso!{vbCrLf}{vbCrLf}{resultado}",
                                            "Excel DCTF Web", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    Else
                                        MessageBox.Show(
                                            "Nenhum dado importado encontrado ou ocorreu um erro. Verifique o log.",
                                            "Excel DCTF Web", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    End If
                                End Sub)
                     Catch ex As Exception
                         ' An exception from the import or the export ends up here, and in that
                         ' case no result dialog appears.
                         Log("ERRO ao gerar Excel: " & ex.Message)
                     Finally
                         Try
                             Invoke(Sub()
                                        _processando = False
                                        Button6.Enabled = True
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

#End Region

End Class
