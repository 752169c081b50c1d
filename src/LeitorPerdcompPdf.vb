Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.Content

''' <summary>
''' Parses a PER/DCOMP PDF into a PerdcompDocumento by locating each field by its label in a
''' line-ordered rebuild of the page text. A field that is not found stays empty ("") or Nothing. It
''' never throws for a missing field.
''' </summary>
Public Class LeitorPerdcompPdf

    ''' <summary>
    ''' A fixed culture keeps date and amount parsing independent of the machine's culture.
    ''' </summary>
    Private Shared ReadOnly PtBr As CultureInfo = New CultureInfo("pt-BR")

    ''' <summary>Rótulos conhecidos do PER/DCOMP — usados para não confundir
    ''' continuação de rótulo com valor quando o conteúdo é multilinha.</summary>
    Private Shared ReadOnly Rotulos As String() = {
        "Nome Empresarial", "Data de Criação", "Data de Transmissão DCTFWeb",
        "Data de Transmissão", "Tipo de Documento", "Tipo de Crédito",
        "PER/DCOMP Retificador", "N° do PER/DCOMP Retificado", "Nº do PER/DCOMP Retificado",
        "Crédito Oriundo de Ação Judicial", "Qualificação do Contribuinte",
        "Pessoa Jurídica Extinta", "Dados do Responsável", "Nome", "CPF",
        "Período de Apuração DCTFWeb", "Período Apuração DCTFWeb", "Período de Apuração",
        "Número do Documento de Arrecadação", "CNPJ do Pagamento", "Código da Receita/Denominação",
        "Código da Receita", "Data de Arrecadação", "Valor do Principal", "Valor da Multa",
        "Valor dos Juros", "Valor Total", "Informado em Processo Administrativo Anterior",
        "Informado em Outro PER/DCOMP", "N° do PER/DCOMP Inicial", "Nº do PER/DCOMP Inicial",
        "Situação Especial do Titular do Crédito", "Crédito de Sucedida",
        "Selic Acumulada", "Valor Original do Crédito Inicial", "Crédito Original na Data da Entrega",
        "Crédito Atualizado", "Total dos Débitos deste Documento",
        "Total do Crédito Original Utilizado neste Documento", "Saldo do Crédito Original",
        "CNPJ do Detentor do Débito", "Débito de Sucedida", "Grupo de Tributo",
        "Débito Controlado em Processo", "Periodicidade DCTFWeb", "Periodicidade",
        "Data de Vencimento do Tributo/Quota", "Número do Recibo de Transmissão DCTFWeb",
        "Categoria DCTFWeb", "Indicativo de organismo estrangeiro DCTFWeb",
        "Principal", "Multa", "Juros", "Total", "TOTAL",
        "PEDIDO DE RESTITUIÇÃO", "Receita Federal", "CNPJ", "DADOS INICIAIS",
        "DADOS DO RESPONSÁVEL", "ORIGEM DO CRÉDITO", "CRÉDITO"}

#Region "Extração de texto posicional"

    ''' <summary>
    ''' Extrai o texto do PDF preservando a disposição visual: agrupa as palavras
    ''' em linhas pela coordenada Y e, dentro de cada linha, ordena por X.
    ''' A extração nativa do PDF intercala colunas (p.ex. "Código da Receita
    ''' 0220-01 Data de Arrecadação 25/07/2024 ..."), o que impossibilita a leitura
    ''' por rótulo. Agrupando por linha cada rótulo volta a ficar junto do seu valor.
    ''' </summary>
    Public Shared Function ExtrairTexto(caminhoPdf As String) As String
        Dim sb As New StringBuilder()

        Using documento = PdfDocument.Open(caminhoPdf)
            For Each pagina In documento.GetPages()
                ' PDF coordinates grow upwards, so sorting by Bottom in descending order gives
                ' top-to-bottom reading order.
                Dim palavras = pagina.GetWords().Where(Function(w) Not String.IsNullOrWhiteSpace(w.Text)).
                               OrderByDescending(Function(w) w.BoundingBox.Bottom).ToList()

                ' Agrupa palavras com o mesmo Y (mesma linha) — tolerância de 3pt,
                ' pois uma mesma linha visual pode ter bottoms ligeiramente distintos
                Dim linhas As New List(Of List(Of Word))
                For Each w In palavras
                    Dim encaixada = False
                    If linhas.Count > 0 Then
                        Dim ultima = linhas(linhas.Count - 1)
                        ' Compares with the first word of the current line, not the last one
                        ' added, so small offsets cannot chain into the next visual line. This
                        ' works only because the words are sorted by Bottom first.
                        If Math.Abs(ultima(0).BoundingBox.Bottom - w.BoundingBox.Bottom) <= 3 Then
                            ultima.Add(w)
                            encaixada = True
                        End If
                    End If
                    If Not encaixada Then linhas.Add(New List(Of Word) From {w})
                Next

                For Each linha In linhas
                    sb.AppendLine(String.Join(" ", linha.OrderBy(Function(w) w.BoundingBox.Left).
                                                   Select(Function(w) w.Text)))
                Next
                ' A blank line between pages keeps the last line of one page from running into the
                ' first line of the next.
                sb.AppendLine()
            Next
        End Using

        ' AppendLine writes Environment.NewLine. Forcing LF makes the multiline "$" anchors used
        ' later match on every platform.
        Return sb.ToString().Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
    End Function

#End Region

#Region "Leitura"

    ''' <summary>
    ''' Extrai e interpreta um PER/DCOMP convertido em PDF. Cada campo é localizado
    ''' pelo rótulo.
    ''' </summary>
    Public Shared Function Ler(caminhoPdf As String) As PerdcompDocumento
        Dim texto = ExtrairTexto(caminhoPdf)
        Dim doc As New PerdcompDocumento() With {.ArquivoPdf = IO.Path.GetFileName(caminhoPdf)}

        ' Cabeçalho: número oficial (padrão de 20 dígitos com pontos), versão e CNPJ
        Dim mPed = Regex.Match(texto, "\b\d{5}\.\d{5}\.\d{6}\.\d\.\d\.\d{2}-\d{4}\b")
        If mPed.Success Then doc.NumeroPerdcomp = mPed.Value

        Dim mVer = Regex.Match(texto, "PERDCOMP[ \t]+([\d\.]+)")
        If mVer.Success Then doc.VersaoLayout = mVer.Groups(1).Value

        ' Only "CNPJ" followed directly by a formatted CNPJ matches, so labels like "CNPJ do
        ' Pagamento" are skipped. The first such occurrence is used.
        Dim mCnpj = Regex.Match(texto, "CNPJ[ \t]+(\d{2}\.\d{3}\.\d{3}/\d{4}-\d{2})")
        If mCnpj.Success Then doc.CnpjContribuinte = mCnpj.Groups(1).Value

        doc.NomeEmpresarial = CampoTexto(texto, "Nome Empresarial", multilinha:=True)
        doc.DataCriacao = CampoData(texto, "Data de Criação")
        ' The lookahead keeps "Data de Transmissão DCTFWeb", which shares this prefix, from being
        ' read as the filing's transmission date.
        doc.DataTransmissao = CampoDataRegex(texto, "(?m)^Data de Transmissão(?![ \t]+DCTFWeb)[ \t]+(\d{2}/\d{2}/\d{4})")

        doc.TipoDocumento = CampoTexto(texto, "Tipo de Documento")
        doc.TipoCredito = CampoTexto(texto, "Tipo de Crédito")
        doc.Retificador = CampoTexto(texto, "PER/DCOMP Retificador")
        ' Both spellings, "N°" (degree sign) and "Nº" (ordinal indicator), are tried; the first
        ' non-empty one wins.
        doc.NumeroPerdcompRetificado = PrimeiroNaoVazio(CampoTexto(texto, "N° do PER/DCOMP Retificado"),
                                                        CampoTexto(texto, "Nº do PER/DCOMP Retificado"))
        doc.CreditoAcaoJudicial = CampoTexto(texto, "Crédito Oriundo de Ação Judicial")
        doc.QualificacaoContribuinte = CampoTexto(texto, "Qualificação do Contribuinte")
        doc.PjExtintaLiquidacao = CampoTexto(texto, "Pessoa Jurídica Extinta por Liquidação Voluntária")

        ' Responsável (par Nome/CPF) dentro do bloco "DADOS DO RESPONSÁVEL DA PESSOA JURÍDICA"
        Dim blocoResp = Secao(texto, "DADOS DO RESPONSÁVEL DA PESSOA JURÍDICA", {"ORIGEM DO CRÉDITO", "DADOS INICIAIS"})
        ' The "^Nome" match is safe only inside this block; across the whole text it would also
        ' hit "Nome Empresarial".
        Dim mNome = Regex.Matches(blocoResp, "(?m)^Nome[ \t]+(.+)$")
        Dim mCpf = Regex.Matches(blocoResp, "(?m)^CPF[ \t]+(\d{3}\.\d{3}\.\d{3}-\d{2})")
        ' Order decides the role: the first Nome/CPF pair goes to the RFB responsible and the
        ' second to the person who filled in the form. With a single pair, only the RFB fields are
        ' set.
        If mNome.Count >= 1 Then doc.RespRfbNome = mNome(0).Groups(1).Value.Trim()
        If mCpf.Count >= 1 Then doc.RespRfbCpf = mCpf(0).Groups(1).Value
        If mNome.Count >= 2 Then doc.RespPreenchimentoNome = mNome(1).Groups(1).Value.Trim()
        If mCpf.Count >= 2 Then doc.RespPreenchimentoCpf = mCpf(1).Groups(1).Value

        ' Origem (Primeira Seção)
        doc.InformadoProcAdmAnterior = CampoTexto(texto, "Informado em Processo Administrativo Anterior")
        doc.InformadoOutroPerdcomp = CampoTexto(texto, "Informado em Outro PER/DCOMP")
        doc.NumeroPerdcompInicial = PrimeiroNaoVazio(CampoTexto(texto, "N° do PER/DCOMP Inicial"),
                                                     CampoTexto(texto, "Nº do PER/DCOMP Inicial"))
        doc.SituacaoEspecialTitular = CampoTexto(texto, "Situação Especial do Titular do Crédito")
        doc.CreditoSucedida = CampoTexto(texto, "Crédito de Sucedida")

        Dim selicTxt = CampoTexto(texto, "Selic Acumulada")
        ' The percent sign is removed before parsing. For example, "12,34%" becomes 12.34.
        If selicTxt <> "" Then doc.SelicAcumulada = ParseValor(selicTxt.Replace("%", ""))

        ' Crédito (Segunda Seção)
        doc.ValorOriginalCreditoInicial = CampoValor(texto, "Valor Original do Crédito Inicial")
        doc.CreditoOriginalDataEntrega = CampoValor(texto, "Crédito Original na Data da Entrega")
        doc.CreditoAtualizado = CampoValor(texto, "Crédito Atualizado")
        doc.TotalDebitosDocumento = CampoValor(texto, "Total dos Débitos deste Documento")
        doc.TotalCreditoOrigUtilizado = CampoValor(texto, "Total do Crédito Original Utilizado neste Documento")
        doc.SaldoCreditoOriginal = CampoValor(texto, "Saldo do Crédito Original")

        ' Total geral de débitos (último "TOTAL")
        Dim mTotGeral = Regex.Matches(texto, "(?m)^TOTAL[ \t]+([\d\.]+,\d{2})[ \t\r]*$")
        ' The match is case-sensitive, so per-debit "Total" lines never count here. The last
        ' "TOTAL" line is taken as the grand total.
        If mTotGeral.Count > 0 Then doc.TotalGeralDebitos = ParseValor(mTotGeral(mTotGeral.Count - 1).Groups(1).Value)

        ' Origens (tabela "ORIGEM DO CRÉDITO")
        ' "001." ends the section only at the start of a line (the first "001. Débito"), so an
        ' amount such as "1.001.500,00" or a CNPJ such as "12.001.345/0001-90" does not.
        Dim blocoOrigens = Secao(texto, "ORIGEM DO CRÉDITO", {"CRÉDITO ", vbLf & "001."})
        For Each m As Match In Regex.Matches(blocoOrigens, "(?m)^[ \t]*(\d+)[ \t]*\.[ \t]*Período de Apuração[ \t]+(\d{2}/\d{2}/\d{4})")
            Dim o As New PerdcompOrigem() With {
                .Sequencia = CInt(m.Groups(1).Value),
                .PeriodoApuracao = ParseData(m.Groups(2).Value)}
            ' corta o bloco da origem até o próximo "Período de Apuração" ou o fim
            Dim ini = m.Index
            ' Each origin's fields are read only from its own slice, so repeated labels are
            ' attributed to the correct origin.
            Dim mNext = Regex.Match(blocoOrigens.Substring(ini + m.Length), "(?m)^[ \t]*\d+[ \t]*\.[ \t]*Período de Apuração")
            Dim fim = If(mNext.Success, ini + m.Length + mNext.Index, blocoOrigens.Length)
            Dim recorte = blocoOrigens.Substring(ini, fim - ini)
            o.NumeroDocArrecadacao = CampoTexto(recorte, "Número do Documento de Arrecadação")
            o.CnpjPagamento = CampoTexto(recorte, "CNPJ do Pagamento")
            o.CodigoReceita = CampoTexto(recorte, "Código da Receita")
            o.DataArrecadacao = CampoData(recorte, "Data de Arrecadação")
            o.ValorPrincipal = CampoValor(recorte, "Valor do Principal")
            o.ValorMulta = CampoValor(recorte, "Valor da Multa")
            o.ValorJuros = CampoValor(recorte, "Valor dos Juros")
            o.ValorTotal = CampoValor(recorte, "Valor Total")
            doc.Origens.Add(o)
        Next

        ' Débitos – um bloco por débito, do marcador "NNN. Débito" até o próximo débito
        ' ou o fim do documento (o último bloco vai até o fim do texto)
        Dim marcadores = Regex.Matches(texto, "(?m)^[ \t]*(\d{3})\.[ \t]*Débito[ \t]+(.+?)[ \t\r]*$")
        For i As Integer = 0 To marcadores.Count - 1
            Dim m = marcadores(i)
            Dim inicio = m.Index
            ' The last debit block runs to the end of the text and therefore also contains the
            ' trailing "TOTAL" line.
            Dim fim = If(i < marcadores.Count - 1, marcadores(i + 1).Index, texto.Length)
            Dim recorte = texto.Substring(inicio, fim - inicio)

            Dim d As New PerdcompDebito() With {
                .Sequencia = CInt(m.Groups(1).Value),
                .GrupoDebito = m.Groups(2).Value.Trim()}
            d.CnpjDetentor = CampoTexto(recorte, "CNPJ do Detentor do Débito")
            d.DebitoSucedida = CampoTexto(recorte, "Débito de Sucedida")
            d.GrupoTributo = CampoTexto(recorte, "Grupo de Tributo", multilinha:=True)
            d.CodigoReceitaDenominacao = CampoTexto(recorte, "Código da Receita/Denominação", multilinha:=True)
            d.DebitoControladoProcesso = CampoTexto(recorte, "Débito Controlado em Processo")
            ' "Período de Apuração" e "Periodicidade" — versões sem o sufixo "DCTFWeb"
            d.PeriodoApuracao = ValorRegex(recorte, "(?m)^Período de Apuração(?![ \t]+DCTFWeb)[ \t]+(.+)$")
            d.Periodicidade = ValorRegex(recorte, "(?m)^Periodicidade(?![ \t]+DCTFWeb)[ \t]+(.+)$")
            d.DataVencimento = CampoData(recorte, "Data de Vencimento do Tributo/Quota")
            d.ReciboDctfweb = CampoTexto(recorte, "Número do Recibo de Transmissão DCTFWeb")
            d.DataTransmissaoDctfweb = CampoData(recorte, "Data de Transmissão DCTFWeb")
            d.CategoriaDctfweb = CampoTexto(recorte, "Categoria DCTFWeb")
            d.IndicativoOrgEstrangeiro = CampoTexto(recorte, "Indicativo de organismo estrangeiro DCTFWeb")
            d.PeriodicidadeDctfweb = CampoTexto(recorte, "Periodicidade DCTFWeb")
            d.PeriodoApuracaoDctfweb = PrimeiroNaoVazio(CampoTexto(recorte, "Período Apuração DCTFWeb"),
                                                        CampoTexto(recorte, "Período de Apuração DCTFWeb"))
            d.ValorPrincipal = CampoValor(recorte, "Principal")
            d.ValorMulta = CampoValor(recorte, "Multa")
            d.ValorJuros = CampoValor(recorte, "Juros")
            d.ValorTotal = CampoValorRegex(recorte, "(?m)^Total[ \t]+([\d\.]+,\d{2})[ \t\r]*$")
            ' Label captures that do not have the expected shape are cleared, so that
            ' CompletarDctfwebPorTipo can fill them from loose lines instead. Examples are a
            ' receipt that is not 10–20 digits, or a period that is not MM/AAAA.
            If Not Regex.IsMatch(d.ReciboDctfweb, "^\d{10,20}$") Then d.ReciboDctfweb = ""
            If d.IndicativoOrgEstrangeiro <> "Sim" AndAlso d.IndicativoOrgEstrangeiro <> "Não" Then d.IndicativoOrgEstrangeiro = ""
            If Not Regex.IsMatch(d.PeriodoApuracaoDctfweb, "^\d{2}/\d{4}$") Then d.PeriodoApuracaoDctfweb = ""
            ' Overlong category or periodicity values are treated as text that spilled over from
            ' neighbouring columns.
            If d.CategoriaDctfweb.Length > 30 Then d.CategoriaDctfweb = ""
            If d.PeriodicidadeDctfweb.Length > 20 Then d.PeriodicidadeDctfweb = ""
            CompletarDctfwebPorTipo(recorte, d)
            doc.Debitos.Add(d)
        Next

        Return doc
    End Function

    ''' <summary>
    ''' Completa os campos DCTFWeb ainda vazios do débito a partir das linhas
    ''' soltas do bloco: recibo, data de transmissão, período (MM/AAAA),
    ''' indicativo (Sim/Não) e categoria.
    ''' </summary>
    Private Shared Sub CompletarDctfwebPorTipo(bloco As String, deb As PerdcompDebito)
        ' When all five fields are already filled, there is nothing to complete.
        If deb.ReciboDctfweb <> "" AndAlso deb.DataTransmissaoDctfweb IsNot Nothing AndAlso
           deb.CategoriaDctfweb <> "" AndAlso deb.IndicativoOrgEstrangeiro <> "" AndAlso
           deb.PeriodoApuracaoDctfweb <> "" Then Exit Sub

        ' Each line fills at most one field (the ElseIf chain), and the first matching line wins
        ' for each field. The receipt here must be exactly 15 digits starting with 0, which is
        ' stricter than the 10–20 digit check.
        Dim linhas = bloco.Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
        For Each lin In linhas
            Dim v = lin.Trim()
            If deb.ReciboDctfweb = "" AndAlso Regex.IsMatch(v, "^0\d{14}$") Then
                deb.ReciboDctfweb = v
            ElseIf deb.DataTransmissaoDctfweb Is Nothing AndAlso Regex.IsMatch(v, "^\d{2}/\d{2}/\d{4}$") Then
                ' If the date fails to parse, the field stays Nothing, so a later line can still
                ' fill it.
                deb.DataTransmissaoDctfweb = ParseData(v)
            ElseIf deb.PeriodoApuracaoDctfweb = "" AndAlso Regex.IsMatch(v, "^\d{2}/\d{4}$") Then
                deb.PeriodoApuracaoDctfweb = v
            ElseIf deb.IndicativoOrgEstrangeiro = "" AndAlso (v = "Sim" OrElse v = "Não") Then
                deb.IndicativoOrgEstrangeiro = v
            ElseIf deb.CategoriaDctfweb = "" AndAlso
                   Regex.IsMatch(v, "^(Geral|13º Salário|Anual|Espetáculo Desportivo|Aferição|Reclamatória Trabalhista|Exclusão)$") Then
                deb.CategoriaDctfweb = v
            End If
        Next
    End Sub

#End Region

#Region "Auxiliares – seção, rótulo e tipagem"

    ''' <summary>Recorta o texto entre o início de uma seção e o primeiro dos
    ''' marcadores finais encontrado depois dela (ou o fim do texto).</summary>
    Private Shared Function Secao(texto As String, inicio As String, fins As String()) As String
        ' The search is ordinal and case-sensitive and uses the first occurrence. A missing
        ' heading yields "", so every later match in that section finds nothing.
        Dim i = texto.IndexOf(inicio, StringComparison.Ordinal)
        If i < 0 Then Return ""
        i += inicio.Length
        Dim j = texto.Length
        For Each f In fins
            ' The earliest end marker after the heading wins, whatever its position in the list.
            Dim k = texto.IndexOf(f, i, StringComparison.Ordinal)
            If k >= 0 AndAlso k < j Then j = k
        Next
        Return texto.Substring(i, j - i)
    End Function

    ''' <summary>
    ''' Captura o valor do campo após o rótulo, dentro da mesma linha.
    ''' Em campos <paramref name="multilinha"/>, acrescenta a linha seguinte como
    ''' continuação do valor se ela não parecer outro rótulo nem um valor.
    ''' </summary>
    Private Shared Function CampoTexto(texto As String, rotulo As String, Optional multilinha As Boolean = False) As String
        ' The label must start the line and be followed by at least one space or tab. For example,
        ' "Código da Receita" does not match "Código da Receita/Denominação".
        Dim m = Regex.Match(texto, "(?m)^" & Regex.Escape(rotulo) & "[ \t]+(.+)$")
        If Not m.Success Then Return ""
        Dim resultado = m.Groups(1).Value.Trim()
        If multilinha Then
            ' The leading \s* can cross newlines, so this takes the next non-blank line. At most
            ' one continuation line is ever appended.
            Dim mProx = Regex.Match(texto.Substring(m.Index + m.Length), "(?m)^\s*(.+?)\s*$")
            If mProx.Success Then
                Dim prox = mProx.Groups(1).Value.Trim()
                If prox <> "" AndAlso Not EhRotuloOuValor(prox) Then resultado &= " " & prox
            End If
        End If
        Return resultado
    End Function

    ''' <summary>Uma linha "é rótulo ou valor" se começar por um rótulo conhecido,
    ''' por algarismo ou for um dos valores simples Sim/Não.</summary>
    Private Shared Function EhRotuloOuValor(linha As String) As Boolean
        ' Matching is by prefix and ignores case. Broad entries such as "Nome", "CPF" or "Total"
        ' stop a continuation for any line that starts with them.
        For Each rot In Rotulos
            If linha.StartsWith(rot, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        If Regex.IsMatch(linha, "^\d") Then Return True
        Return linha = "Sim" OrElse linha = "Não"
    End Function

    ''' <summary>Aplica um padrão com um único grupo e devolve o texto capturado.</summary>
    Private Shared Function ValorRegex(texto As String, padrao As String) As String
        Dim m = Regex.Match(texto, padrao)
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Trim()
    End Function

    Private Shared Function CampoData(texto As String, rotulo As String) As Date?
        Return ParseData(ValorRegex(texto, "(?m)^" & Regex.Escape(rotulo) & "[ \t]+(\d{2}/\d{2}/\d{4})"))
    End Function

    ''' <summary>Variante de CampoData para padrões já com âncora e grupo de captura
    ''' prontos (usada quando o rótulo precisa excluir variantes homônimas).</summary>
    Private Shared Function CampoDataRegex(texto As String, padrao As String) As Date?
        Return ParseData(ValorRegex(texto, padrao))
    End Function

    Private Shared Function CampoValor(texto As String, rotulo As String) As Decimal?
        ' The whole rest of the line must be a pt-BR amount, e.g. "1.234,56" becomes 1234.56.
        ' Anything after the amount makes the match fail.
        Return ParseValor(ValorRegex(texto, "(?m)^" & Regex.Escape(rotulo) & "[ \t]+([\d\.]+,\d{2})[ \t\r]*$"))
    End Function

    ''' <summary>Variante de CampoValor para padrões já com âncora e grupo de
    ''' captura prontos.</summary>
    Private Shared Function CampoValorRegex(texto As String, padrao As String) As Decimal?
        Return ParseValor(ValorRegex(texto, padrao))
    End Function

    Private Shared Function ParseData(s As String) As Date?
        Dim d As Date
        ' The format is exact. An impossible date such as 31/02/2024 gives Nothing.
        If Date.TryParseExact(If(s, "").Trim(), "dd/MM/yyyy", PtBr, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    Private Shared Function ParseValor(s As String) As Decimal?
        Dim v As Decimal
        ' With pt-BR, "." is the thousands separator and "," the decimal separator. For example,
        ' Selic "12,34" becomes 12.34.
        If Decimal.TryParse(If(s, "").Trim(), Globalization.NumberStyles.Number, PtBr, v) Then Return v
        Return Nothing
    End Function

    Private Shared Function PrimeiroNaoVazio(ParamArray valores As String()) As String
        For Each v In valores
            If Not String.IsNullOrWhiteSpace(v) Then Return v
        Next
        Return ""
    End Function

#End Region

End Class
