Imports Microsoft.Data.SqlClient
Imports System.IO

''' <summary>
''' Importa os Comprovantes de Arrecadação (PDF da Receita Federal) para o
''' banco. Diferente do ImportadorPagamentos (TXT), aqui a pasta de onde os
''' PDFs serão consumidos PELO robô de pagamentos NÃO é tocada — tudo é só
''' leitura. Cada comprovante vira 1 linha em ReceitaComprovantes + N itens
''' em ReceitaComprovanteItens (chave: NumeroDocumento).
''' </summary>
Public Class ImportadorComprovantePdf

    Public Property ConnString As String = ""
    Public Property LogCallback As Action(Of String) = Nothing
    Public Property FiltroCnpj As String = ""   ' só guarda comprovantes deste CNPJ (os demais são pulados)

    Private Sub Log(msg As String)
        LogCallback?.Invoke(msg)
    End Sub

    ''' <summary>
    ''' Runs the whole import and returns only the receipts saved in this run. Per-file failures are
    ''' logged and counted, but a missing folder or a table-creation failure throws out of this
    ''' method.
    ''' </summary>
    Public Function Executar(pastaPdfs As String) As List(Of ComprovanteArrecadacao)
        Dim lista As New List(Of ComprovanteArrecadacao)

        Dim repo As New RepositorioComprovantes(ConnString)
        repo.GarantirTabelas()
        Log("Tabelas de comprovantes verificadas/criadas.")

        ' --- Filtro: deixa o CNPJ escolhido passar e barra o resto ---
        Dim cnpjFiltro As String = New String((FiltroCnpj & "").Where(AddressOf Char.IsDigit).ToArray())
        ' The filter keeps digits only, so a formatted CNPJ and a bare one compare equal. An empty
        ' filter keeps every receipt.
        If cnpjFiltro <> "" Then Log($"[FILTRO] Somente comprovantes do CNPJ {cnpjFiltro} serão gravados.")

        ' Only the top folder is read. Subfolders are ignored.
        Dim pdfs = Directory.GetFiles(pastaPdfs, "*.pdf", SearchOption.TopDirectoryOnly)
        Log($"PDFs encontrados: {pdfs.Length}")

        Dim lidos = 0, ignorados = 0, comErro = 0
        Dim problemas As New List(Of String)

        For Each pdf In pdfs
            Try
                ' 1 retry: erro de leitura tenta de novo após 600 ms. Se ainda
                ' falhar, o erro cai no Catch externo e o arquivo é reportado
                ' como problema.
                Dim c As ComprovanteArrecadacao = Nothing
                Try
                    c = LeitorComprovantePdf.Ler(pdf)
                Catch exLeitura As Exception
                    Log($"  [RETRY] {Path.GetFileName(pdf)}: {exLeitura.Message} — 2ª tentativa...")
                    Threading.Thread.Sleep(600)
                    ' If this second read also throws, the outer Catch counts the file under
                    ' comErro.
                    c = LeitorComprovantePdf.Ler(pdf)
                End Try

                ' Se não extraiu o número do documento, este PDF não parece um
                ' Comprovante de Arrecadação — não grava, só reporta e segue.
                If c.NumeroDocumento = "" Then
                    comErro += 1
                    problemas.Add($"{Path.GetFileName(pdf)} → número do documento não encontrado")
                    Log($"  [PULADO] {Path.GetFileName(pdf)}: número do documento não " &
                        "encontrado (não parece um Comprovante de Arrecadação).")
                    Continue For
                End If

                ' --- Filtro por CNPJ: há outra empresa na mesma pasta ---
                If cnpjFiltro <> "" Then
                    Dim cnpjDoc = New String(c.Cnpj.Where(AddressOf Char.IsDigit).ToArray())
                    ' A receipt whose CNPJ could not be read (empty after stripping) is kept even
                    ' when the filter is on.
                    If cnpjDoc <> "" AndAlso cnpjDoc <> cnpjFiltro Then
                        ignorados += 1
                        Log($"  [IGNORADO] {c.NumeroDocumento} pertence a {c.Cnpj} " &
                            $"(solicitado: {cnpjFiltro}).")
                        Continue For
                    End If
                End If

                ' Confere soma dos itens vs TOTALIS (só aviso; o TOTALIS é o valor oficial).
                ' Se não leu os itens nenhum (cabeçalho vazio), pula a checagem — não é
                ' "soma zero vs total", é só ausência de dados.
                If c.TotalGeral.HasValue AndAlso c.Itens.Count > 0 Then
                    ' Items without a total count as zero in the sum.
                    Dim somaItens = c.Itens.Sum(Function(i) If(i.ValorTotal, 0D))
                    ' Strictly greater than one cent. Items 100.00 against a total of 100.01 give
                    ' a difference of 0.01, so no warning.
                    If Math.Abs(somaItens - c.TotalGeral.Value) > 0.01D Then
                        Log($"  [ATENÇÃO] {c.NumeroDocumento}: soma dos itens " &
                            $"({somaItens.ToString("N2")}) difere do Totais ({c.TotalGeral.Value.ToString("N2")}) — " &
                            "gravado mesmo assim, confira o PDF.")
                    End If
                End If

                repo.Salvar(c) ' UPSERT por NumeroDocumento (reimportar não duplica)
                lista.Add(c)
                lidos += 1
                Log($"  [OK] {c.NumeroDocumento} — {c.Itens.Count} item(ns), " &
                    $"arrecadado em {c.DataArrecadacao:dd/MM/yyyy}, " &
                    $"total {If(c.TotalGeral, 0D).ToString("N2")}")
            Catch ex As Exception
                comErro += 1
                problemas.Add($"{Path.GetFileName(pdf)} → {ex.Message}")
                Log($"  [ERRO] {Path.GetFileName(pdf)}: {ex.Message}")
            End Try
        Next

        ' Total final no banco (com o filtro aplicado, se houver)
        Dim totalBanco As Integer = -1
        ' A failed count is swallowed. totalBanco stays -1 and is left out of the summary.
        Try
            Using c As New SqlConnection(ConnString)
                c.Open()
                Using cmd As New SqlCommand("SELECT COUNT(*) FROM dbo.ReceitaComprovantes " &
                        "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(CNPJ,''),'.',''),'/',''),'-','') = @f)", c)
                    cmd.Parameters.AddWithValue("@f", cnpjFiltro)
                    totalBanco = CInt(cmd.ExecuteScalar())
                End Using
            End Using
        Catch
        End Try
        ' Set only when Executar finishes. -1 means the count is unavailable.
        TotalNoBanco = totalBanco

        Log($"Importação concluída: {pdfs.Length} PDF(s) na pasta | " &
            $"{lidos} gravado(s) agora | {ignorados} de outro CNPJ | {comErro} com problema" &
            If(totalBanco >= 0, $" | TOTAL no banco (CNPJ): {totalBanco}", ""))
        If problemas.Count > 0 Then
            Log($"[ATENÇÃO] {problemas.Count} arquivo(s) NÃO importado(s):")
            For Each pr In problemas : Log("   • " & pr) : Next
        End If

        Return lista
    End Function

    ' Total exato no banco (com o filtro de CNPJ), pra mostrar no relatório —
    ' "gravou N" isolado pode confundir se na pasta tem comprovante de outra
    ' empresa além do cliente filtrado.
    Public Property TotalNoBanco As Integer = -1
End Class
