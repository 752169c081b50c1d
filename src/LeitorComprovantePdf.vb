' Turns a receipt PDF into a ComprovanteArrecadacao in two passes. ExtrairTexto rebuilds physical
' text lines by grouping words on their vertical centre and ordering each group left to right. Ler
' then walks those lines once, trying a fixed sequence of anchored regexes, and the first pattern
' that matches fills its fields and moves on to the next line. Most header fields are taken only
' once, guarded by their still-empty value, and the agency line is accepted only after the bank
' line. ParseData and ParseValor read pt-BR text and return Nothing instead of throwing.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

''' <summary>
''' Extrai os dados de comprovantes de arrecadação (DAS/DARF) gerados
''' pela Receita Federal – módulo Pessoa Jurídica (PJ). O PDF é reagrupado
''' por linhas usando a posição das palavras, e então interpretado com
''' expressões regulares linha a linha.
''' </summary>
Public Class LeitorComprovantePdf

    ''' <summary>
    ''' A fixed culture makes "1.234,56" parse with the dot as thousands separator and the comma as
    ''' decimal separator, whatever the machine's own culture is.
    ''' </summary>
    Private Shared ReadOnly PtBr As New System.Globalization.CultureInfo("pt-BR")

    ' 1234  Descrição da receita  -  1.234.567,89  -  10,00  -  42,08  1.234.619,97
    Private Shared ReadOnly ReItem As New Regex(
        "^(\d{4})[ \t]+(.+?)[ \t]+(-|[\d\.]+,\d{2})[ \t]+(-|[\d\.]+,\d{2})[ \t]+(-|[\d\.]+,\d{2})[ \t]+([\d\.]+,\d{2})[ \t\r]*$")

    ' 01 - Competência
    Private Shared ReadOnly ReVariacao As New Regex(
        "^(\d{2})[ \t]*-[ \t]*(.+?)[ \t\r]*$")

    ' Totais  7.695,83  -  10,00  -  42,08  7.747,91
    Private Shared ReadOnly ReTotais As New Regex(
        "^Totais[ \t]+(-|[\d\.]+,\d{2})[ \t]+(-|[\d\.]+,\d{2})[ \t]+(-|[\d\.]+,\d{2})[ \t]+([\d\.]+,\d{2})[ \t\r]*$")

    ''' <summary>
    ''' A punctuated CNPJ (18 characters) followed on the same line by the company name, which is
    ''' trimmed and kept whole.
    ''' </summary>
    Private Shared ReadOnly ReCnpjRazao As New Regex(
        "^(\d{2}\.\d{3}\.\d{3}/\d{4}-\d{2})[ \t]+(.+?)[ \t\r]*$")

    ' Bloco "Período de Apuração / Número do Documento": data apuração, vencimento, número
    Private Shared ReadOnly ReDatasNumero As New Regex(
        "^(\d{2}/\d{2}/\d{4})[ \t]+(\d{2}/\d{2}/\d{4})[ \t]+(\d{10,20})[ \t\r]*$")

    ' Variante mensal: "Competência / Data de Vencimento / Número do Documento"
    ' → a competência (ex.: 07/2023) vira o período de apuração (1º dia do mês).
    Private Shared ReadOnly ReCompetenciaNumero As New Regex(
        "^(\d{2}/\d{4})[ \t]+(\d{2}/\d{2}/\d{4})[ \t]+(\d{10,20})[ \t\r]*$")

    ' "Emissão e Pagamento – arrecadação de DAS" / "… de DARF"
    Private Shared ReadOnly ReTipoGuia As New Regex("arrecadação de (DAS|DARF)\b")

    ' 001 - BANCO DO BRASIL S.A.      16/03/2023
    Private Shared ReadOnly ReBancoData As New Regex(
        "^(\d{3})[ \t]*-[ \t]*(.+?)[ \t]+(\d{2}/\d{2}/\d{4})[ \t\r]*$")

    ' 0036 2200862 201,80 Marcado - DES Emp Dom Tran S.C.P
    Private Shared ReadOnly ReAgencia As New Regex(
        "^(\d+)[ \t]+(\d+)[ \t]+([\d\.]+,\d{2})(?:[ \t]+(.+?))?[ \t\r]*$")

    ' emitido às 16:42:53 de 16/03/2023
    Private Shared ReadOnly ReEmitido As New Regex(
        "emitido às[ \t]+(\d{2}:\d{2}:\d{2})[ \t]+de[ \t]+(\d{2}/\d{2}/\d{4})")

    ' 0d84.433f.fb21.81f2.8044.b0d2.20a6.8f8d.
    Private Shared ReadOnly ReControle As New Regex("^[0-9a-f]{4}(?:\.[0-9a-f]{4}){7}\.?[ \t\r]*$")

    ''' <summary>Extrai o texto bruto do PDF, reagrupado por linhas físicas.</summary>
    Public Shared Function ExtrairTexto(caminhoPdf As String) As String
        ' Each page's lines are appended in order, followed by a blank line that marks the page
        ' end.
        Dim sb As New StringBuilder()
        Using doc = PdfDocument.Open(caminhoPdf)
            For Each page In doc.GetPages()
                ' Blank words are dropped and the rest are sorted by vertical centre, highest
                ' first, because PDF coordinates grow upward, so the top of the page comes first.
                Dim palavras = page.GetWords().
                    Where(Function(w) Not String.IsNullOrWhiteSpace(w.Text)).
                    Select(Function(w) New With {.W = w, .Mid = (w.BoundingBox.Top + w.BoundingBox.Bottom) / 2}).
                    OrderByDescending(Function(x) x.Mid).
                    ToList()

                ' agrupa palavras cujo centro vertical está a até 4pt de distância
                Dim grupos As New List(Of List(Of Word))
                ' Holds the centre of the first word of each group. A word joins only the most
                ' recent group, and only if its centre is within 4 points of that first centre;
                ' for centres 700.0, 698.5 and 695.0, the second joins (gap 1.5) and the third
                ' starts a new line (gap 5.0).
                Dim medias As New List(Of Double)
                For Each p In palavras
                    Dim achou = False
                    If grupos.Count > 0 AndAlso Math.Abs(medias(medias.Count - 1) - p.Mid) <= 4 Then
                        grupos(grupos.Count - 1).Add(p.W)
                        achou = True
                    End If
                    If Not achou Then
                        grupos.Add(New List(Of Word) From {p.W})
                        medias.Add(p.Mid)
                    End If
                Next

                For Each g In grupos
                    ' Words in a line are sorted by their left edge and joined with single spaces,
                    ' which is the spacing the regexes' [ \t]+ separators expect.
                    sb.AppendLine(String.Join(" ", g.OrderBy(Function(w) w.BoundingBox.Left).Select(Function(w) w.Text)))
                Next
                sb.AppendLine()
            Next
        End Using
        ' AppendLine writes Environment.NewLine, so endings are normalised to LF and Ler can split
        ' on vbLf alone.
        Return sb.ToString().Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
    End Function

    ''' <summary>
    ''' Each check ends with Continue For, so check order decides which pattern claims a line; item,
    ''' variation and totals lines are tried before the header patterns.
    ''' </summary>
    Public Shared Function Ler(caminhoPdf As String) As ComprovanteArrecadacao
        Dim texto = ExtrairTexto(caminhoPdf)
        Dim comp As New ComprovanteArrecadacao With {.ArquivoPdf = IO.Path.GetFileName(caminhoPdf)}
        ' The most recent item read. A following variation line attaches to it.
        Dim itemAtual As ComprovanteItem = Nothing
        Dim lendoArrecadacao = False      ' bloco do banco liquidante já iniciado?

        For Each linhaBruta In texto.Split(vbLf)
            ' Trimming lets the ^-anchored patterns match despite leading spaces from the
            ' extraction; empty lines, including page breaks, are skipped.
            Dim linha = linhaBruta.Trim()
            If linha = "" Then Continue For

            ' ── item de receita ──
            Dim mItem = ReItem.Match(linha)
            If mItem.Success Then
                ' Sequencia follows insertion order, starting at 1. A trailing " -" captured by
                ' the lazy description group is removed. The three middle amounts may be "-",
                ' which ParseValor turns into Nothing, but the last one, the line total, must be a
                ' number.
                itemAtual = New ComprovanteItem With {
                    .Sequencia = comp.Itens.Count + 1,
                    .CodigoReceita = mItem.Groups(1).Value,
                    .Descricao = Regex.Replace(mItem.Groups(2).Value.Trim(), "\s*-\s*$", ""),
                    .ValorPrincipal = ParseValor(mItem.Groups(3).Value),
                    .ValorMulta = ParseValor(mItem.Groups(4).Value),
                    .ValorJuros = ParseValor(mItem.Groups(5).Value),
                    .ValorTotal = ParseValor(mItem.Groups(6).Value)}
                comp.Itens.Add(itemAtual)
                Continue For
            End If

            ' The first "NN - text" line after an item becomes that item's variation. Once
            ' VariacaoCodigo is set, later lines of that shape fall through to the other checks.
            If itemAtual IsNot Nothing AndAlso itemAtual.VariacaoCodigo = "" Then
                Dim mVar = ReVariacao.Match(linha)
                If mVar.Success Then
                    itemAtual.VariacaoCodigo = mVar.Groups(1).Value
                    itemAtual.VariacaoDescricao = mVar.Groups(2).Value.Trim()
                    Continue For
                End If
            End If

            ' Totals are not guarded, so if several Totais lines appear, the last one read wins.
            Dim mTot = ReTotais.Match(linha)
            If mTot.Success Then
                comp.TotalPrincipal = ParseValor(mTot.Groups(1).Value)
                comp.TotalMulta = ParseValor(mTot.Groups(2).Value)
                comp.TotalJuros = ParseValor(mTot.Groups(3).Value)
                comp.TotalGeral = ParseValor(mTot.Groups(4).Value)
                Continue For
            End If

            ' ── contribuinte ──
            If comp.Cnpj = "" Then
                ' Only the first CNPJ line counts. Later lines of that shape go on to the checks
                ' below.
                Dim mCnpj = ReCnpjRazao.Match(linha)
                If mCnpj.Success Then
                    comp.Cnpj = mCnpj.Groups(1).Value
                    comp.RazaoSocial = mCnpj.Groups(2).Value.Trim()
                    Continue For
                End If
            End If

            If comp.TipoGuia = "" Then
                Dim mTipo = ReTipoGuia.Match(linha)
                If mTipo.Success Then
                    comp.TipoGuia = mTipo.Groups(1).Value
                    Continue For
                End If
            End If

            ' Both layouts fill NumeroDocumento, so whichever appears first ends the search for
            ' either layout.
            If comp.NumeroDocumento = "" Then
                ' layout padrão: Data de Apuração / Vencimento / Número
                Dim mDn = ReDatasNumero.Match(linha)
                If mDn.Success Then
                    comp.PeriodoApuracao = ParseData(mDn.Groups(1).Value)
                    comp.DataVencimento = ParseData(mDn.Groups(2).Value)
                    comp.NumeroDocumento = mDn.Groups(3).Value
                    Continue For
                End If

                ' variante mensal: Competência / Vencimento / Número
                Dim mCn = ReCompetenciaNumero.Match(linha)
                If mCn.Success Then
                    ' A competence written as "MM/yyyy" becomes day 1 of that month. A month
                    ' outside 1..12 leaves PeriodoApuracao as Nothing, while the due date and
                    ' document number are still stored.
                    Dim partes = mCn.Groups(1).Value.Split("/"c)
                    Dim m As Integer, a As Integer
                    If Integer.TryParse(partes(0), m) AndAlso Integer.TryParse(partes(1), a) AndAlso m >= 1 AndAlso m <= 12 Then
                        comp.PeriodoApuracao = New Date(a, m, 1)
                    End If
                    comp.DataVencimento = ParseData(mCn.Groups(2).Value)
                    comp.NumeroDocumento = mCn.Groups(3).Value
                    Continue For
                End If
            End If

            ' ── banco liquidante ──
            If Not lendoArrecadacao Then
                ' The first bank line sets the bank code, bank name and payment date, and raises
                ' lendoArrecadacao. That flag stops any later bank match and enables the agency
                ' check below.
                Dim mBco = ReBancoData.Match(linha)
                If mBco.Success Then
                    comp.BancoCodigo = mBco.Groups(1).Value
                    comp.BancoNome = mBco.Groups(2).Value.Trim()
                    comp.DataArrecadacao = ParseData(mBco.Groups(3).Value)
                    lendoArrecadacao = True
                    Continue For
                End If
            End If

            ' Read only after the bank line, and only once. The optional trailing text becomes
            ' Referencia, or "" when the line has none.
            If lendoArrecadacao AndAlso comp.Agencia = "" Then
                Dim mAg = ReAgencia.Match(linha)
                If mAg.Success Then
                    comp.Agencia = mAg.Groups(1).Value
                    comp.Estabelecimento = mAg.Groups(2).Value
                    comp.ValorReservado = ParseValor(mAg.Groups(3).Value)
                    comp.Referencia = mAg.Groups(4).Value.Trim()
                    Continue For
                End If
            End If

            If Not comp.EmitidoEm.HasValue Then
                Dim mEm = ReEmitido.Match(linha)
                If mEm.Success Then
                    Dim dt As Date
                    ' The date and time are joined into "dd/MM/yyyy HH:mm:ss". If parsing fails,
                    ' EmitidoEm stays Nothing, so a later "emitido às" line can still be tried.
                    If Date.TryParseExact(mEm.Groups(2).Value & " " & mEm.Groups(1).Value,
                                          "dd/MM/yyyy HH:mm:ss",
                                          PtBr, Globalization.DateTimeStyles.None, dt) Then
                        comp.EmitidoEm = dt
                    End If
                    Continue For
                End If
            End If

            ' The whole line must be eight dot-separated groups of four lowercase hex digits; a
            ' trailing dot after the last group is allowed and not kept.
            If comp.CodigoControle = "" AndAlso ReControle.IsMatch(linha) Then
                ' Only the first matching line is kept.
                comp.CodigoControle = linha.TrimEnd("."c)
            End If
        Next

        ' Blocks that were not found leave their fields at "" or Nothing; completeness is not
        ' checked here.
        Return comp
    End Function

    ''' <summary>
    ''' Strict dd/MM/yyyy parse. Null, blank or invalid input gives Nothing.
    ''' </summary>
    Private Shared Function ParseData(s As String) As Date?
        Dim d As Date
        If Date.TryParseExact(If(s, "").Trim(), "dd/MM/yyyy",
                              PtBr, Globalization.DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' For example, "1.234.567,89" gives 1234567.89. Empty text, the "-" placeholder and
    ''' unparseable text all give Nothing.
    ''' </summary>
    Private Shared Function ParseValor(s As String) As Decimal?
        Dim t = If(s, "").Trim()
        If t = "" OrElse t = "-" Then Return Nothing
        Dim v As Decimal
        If Decimal.TryParse(t, NumberStyles.Number, PtBr, v) Then Return v
        Return Nothing
    End Function
End Class
