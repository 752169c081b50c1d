Imports System.IO
Imports System.Globalization
Imports Microsoft.Data.SqlClient

''' <summary>
''' Resultado da conciliação de quantidade/soma de valores entre o grid
''' "Conferencia Pagamentosxcomprovantes" e a tabela dbo.ReceitaComprovantes.
''' </summary>
Public Class ResultadoConciliacao
    ''' <summary>IDs/numeros de documento com PDF baixado (linhas em ReceitaPagamentos com CaminhoArquivo).</summary>
    Public QtdArquivosPagamentos As Integer
    ''' <summary>Soma do ValorTotal de ReceitaPagamentos (coluna 10 do grid).</summary>
    Public SomaValorPagamentos As Decimal
    ''' <summary>Quantidade de linhas em ReceitaComprovantes para o CNPJ.</summary>
    Public QtdComprovantes As Integer
    ''' <summary>Soma da coluna N (Total) de ReceitaComprovantes.</summary>
    Public SomaTotalComprovantes As Decimal

    ' Documentos que TÊM PDF baixado mas NÃO têm linha em ReceitaComprovantes:
    ' o comprovante ainda NÃO foi importado (o PDF existe em disco, mas o
    ' Exportar pulou/ falhou/ foi pulado por estar gravado antes).
    Public DocsSemComprovante As New List(Of String)

    ' Comprovantes (por NumeroDocumento) que NÃO têm linha em ReceitaPagamentos:
    ' para esses, o grid "Conferencia Pagamentosxcomprovantes" não preenche
    ' Valor Total e Data de Pagamento.
    Public ComprovantesSemPagamento As New List(Of String)

    Public ReadOnly Property ContagemConfere As Boolean
        Get
            ' Row counts are compared, not distinct documents. A document with two payment
            ' rows counts twice, so the counts can agree while both unmatched lists are
            ' non-empty.
            Return QtdArquivosPagamentos = QtdComprovantes
        End Get
    End Property

    ' Tolerância de 1 centavo para diferenças de arredondamento.
    Public ReadOnly Property SomaConfere As Boolean
        Get
            ' Example: 1000,00 against 1000,01 agrees, while 1000,00 against 1000,02 diverges.
            Return Math.Abs(SomaValorPagamentos - SomaTotalComprovantes) <= 0.01D
        End Get
    End Property
End Class

''' <summary>
''' CONCILIAÇÃO QTD + SOMA: lê o que o grid
''' "Conferencia Pagamentosxcomprovantes" (FormularioPrincipal.vb) lê:
'''   - ReceitaPagamentos com CaminhoArquivo (PDF baixado), somando ValorTotal;
'''   - ReceitaComprovantes importados do e-CAC, somando Total (col. N).
''' Reporta contagem de linhas e soma de valores, e (opcionalmente) relata
''' quais comprovantes NÃO têm pagamento e quais pagamentos NÃO têm
''' comprovante, para investigar por que "nem todos os valores totais são
''' preenchidos com a data".
''' </summary>
Public Class ConciliadorPagamentosComprovantes

    ''' <summary>Connection string do SQL Server.</summary>
    Public Property ConnString As String = ""

    ''' <summary>Mensagem de log opcional (ex.: AppendLog do formulário).</summary>
    Public Property LogCallback As Action(Of String) = Nothing

    ''' <summary>
    ''' Quando True (modo REPARAÇÃO), para cada comprovante SEM linha de
    ''' pagamento (contagem faltante), insere automaticamente em
    ''' ReceitaPagamentos uma linha reconstruída a partir dos dados já
    ''' gravados no próprio comprovante (data de arrecadação, período,
    ''' código da 1ª receita e valor total). Só preenche o que estiver
    ''' faltando — NÃO duplica linhas já existentes (anti-duplicação).
    ''' CUIDADO: isto corrigiria linhas perdidas por navegação de
    ''' paginação não confirmada. Comprovante que pertence a outro CNPJ
    ''' (perfil trocado no e-CAC) NÃO será reparado, pois a
    ''' reconstrução exige achar as linhas do mesmo CNPJ.
    ''' </summary>
    Public Property RepararFaltantes As Boolean = False

    ''' <summary>
    ''' Pasta de PDFs (CaminhoArquivo do grid) usada para vincular o
    ''' NumeroDocumento no reparo (não confere aqui, só leva para a linha).
    ''' </summary>
    Public Property PastaPdfs As String = ""

    Private Sub Log(msg As String)
        ' Nothing is logged when no callback is set.
        If LogCallback IsNot Nothing Then LogCallback.Invoke(msg)
    End Sub

    ''' <summary>
    ''' Executa a conciliação para o CNPJ informado. Grava um log
    ''' resumido pelo LogCallback e retorna o resultado com as listas
    ''' de itens sem correspondência.
    ''' </summary>
    Public Function Executar(cnpjDigits As String) As ResultadoConciliacao
        ' Only digits are kept, so masked and bare CNPJ input behave the same, and Nothing
        ' becomes empty.
        Dim f As String = New String(If(cnpjDigits, "").Where(AddressOf Char.IsDigit).ToArray())
        ' Medir opens its own connection on each call, so a second call sees rows the repair
        ' inserted.
        Dim r As ResultadoConciliacao = Medir(f)

        ' Reparo: reinsere as linhas de pagamento ausentes a partir dos
        ' comprovantes, quando habilitado.
        If RepararFaltantes AndAlso r.ComprovantesSemPagamento.Count > 0 Then
            Log($"[REPARO] {r.ComprovantesSemPagamento.Count} linha(s) de pagamento ausente(s) serão reconstruídas a partir dos comprovantes...")
            Dim reparados = RepararLinhasFaltantes(f, r.ComprovantesSemPagamento)
            Log($"[REPARO] {reparados} linha(s) reconstruída(s). Reconferindo...")
            ' Recalcula para o relatório final já refletir a reparação.
            r = Medir(f)
        End If

        ' The log shows the state after any repair.
        RelatarNoLog(r)

        ' SE AINDA FALTAM DOCUMENTOS COM PDF, diagnosticamos o motivo real
        ' lendo cada PDF do disco — costuma ser: PDF é de OUTRO CNPJ
        ' (perfil trocado no e-CAC), CaminhoArquivo vazio, leitura de
        ' layout de PDF que o parser não cobre, ou número divergente.
        If r.DocsSemComprovante.Count > 0 Then
            ' Diagnosis only reads files and the database. It changes no rows and does not
            ' alter r.
            DiagnosticarFaltantes(f, r.DocsSemComprovante)
        End If

        Return r
    End Function

    ''' <summary>
    ''' Para cada documento com PDF baixado que não foi importado,
    ''' localiza o arquivo no disco, lê o PDF com o parser e reporta
    ''' UMA CAUSA. Nada entra no grid até o reparo ou a correção ser
    ''' feita — é só diagnóstico.
    ''' </summary>
    Private Sub DiagnosticarFaltantes(f As String, docs As List(Of String))
        Log($"[DIAGNÓSTICO] Investigando {docs.Count} documento(s) não importado(s)...")
        Dim contagem As New Dictionary(Of String, Integer)
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            ' Only the first 50 documents are examined, since each may open and parse a PDF.
            ' The cap is reported after the loop.
            For Each d As String In docs.Take(50)
                Dim motivo As String
                Try
                    Dim caminho As String = ""
                    ' The path is looked up with the bare-digit CNPJ, the same way Medir
                    ' filters payments.
                    Using cmd As New SqlCommand("SELECT TOP 1 ISNULL(CaminhoArquivo,'') FROM dbo.ReceitaPagamentos WHERE CNPJ = @c AND NumeroDocumento = @d", cn)
                        cmd.Parameters.AddWithValue("@c", f)
                        cmd.Parameters.AddWithValue("@d", d)
                        ' When no row exists, ExecuteScalar returns Nothing, which also
                        ' becomes empty and is reported as having no path.
                        caminho = If(TryCast(cmd.ExecuteScalar(), String), "")
                    End Using
                    ' Checks run from cheapest to costliest: path, file existence, header
                    ' bytes, then a full parse.
                    If caminho = "" Then
                        motivo = "sem CaminhoArquivo no banco"
                    ElseIf Not File.Exists(caminho) Then
                        motivo = $"arquivo não existe no disco: {caminho}"
                    Else
                        ' Arquivo baixado pode ficar corrompido por ESCRITA PARCIAL
                        ' (download interrompido e gravado do jeito que chegou antes
                        ' da correção da verificação de integridade). Se não começa
                        ' com o cabeçalho de um PDF válido, o parser não roda e o
                        ' documento é pulado — bug do download, não do parser.
                        Dim cab(4) As Byte
                        ' ReadWrite sharing lets the file open even while another process
                        ' still holds it for writing.
                        Using fs As New FileStream(caminho, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                            ' A file shorter than four bytes leaves the rest of cab at zero.
                            ' It then fails the header check instead of throwing.
                            fs.Read(cab, 0, 5)
                        End Using
                        If Not (cab(0) = 37 AndAlso cab(1) = 80 AndAlso cab(2) = 68 AndAlso cab(3) = 70) Then   ' "%PDF"
                            motivo = "arquivo NÃO é PDF válido (download corrompido) — apague-o e rode o Processar para rebaixar"
                        Else
                            ' Any parser exception is caught below and becomes the reason for
                            ' this document alone.
                            Dim comp = LeitorComprovantePdf.Ler(caminho)
                            Dim cnpjPdf As String = New String((comp.Cnpj).Where(AddressOf Char.IsDigit).ToArray())
                            ' Precedência: leitura falhou > CNPJ trocado > número divergente > leitura OK.
                            If comp.NumeroDocumento = "" Then
                                motivo = "layout não reconhecido pelo parser (envie este PDF para análise): " & Path.GetFileName(caminho)
                            ElseIf cnpjPdf <> "" AndAlso cnpjPdf <> f Then
                                motivo = $"comprovante pertence a OUTRO CNPJ ({comp.Cnpj}) — foi IGNORADO pelo filtro; a linha do grid está sob o CNPJ errado (perfil trocado no e-CAC ao capturar)"
                            ElseIf comp.NumeroDocumento <> d Then
                                motivo = $"número no PDF ({comp.NumeroDocumento}) difere do banco ({d})"
                            Else
                                motivo = "leitura OK agora — rode o Exportar novamente para gravar"
                            End If
                        End If
                    End If
                Catch ex As Exception
                    motivo = "exceção ao ler: " & ex.Message
                End Try
                Log($"   • {d} → {motivo}")
                ' Agrupa pela "categoria" até o ":" para sumário (sem os valores entre parênteses)
                Dim chave As String = Text.RegularExpressions.Regex.Replace(motivo, "\s*\([^)]*\)", "").Split("—"c)(0).Split(":"c)(0).Trim()
                contagem(chave) = If(contagem.ContainsKey(chave), contagem(chave), 0) + 1
            Next
        End Using
        If docs.Count > 50 Then
            Log($"   ... diagnóstico limitado aos 50 primeiros de {docs.Count}.")
        End If
        Log("[DIAGNÓSTICO] Resumo por causa: " & String.Join(" | ", contagem.Select(Function(kv) $"{kv.Key} = {kv.Value}")))
    End Sub

    ''' <summary>
    ''' Mede quantidade e soma de valores, nos dois lados, e lista os
    ''' itens sem correspondência no outro lado.
    ''' </summary>
    Private Function Medir(f As String) As ResultadoConciliacao
        ' Documents are compared as sets, while counts and sums use every row.
        Dim r As New ResultadoConciliacao
        ' Set de documentos que TÊM linha em cada origem, para achar os "sem par".
        Dim docsComPagamento As New HashSet(Of String)
        Dim docsComComprovante As New HashSet(Of String)
        ' Documentos com linha de pagamento SEM CaminhoArquivo (ex.: reparados sem o PDF na pasta).
        Dim docsSemArquivo As New HashSet(Of String)

        Using cn As New SqlConnection(ConnString)
            cn.Open()

            ' ReceitaPagamentos (PDFs baixados) — soma do ValorTotal.
            Using cmd As New SqlCommand("SELECT ISNULL(NumeroDocumento,''), " &
                "ISNULL(TRY_CONVERT(DECIMAL(18,2),  " &
                " REPLACE(REPLACE(ValorTotal,'.',''),',','.')), 0), ISNULL(CaminhoArquivo,'') " &
                "FROM dbo.ReceitaPagamentos WHERE CNPJ = @c  ", cn)
                ' Payments are matched on CNPJ as stored, so only rows holding the bare digits
                ' count, and rows with a NULL or empty CaminhoArquivo are left out of the counts,
                ' sums and docsComPagamento; they still give their receipt a payment row. ValorTotal
                ' is text: "1.234,56" loses its dots and gets "." for ",", giving 1234.56.
                cmd.Parameters.AddWithValue("@c", f)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        If rd.GetString(2) = "" Then docsSemArquivo.Add(rd.GetString(0)) : Continue While
                        r.QtdArquivosPagamentos += 1
                        ' Text that TRY_CONVERT cannot read becomes 0, so that row adds to the
                        ' count but not to the sum.
                        r.SomaValorPagamentos += rd.GetDecimal(1)
                        ' Rows without a document number count in the totals but never enter
                        ' the sets, so they appear in neither unmatched list.
                        If rd.GetString(0) <> "" Then docsComPagamento.Add(rd.GetString(0))
                    End While
                End Using
            End Using

            ' ReceitaComprovantes (e-CAC) — soma do Total (coluna N).
            Using cmd As New SqlCommand("SELECT ISNULL(NumeroDocumento,''), " &
                "ISNULL(TotalGeral, 0) FROM dbo.ReceitaComprovantes " &
                "WHERE REPLACE(REPLACE(REPLACE(ISNULL(CNPJ,''),'.',''),'/',''),'-','') = @c", cn)
                ' CNPJ here is stripped of ".", "/" and "-" in SQL, so masked values match the
                ' bare digits.
                cmd.Parameters.AddWithValue("@c", f)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        r.QtdComprovantes += 1
                        r.SomaTotalComprovantes += rd.GetDecimal(1)
                        If rd.GetString(0) <> "" Then docsComComprovante.Add(rd.GetString(0))
                    End While
                End Using
            End Using
        End Using

        ' Documentos com PDF baixado que nunca foram importados: buscar no
        ' e-CAC de novo e rodar o Exportar para preencher ReceitaComprovantes.
        r.DocsSemComprovante = docsComPagamento.Where(Function(d) Not docsComComprovante.Contains(d)).OrderBy(Function(d) d).ToList()
        ' Comprovantes sem pagamento: para esses, o grid não preenche a
        ' data de pagamento nem o valor.
        r.ComprovantesSemPagamento = docsComComprovante.Where(Function(d) Not docsComPagamento.Contains(d) AndAlso
                                                              Not docsSemArquivo.Contains(d)).OrderBy(Function(d) d).ToList()

        Return r
    End Function

    ''' <summary>
    ''' Para cada NumeroDocumento de <paramref name="docs"/> (confirmados
    ''' como faltantes), reconstroi uma linha de pagamento em ReceitaPagamentos
    ''' a partir dos dados já gravados no comprovante (ReceitaComprovantes
    ''' + ReceitaComprovanteItens): data de arrecadação, período, código
    ''' da 1ª receita e valor total. Anti-duplicação: só insere se ainda
    ''' não existir linha (CNPJ, NumeroDocumento). NUNCA toca em linhas
    ''' existentes; preenche idempotentemente o que faltar.
    ''' Retorna a quantidade de linhas inseridas.
    ''' </summary>
    Private Function RepararLinhasFaltantes(f As String, docs As List(Of String)) As Integer
        ' Only rows actually inserted are counted, not documents attempted.
        Dim inseridos As Integer = 0
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            For Each d As String In docs
                ' Each document has its own Try, so one failure is logged and the loop moves
                ' on to the next document.
                Try
                    ' Lê os dados do comprovante (cabeçalho + primeiro item).
                    Dim dtArr As Date? = Nothing
                    Dim dtPer As Date? = Nothing
                    Dim vlTotal As Decimal = 0D
                    Dim codRec As String = ""
                    Using cmd As New SqlCommand("SELECT TOP 1 c.DataArrecadacao, c.PeriodoApuracao, " &
                        "ISNULL(c.TotalGeral,0), " &
                        "ISNULL((SELECT TOP 1 i.CodigoReceita  " &
                        "        FROM dbo.ReceitaComprovanteItens i " &
                        "        WHERE i.ComprovanteId = c.Id " &
                        "        ORDER BY i.Sequencia), '') " &
                        "FROM dbo.ReceitaComprovantes c " &
                        "WHERE c.NumeroDocumento = @d " &
                        "  AND REPLACE(REPLACE(REPLACE(ISNULL(c.CNPJ,''),'.',''),'/',''),'-','') = @c", cn)
                        cmd.Parameters.AddWithValue("@d", d)
                        cmd.Parameters.AddWithValue("@c", f)
                        Using rd = cmd.ExecuteReader()
                            ' If no comprovante exists for this number under this CNPJ, the
                            ' document is skipped with no log line and no count. The Using
                            ' blocks still close the reader and command.
                            If Not rd.Read() Then Continue For
                            If Not rd.IsDBNull(0) Then dtArr = rd.GetDateTime(0)
                            If Not rd.IsDBNull(1) Then dtPer = rd.GetDateTime(1)
                            vlTotal = rd.GetDecimal(2)
                            ' The revenue code comes from the item with the lowest Sequencia.
                            ' With no items it stays empty and is written as NULL.
                            codRec = rd.GetString(3)
                        End Using
                    End Using

                    ' Caminho do PDF: vincula se já estiver baixado; se não,
                    ' deixa "" (linha fica com CaminhoArquivo vazio e os
                    ' botões do grid “Localizar/Abrir PDF” tentam por
                    ' NumeroDocumento, como já é o padrão).
                    Dim caminho As String = ""
                    ' Any error while searching leaves the path empty, and the row is still
                    ' inserted.
                    Try
                        If PastaPdfs <> "" AndAlso Directory.Exists(PastaPdfs) Then
                            ' The file name uses the number without leading zeros, so 000123
                            ' looks for PAG_*_123.pdf.
                            Dim doc = d.TrimStart("0"c)
                            If doc = "" Then doc = "0"
                            ' When several files match, the first one GetFiles returns is
                            ' used.
                            caminho = Directory.GetFiles(PastaPdfs, $"PAG_*_{doc}.pdf").FirstOrDefault()
                            If caminho Is Nothing Then caminho = ""
                        End If
                    Catch
                    End Try

                    ' Insere na ReceitaPagamentos com Pagina = 0 e Linha = 0
                    ' (identifica a linha como recuperada), sem duplicar
                    ' (CNPJ, NumeroDocumento).
                    Dim brl As New Globalization.CultureInfo("pt-BR")
                    ' The existence test sits in the same statement. A document that already
                    ' has a payment row, whatever its Pagina, Linha or path, inserts nothing
                    ' and is neither counted nor logged.
                    Using ins As New SqlCommand("INSERT INTO dbo.ReceitaPagamentos " &
                        "(CNPJ, Pagina, Linha, DataArrecadacao, CodigoReceita, " &
                        " NumeroDocumento, PeriodoApuracao, " &
                        "ValorTotal, CaminhoArquivo) " &
                        "SELECT @c, 0, 0, @da, @cod, @d, @pa, @vt, @arq " &
                        "WHERE NOT EXISTS (SELECT 1 FROM dbo.ReceitaPagamentos " &
                        "                   WHERE CNPJ = @c AND NumeroDocumento = @d)", cn)
                        ins.Parameters.AddWithValue("@c", f)
                        ins.Parameters.AddWithValue("@d", d)
                        ' Dates go in as dd/MM/yyyy text, and a missing date goes in as NULL.
                        ins.Parameters.AddWithValue("@da", If(dtArr.HasValue, CObj(dtArr.Value.ToString("dd/MM/yyyy")), DBNull.Value))
                        ins.Parameters.AddWithValue("@cod", If(codRec <> "", CObj(codRec), DBNull.Value))
                        ins.Parameters.AddWithValue("@pa", If(dtPer.HasValue, CObj(dtPer.Value.ToString("dd/MM/yyyy")), DBNull.Value))
                        ' ValorTotal no banco é varchar -> grava no padrão "1.234,56",
                        ' formato que o Medir converte para somar.
                        ins.Parameters.AddWithValue("@vt", vlTotal.ToString("N2", brl))
                        ins.Parameters.AddWithValue("@arq", If(caminho <> "", CObj(caminho), DBNull.Value))
                        ' Zero affected rows means a row already existed, which is not treated
                        ' as an error.
                        If ins.ExecuteNonQuery() > 0 Then
                            inseridos += 1
                            Log($"   [REPARO] {d} → {vlTotal.ToString("N2", brl)}" &
                                If(caminho <> "", $" | PDF vinculado: {IO.Path.GetFileName(caminho)}", " | PDF não localizado na pasta"))
                        End If
                    End Using
                Catch ex As Exception
                    Log($"   [REPARO-ERRO] {d}: {ex.Message}")
                End Try
            Next
        End Using
        Return inseridos
    End Function

    Private Sub RelatarNoLog(r As ResultadoConciliacao)
        Log("──────────── CONCILIAÇÃO Pagamentos × Comprovantes ────────────")
        Log($"  ReceitaPagamentos (com PDF): {r.QtdArquivosPagamentos} linha(s) | " &
            $"soma ValorTotal = {r.SomaValorPagamentos:N2}")
        Log($"  Comprovantes importados....: {r.QtdComprovantes} linha(s) | " &
            $"soma Total (col. N) = {r.SomaTotalComprovantes:N2}")
        Log($"  Contagem: {If(r.ContagemConfere, "CONFERE", "DIVERGE")} | " &
            $"Soma: {If(r.SomaConfere, "CONFERE", "DIVERGE")}")
        Dim doc As String
        ' Documentos com PDF baixado que NÃO foram importados: esses são os que
        ' precisam ser capturados e exportados de novo para o grid ficar correto.
        If r.DocsSemComprovante.Count > 0 Then
            Log($"  [FALTA IMPORTAR] {r.DocsSemComprovante.Count} doc(s) com PDF baixado " &
                "e SEM comprovante no banco:")
            ' Only the first 20 are listed, and the remainder is given as a count.
            For Each doc In r.DocsSemComprovante.Take(20)
                Log("     • " & doc)
            Next
            If r.DocsSemComprovante.Count > 20 Then
                Log($"     ... e mais {r.DocsSemComprovante.Count - 20}.")
            End If
        End If
        ' Comprovantes sem pagamento (contagem diverge no outro sentido).
        If r.ComprovantesSemPagamento.Count > 0 Then
            Log($"  [SEM PAGAMENTO] {r.ComprovantesSemPagamento.Count} comprovante(s) " &
                "sem linha correspondente no grid:")
            ' This list is also capped at 20 entries.
            For Each comp As String In r.ComprovantesSemPagamento.Take(20)
                Log("     • " & comp)
            Next
        End If
        Log("────────────────────────────────────────────────────────────────")
    End Sub
End Class
