' Downloads each order's PDF over HTTP in parallel and returns how many succeeded.
' ExecutarDownloadsAsync shares one HttpClient among tasks gated by a semaphore. Each task runs
' BaixarPedidoAsync, which retries TentarBaixarAsync until the order reaches a final status.
' TentarBaixarAsync classifies the response and streams the body to a ".part" file, which is then
' renamed. Any task that detects a lost session sets _sessaoInvalida, and every other order sees
' it before its next attempt and stops.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading

Partial Public Class RpaEngine

    ' =====================================================================
    '  DOWNLOAD PARALELO DE PDFs (byte a byte, sem navegador)
    ' =====================================================================
    '
    '  Baixa os PDFs dos pedidos direto via HttpClient.
    '
    '  - Paralelismo configurável (MaxDownloadsParalelos).
    '  - Reciclagem: pedido que a SESSÃO autenticada responde "não existe"
    '    (404/410) é marcado Indisponivel + PodeReciclar NA MESMA PASSADA.
    '  - Sessão expirada (redireciona pra login, 401/403) DERRUBA tudo:
    '    marca SessaoExpirada e os demais pedidos não são tentados.
    ' =====================================================================

    Private Async Function ExecutarDownloadsAsync(fila As List(Of PedidoDownload), pasta As String) As Task(Of Integer)
        ' Success counter shared by concurrent tasks, so it is only incremented under the trava
        ' lock.
        Dim baixados As Integer = 0
        Dim trava As Object = New Object()

        Using http As New HttpClient(CriarHandlerHttp())
            ' Clamped to at least one minute, so a zero or negative setting still gives a usable
            ' timeout.
            http.Timeout = TimeSpan.FromMinutes(Math.Max(1, TimeoutDownloadMin))
            AplicarCabecalhos(http)

            ' Caps how many downloads run at once. The minimum of 1 keeps WaitAsync from blocking
            ' forever when the setting is zero.
            Dim sem As New SemaphoreSlim(Math.Max(1, MaxDownloadsParalelos))
            Dim tarefas As New List(Of Task)

            For Each pedido In fila
                ' A task is created for every order up front, but only as many as the semaphore
                ' allows get past WaitAsync at a time.
                tarefas.Add(Task.Run(Async Function()
                                         Await sem.WaitAsync()
                                         Try
                                             If Await BaixarPedidoAsync(http, pedido, pasta) Then
                                                 SyncLock trava
                                                     baixados += 1
                                                 End SyncLock
                                             End If
                                         Finally
                                             ' Released in Finally so an exception cannot
                                             ' permanently consume a slot and stall the remaining
                                             ' orders.
                                             sem.Release()
                                         End Try
                                     End Function))
            Next

            Await Task.WhenAll(tarefas)
        End Using

        Return baixados
    End Function

    Private Async Function BaixarPedidoAsync(http As HttpClient, pedido As PedidoDownload, pasta As String) As Task(Of Boolean)
        ' Guarantees at least one attempt even if the configured count is zero.
        Dim maxTentativas = Math.Max(1, MaxTentativasDownload)

        For tentativa = 1 To maxTentativas
            If _cancelado Then Return False

            ' The flag may have been set by another order's attempt. This order is marked expired
            ' without attempting, and any earlier error text is kept.
            If _sessaoInvalida Then
                pedido.Status = StatusPedido.SessaoExpirada
                If pedido.Erro.Length = 0 Then
                    pedido.Erro = "Sessao invalidada por outro pedido — nao tentado."
                End If
                Return False
            End If

            Await TentarBaixarAsync(http, pedido, pasta)

            ' Success and the two final failures stop retrying. Any other status, such as
            ' ErroRede, falls through to another attempt.
            Select Case pedido.Status
                Case StatusPedido.Sucesso
                    Return True
                Case StatusPedido.Indisponivel, StatusPedido.SessaoExpirada
                    Return False
            End Select

            If tentativa < MaxTentativasDownload AndAlso Not _cancelado Then
                ' Linear backoff. With 3 attempts it waits 1200 ms after the first and 2400 ms
                ' after the second, and not after the last.
                Await Task.Delay(1200 * tentativa)
            End If
        Next

        ' Attempts exhausted. The order keeps the status and error from its last try.
        Return False
    End Function

    Private Async Function TentarBaixarAsync(http As HttpClient, pedido As PedidoDownload, pasta As String) As Task
        Dim url = String.Format(URL_DOWNLOAD_PEDIDO, pedido.NumSolicitacao)

        Try
            ' ResponseHeadersRead lets the status and headers be checked before the body is
            ' streamed.
            Using resp = Await http.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                Dim codigo = CInt(resp.StatusCode)
                Dim uriResposta = UriFinal(resp)

                ' Checked before the status code, so a login page returned with HTTP 200 still
                ' counts as an expired session.
                If UrlEhLogin(uriResposta) Then
                    pedido.Status = StatusPedido.SessaoExpirada
                    pedido.Erro = $"Redirecionado para login ({uriResposta})."
                    _sessaoInvalida = True
                    Return
                End If

                If codigo = 401 OrElse codigo = 403 Then
                    pedido.Status = StatusPedido.SessaoExpirada
                    pedido.Erro = $"HTTP {codigo} — o perfil atual nao tem acesso a este pedido."
                    _sessaoInvalida = True
                    Return
                End If

                ' A missing order cannot be fixed by retrying, so it is flagged for recycling
                ' right away.
                If codigo = 404 OrElse codigo = 410 Then
                    pedido.Status = StatusPedido.Indisponivel
                    pedido.Erro = $"HTTP {codigo} — pedido nao existe mais no portal."
                    pedido.PodeReciclar = True
                    Return
                End If

                ' Other non-success codes become ErroRede, which BaixarPedidoAsync retries.
                If Not resp.IsSuccessStatusCode Then
                    pedido.Status = StatusPedido.ErroRede
                    pedido.Erro = $"HTTP {codigo} {resp.ReasonPhrase}"
                    Return
                End If

                Dim tipo = ""
                If resp.Content.Headers.ContentType IsNot Nothing AndAlso resp.Content.Headers.ContentType.MediaType IsNot Nothing Then
                    tipo = resp.Content.Headers.ContentType.MediaType.ToLowerInvariant()
                End If

                ' An HTML or JSON body is not a PDF. Only its start is read and handed to the
                ' classifier.
                If tipo.Contains("html") OrElse tipo.Contains("json") Then
                    Dim corpo = Await LerInicioAsync(resp, 6000)
                    ClassificarRespostaHtml(pedido, corpo)
                    Return
                End If

                Dim destino = pasta
                If SubpastaPorCompetencia Then
                    destino = Path.Combine(pasta, pedido.Competencia())
                    If Not Directory.Exists(destino) Then
                        Directory.CreateDirectory(destino)
                    End If
                End If

                Dim nome = NomeArquivoResposta(resp, pedido)
                Dim caminhoFinal = Path.Combine(destino, nome)
                Dim caminhoTemp = caminhoFinal & ".part"

                ' An existing final file counts as success without downloading, unless
                ' ForcarRedownload is set.
                If File.Exists(caminhoFinal) AndAlso Not ForcarRedownload Then
                    GravarSucessoDownload(pedido, caminhoFinal, New FileInfo(caminhoFinal).Length)
                    pedido.Status = StatusPedido.Sucesso
                    Log($"[OK] {pedido.NumSolicitacao}: ja existia em disco — marcado no banco.")
                    Return
                End If

                ' The body goes to a ".part" file first, so an interrupted copy never appears
                ' under the final name.
                Using fs As New FileStream(caminhoTemp, FileMode.Create, FileAccess.Write, FileShare.None, 81920, True)
                    Using origem = Await resp.Content.ReadAsStreamAsync()
                        Await origem.CopyToAsync(fs, 81920)
                    End Using
                End Using

                Dim tamanho = New FileInfo(caminhoTemp).Length
                ' Bodies under 200 bytes, or with HTML content, are rejected and the temp file is
                ' removed; a failed delete is ignored. If classification leaves the order
                ' Indefinido, a 150-byte body ends as "Conteudo invalido (150 bytes)", recyclable.
                If tamanho < 200 OrElse ConteudoEhHtml(caminhoTemp) Then
                    Dim texto = LerTextoInicio(caminhoTemp, 1000)
                    Try
                        File.Delete(caminhoTemp)
                    Catch
                    End Try
                    ClassificarRespostaHtml(pedido, texto)
                    If pedido.Status = StatusPedido.Indefinido Then
                        pedido.Status = StatusPedido.Indisponivel
                        pedido.Erro = $"Conteudo invalido ({tamanho} bytes)."
                        pedido.PodeReciclar = True
                    End If
                    Return
                End If

                ' The old file is removed first because File.Move fails when the target exists,
                ' which happens on a forced redownload.
                If File.Exists(caminhoFinal) Then
                    File.Delete(caminhoFinal)
                End If
                File.Move(caminhoTemp, caminhoFinal)

                GravarSucessoDownload(pedido, caminhoFinal, tamanho)
                pedido.Status = StatusPedido.Sucesso
                ' Integer division gives whole kilobytes, so 153600 bytes logs as 150 KB.
                Log($"[OK] {pedido.NumSolicitacao} ({pedido.Competencia()}) -> " &
                    $"{Path.GetFileName(caminhoFinal)} ({tamanho \ 1024} KB)")
            End Using
        Catch ex As Exception
            ' Any exception, such as a timeout or an IO error, becomes ErroRede, so the retry loop
            ' tries again.
            pedido.Status = StatusPedido.ErroRede
            pedido.Erro = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Makes a single ReadAsync call, so it may return fewer than maxBytes even when more data
    ''' exists. The bytes are decoded as UTF-8, and any failure or empty read yields an empty
    ''' string.
    ''' </summary>
    Private Shared Async Function LerInicioAsync(resp As HttpResponseMessage, maxBytes As Integer) As Task(Of String)
        Try
            Using s = Await resp.Content.ReadAsStreamAsync()
                Dim buffer(maxBytes - 1) As Byte
                Dim lidos As Integer = Await s.ReadAsync(buffer, 0, maxBytes)
                If lidos <= 0 Then Return ""
                Return Encoding.UTF8.GetString(buffer, 0, lidos)
            End Using
        Catch
            Return ""
        End Try
    End Function

End Class
