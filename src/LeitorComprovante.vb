Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor

''' <summary>Um item de débito dentro do comprovante (uma linha da tabela).</summary>
Public Class ItemComprovante
    Public Sequencia As Integer              ' ordem 1,2,3... de preenchimento
    Public Enderecamento As String = ""       ' coluna "Endereçamento"
    Public CodigoReceita As String = ""       ' coluna "Código da Receita"
    Public Denominacao As String = ""         ' coluna "Denominação" (texto no comprovante oficial)
    Public NumeroReferencia As String = ""    ' coluna "Número de Referência" (parcelamento / processo)
    Public Periodo As String = ""            ' período de apuração (copiado da linha, vem vazio quando a coluna está em branco)
    Public DataVencimento As Date?           ' data de vencimento (dd/MM/yyyy)
    Public ValorPrincipal As Decimal?        ' Principal
    Public ValorMulta As Decimal?            ' Multa
    Public ValorJurosEncar As Decimal?       ' Juros e Encargos
    Public ValorTotal As Decimal?            ' Total
End Class

''' <summary>
'''  DADOS EXTRAÍDOS DO COMPROVANTE DE ARRECADAÇÃO
''' </summary>
Public Class DadosComprovante
    Public NumeroDocumento As String = ""      ' "Número do Documento"
    Public Cnpj As String = ""                ' "CNPJ"
    Public Nome As String = ""                ' "Nome Empresarial/Pessoa Física"
    Public DataArrecadacao As Date?           ' "Data da Arrecadação/Transferência"
    Public NumeroAutenticacao As String = ""  ' "Número de Autenticação"
    Public TotalGeral As Decimal?             ' "TOTAL GERAL ARRECADADO"
    Public Itens As New List(Of ItemComprovante)
End Class

Friend Module LeitorComprovante

    ' ============================================================
    ' Lê o texto do comprovante de arrecadação em PDF e extrai o
    ' cabeçalho e os itens da tabela.
    ' ============================================================

    Public Function Ler(arquivoPdf As String) As DadosComprovante
        Dim r As New DadosComprovante

        ' ---- 1. Extrai o texto do PDF (todas as páginas) ----
        Dim sb As New System.Text.StringBuilder()
        Using doc = PdfDocument.Open(arquivoPdf)
            For Each pagina In doc.GetPages()
                sb.AppendLine(ContentOrderTextExtractor.GetText(pagina))
            Next
        End Using
        ' AppendLine (here and in the extractor) writes the platform newline; it is brought to LF
        ' and the text cut there. Every later step reads this array line by line.
        Dim linhas() = sb.ToString().Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
        ' ---- 2. Localiza os marcadores de CABEÇALHO e pega o valor da
        '          mesma linha; para os campos que o PDF quebra em 2 linhas
        '          (CNPJ e Número de Autenticação) cai na linha de baixo. ----
        For idx As Integer = 0 To linhas.Length - 1
            ' The match is on the whole trimmed line. A label followed by its value on the
            ' same line falls into no case and is not read here.
            Select Case linhas(idx).Trim()
                Case "Número do Documento"
                    r.NumeroDocumento = ProximoValor(linhas, idx)

                Case "CNPJ"
                    Dim t = UltimoToken(linhas(idx))
                    ' On a label-only line the last token is the label itself, so the value
                    ' comes from the next content line below.
                    r.Cnpj = If(t = "CNPJ" OrElse t = "", ProximoValor(linhas, idx), t)

                Case "Nome Empresarial/Pessoa Física"
                    ' The case matched the whole line, so the same-line remainder is empty and
                    ' the next content line supplies the name.
                    r.Nome = ValorSeguinte(linhas(idx), linhas, idx)

                Case "Data da Arrecadação/Transferência"
                    r.DataArrecadacao = ConvData(ProximoValor(linhas, idx))

                Case "Número de Autenticação"
                    Dim t = UltimoToken(linhas(idx))
                    r.NumeroAutenticacao = If(t = "Autenticação" OrElse t = "", ProximoValor(linhas, idx), t)

                Case "TOTAL GERAL ARRECADADO"
                    r.TotalGeral = ConvValor(ProximoValor(linhas, idx))
            End Select
        Next

        ' ---- 3. Itens da tabela ----
        '
        '  • A tabela tem 11 COLUNAS; cada documento tem 1..N itens.
        '  • A ordem das colunas varia entre o comprovante oficial
        '    (Endereçamento, Código, Denominação, NumRef, Período…,
        '    Juros e Encargos, Total) e a nota fiscal gerada pelo e-CAC
        '    (Endereçamento, Código, NumRef, Denominação, Período…,
        '    Encargos, Total). Usamos POSIÇÃO para caminhar a partir de
        '    "Total" e, depois das datas, pegamos os números
        '    NA ORDEM DO CABEÇALHO (Principal, Multa, Juros e Encargos,
        '    Total). O período NÃO é extraído da linha.
        '    Em alguns layouts o NumRef cola no código da denominação
        '    (ex.: "0190 - DIREITO CREDITORIO.NUMREF") ou o código da
        '    denominação aparece sem separador.
        For idx As Integer = 0 To linhas.Length - 1
            ' Each header line that passes the check yields exactly one item. A header that
            ' reaches the grand total before any "Total" line is not a table and is skipped.
            If linhas(idx).Contains("Código da Receita") AndAlso EhTabelaDeItens(linhas, idx) Then

                ' 3.1. Desce até "Total" — marca o fim da área de métricas
                Dim iT = idx + 1
                ' The search ends on the same lines the check above accepts: "Total", a line
                ' ending in " Total", or the lowercase form.
                While iT < linhas.Length AndAlso Not EhLinhaTotal(linhas(iT).Trim())
                    iT += 1
                End While
                If iT >= linhas.Length Then Continue For    ' tabela quebrada, segue

                ' 3.2. Agrupa até 3 datas, subindo a partir de "Total".
                '      A 3ª data é a de arrecadação.
                Dim datas As New List(Of Date)
                Dim jDt = iT - 1
                ' A date may sit anywhere inside a line. The list fills bottom-up, so datas(0)
                ' is the date nearest "Total".
                While jDt >= idx AndAlso datas.Count < 3
                    Dim mDt = Regex.Match(linhas(jDt), "\d{2}/\d{2}/\d{4}")
                    ' The pattern alone accepts 31/02/2024, so TryParseExact drops impossible
                    ' dates before ParseExact, which would otherwise throw.
                    If mDt.Success AndAlso DateTime.TryParseExact(mDt.Value, "dd/MM/yyyy", Nothing,
                                                                  Globalization.DateTimeStyles.None, Nothing) Then
                        datas.Add(DateTime.ParseExact(mDt.Value, "dd/MM/yyyy", Nothing))
                    End If
                    jDt -= 1
                End While
                ' The cast keeps the result Nullable. A bare Nothing here would become
                ' Date.MinValue, and HasValue would then be True.
                Dim dtArr As Date? = If(datas.Count >= 3, datas(2), CType(Nothing, Date?))

                ' 3.4. Agrupa todos os números imediatamente antes de "Total",
                '      na ORDEM do cabeçalho. O 1º valor é o Principal, o 2º é
                '      a Multa, o 3º é o Juros e o último é o Total. Colunas em
                '      branco no PDF são completadas com "0,00" antes do Total.
                Dim toks As New List(Of String)
                Dim k = iT - 1
                ' Only lines of digits, commas and dots join the run. A date (it has "/") or a
                ' blank line ends it, and k stops on that line.
                While k >= idx AndAlso Regex.IsMatch(linhas(k).Trim(), "^[0-9,.]+$")
                    toks.Add(linhas(k).Trim())
                    k -= 1
                End While
                ' Reversed so toks follows the header order, top to bottom.
                toks.Reverse()
                ' k = última linha NÃO-numérica (denominação + NumRef + código receita);
                ' ela é tratada na 3.6.
                While toks.Count < 4
                    toks.Insert(Math.Max(toks.Count - 1, 0), "0,00")
                End While
                ' After padding nT is at least 4, so Principal, Multa, Juros and Total are always
                ' taken, counted from the end; tokens above the last four are never read.
                Dim nT = toks.Count
                ' j is the line above the denomination line. It feeds Enderecamento and the
                ' month/year test below.
                Dim j = k - 1

                ' 3.5. Recupera as colunas de valores e a data de vencimento.
                Dim dtVenc As Date? = Nothing
                Dim vPrin As Decimal? = Nothing
                Dim vMulta As Decimal? = Nothing
                Dim vJurosEncar As Decimal? = Nothing
                Dim vTotal As Decimal? = Nothing
                If nT >= 4 Then vPrin = ConvValor(toks(nT - 4))
                If nT > 3 Then vMulta = ConvValor(toks(nT - 3))
                If nT > 2 Then vJurosEncar = ConvValor(toks(nT - 2))
                If nT > 1 Then vTotal = ConvValor(toks(nT - 1))

                ' If j falls before the start of the text, the due date stays Nothing.
                If j >= 0 Then
                    If Regex.IsMatch(linhas(j).Trim(), "^>\s*\d{1,2}/\d{4}") AndAlso
                            datas.Count > 0 AndAlso Not dtArr.HasValue Then
                        ' A nota compacta colunas finais vazias em branco. Quando falta a
                        ' data de arrecadação, a última data capturada pertence à coluna de
                        ' vencimento.
                        dtVenc = datas.Last
                        datas.RemoveAt(datas.Count - 1)
                    Else
                        dtVenc = If(datas.Count > 0, datas.Last, CType(Nothing, Date?))
                    End If
                End If

                ' 3.6. Passos finais: aplica o código recuperado à linha correta
                Dim denominacaoNumRef = If(k >= idx, SepararDenominacaoNumRef(linhas(k).Trim()), Nothing)

                r.Itens.Add(New ItemComprovante With {
                        .Enderecamento = If(j >= idx, ExtrairCodigos(linhas(j)), ""),
                        .CodigoReceita = If(denominacaoNumRef Is Nothing, "", denominacaoNumRef.Item1),
                        .NumeroReferencia = If(denominacaoNumRef Is Nothing, "", denominacaoNumRef.Item3),
                        .Denominacao = If(denominacaoNumRef Is Nothing, "", denominacaoNumRef.Item2),
                        .Periodo = "",
                        .DataVencimento = dtVenc,
                        .ValorPrincipal = vPrin,
                        .ValorMulta = vMulta,
                        .ValorJurosEncar = vJurosEncar,
                        .ValorTotal = vTotal})
            End If
        Next
        Return r
    End Function

    Private Function ConvData(s As String) As Date?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        ' Formato esperado: "dd/MM/yyyy"
        Dim f = s.Trim()
        ' Anything other than exactly two, two and four digits, such as 1/2/2024 or trailing
        ' text, yields Nothing instead of an exception.
        If Regex.IsMatch(f, "^\d{2}/\d{2}/\d{4}$") Then
            If DateTime.TryParseExact(f, "dd/MM/yyyy", Nothing, Globalization.DateTimeStyles.None, Nothing) _
               Then Return DateTime.ParseExact(f, "dd/MM/yyyy", Nothing)
        End If
        Return Nothing
    End Function

    Private Function ConvValor(s As String) As Decimal?
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Dim d As Decimal
        ' pt-BR reads "." as thousands and "," as decimal, so 1.234,56 gives 1234.56. No sign
        ' style is allowed, so -5,00 yields Nothing.
        If Decimal.TryParse(s.Trim(), Globalization.NumberStyles.AllowThousands Or Globalization.NumberStyles.AllowDecimalPoint,
                            New Globalization.CultureInfo("pt-BR"), d) _
           Then Return d
        Return Nothing
    End Function

    ' ---- Helpers de texto ----
    Private Function UltimoToken(linha As String) As String
        If String.IsNullOrWhiteSpace(linha) Then Return ""
        ' Only spaces separate tokens, so a tab-joined value stays one token. The guard above
        ' ensures at least one token exists.
        Dim toks() = linha.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return toks(toks.Length - 1).Trim()
    End Function

    ' ProximoValor procura, dentro de uma janela curta à frente, a primeira linha
    ' de CONTEÚDO (ignorando linhas vazias e rótulos) e devolve a última palavra
    ' (ou a linha inteira, quando linhaInteira é True).
    Private Function ProximoValor(linhas() As String, idx As Integer, Optional linhaInteira As Boolean = False) As String
        ' The window is at most four lines after the label, clipped at the end of the array.
        ' If nothing qualifies in it, the result is empty.
        For k As Integer = idx + 1 To Math.Min(idx + 4, linhas.Length - 1)
            Dim s = linhas(k).Trim()
            If s = "" OrElse s = "Total" OrElse s = "TOTAL GERAL ARRECADADO" Then Continue For
            ' Se a linha seguinte é outro rótulo, pula
            If s.EndsWith(":") Then Continue For
            Return If(linhaInteira, s, UltimoToken(s))
        Next
        Return ""
    End Function

    ' ValorSeguinte captura o conteúdo que pode COMEÇAR na mesma linha ou cair
    ' na primeira linha de conteúdo abaixo. Escolhe o mais longo (marcador
    ' normalmente tem conteúdo mais curto/branco, o valor traz a palavra).
    Private Function ValorSeguinte(linha As String, linhas() As String, idx As Integer) As String
        ' This assumes the trimmed line starts with the label, which the calling case
        ' guarantees. On a tie the same-line text wins.
        Dim resto = linha.Trim().Substring("Nome Empresarial/Pessoa Física".Length).Trim()
        Dim prox = ProximoValor(linhas, idx, True)
        Return If(resto.Length >= prox.Length, resto, prox)
    End Function

    ' EhTabelaDeItens confere se, a partir desta linha, o bloco é uma tabela de
    ' itens — ou seja, as próximas linhas NÃO-vazias contém "Total" antes de
    ' "TOTAL GERAL ARRECADADO".
    Private Function EhTabelaDeItens(linhas() As String, idx As Integer) As Boolean
        ' At most 100 lines are scanned. The grand-total test runs first, so reaching the
        ' grand total before a "Total" line means no item table.
        For i As Integer = idx + 1 To Math.Min(idx + 100, linhas.Length - 1)
            Dim s = linhas(i).Trim()
            If s.Contains("TOTAL GERAL ARRECADADO") Then Return False
            If EhLinhaTotal(s) Then Return True
        Next
        Return False
    End Function

    ' EhLinhaTotal: a linha (já sem espaços nas pontas) que fecha a tabela de um item.
    Private Function EhLinhaTotal(s As String) As Boolean
        Return s = "Total" OrElse s.EndsWith(" Total") OrElse s = "total"
    End Function

    ' SepararDenominacaoNumRef quebra a linha acima dos números ("0190 - DENOMINAÇÃO.NUMREF",
    ' ou o código colado na denominação) em (código da receita, denominação, NumRef).
    Private Function SepararDenominacaoNumRef(linha As String) As Tuple(Of String, String, String)
        Dim m = Regex.Match(linha, "^(\d{4,6})\s*-?\s*(.*?)(?:\.(\S+))?$")
        If Not m.Success Then Return Nothing
        Return Tuple.Create(m.Groups(1).Value, m.Groups(2).Value.Trim(), m.Groups(3).Value)
    End Function

    ' ExtrairCodigos separa os códigos de endereçamento.
    ' Formato: "000601" → "601"; "00056" → "56"; etc.
    Private Function ExtrairCodigos(codigoUC As String) As String
        ' Leading zeros are stripped only from the first part. So 000601 gives 6 and 01, that
        ' is 601, and 0005 gives "" and 05, that is 05.
        Dim codigo = codigoUC.Trim()
        Dim p1, p2 As String
        Select Case codigo.Length
            Case 4 : p1 = codigo.Substring(0, 2) : p2 = codigo.Substring(2, 2)
            Case 5 : p1 = codigo.Substring(0, 3) : p2 = codigo.Substring(3, 2)
            Case 6 : p1 = codigo.Substring(0, 4) : p2 = codigo.Substring(4, 2)
            Case 3 : p1 = codigo.Substring(0, 2) : p2 = codigo.Substring(2, 1)
            ' Any other length simply loses all its leading zeros.
            Case Else : Return codigo.TrimStart("0"c)
        End Select
        Return p1.TrimStart("0"c) & p2
    End Function

End Module
