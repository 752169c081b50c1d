' Reads the text of a DCTF Web delivery receipt PDF with PdfPig and turns it into a ReciboDctf
' with taxpayer data, apuração items and per-tax amounts. Ler extracts all page text once. It runs
' regexes over the whole text for single-valued fields, and splits the text into lines to find the
' section headings that bound the apuração and tributos blocks. A field that is not found stays an
' empty string, and a section whose heading is absent leaves its list empty.
Imports UglyToad.PdfPig
Imports UglyToad.PdfPig.DocumentLayoutAnalysis.TextExtractor
Imports System.Text.RegularExpressions

''' <summary>
''' Lê o texto do recibo de entrega da DCTF Web (PDF) e extrai os campos
''' estruturados: dados do contribuinte, apuração e tributos.
''' 
''' Observação: o texto é extraído com PdfPig, que separa cabeçalho e valor
''' com espaço.
''' </summary>
Public Class ReciboDctfParser

    ''' <summary>
    ''' pt-BR treats "." as the thousands separator and "," as the decimal mark, which matches
    ''' amounts such as "1.234,56" in the receipt.
    ''' </summary>
    Private Shared ReadOnly CulturaBR As New Globalization.CultureInfo("pt-BR")

    ' “Débito apurado R$ 84,07 R$ 0,00”  ->  tributo, débito, saldo
    Private Shared ReadOnly RxTributo As New Regex(
        "^(?<nome>.+?)\s+R\$\s*(?<deb>[\d\.]*\d,\d{2})\s+R\$\s*(?<sal>[\d\.]*\d,\d{2})\s*$", RegexOptions.Compiled)

    ' “1217/Simples Nacional”
    Private Shared ReadOnly RxApuracao As New Regex(
        "^\s*(?<id>\d{3,})\s*/\s*(?<sis>.+?)\s*$", RegexOptions.Compiled)

    Function Ler(caminhoPdf As String) As ReciboDctf

        Dim r As New ReciboDctf With {.Arquivo = IO.Path.GetFileName(caminhoPdf)}
        Dim texto = ExtrairTexto(caminhoPdf)
        ' Carriage returns are removed first so that CRLF text splits cleanly on LF. Lines keep
        ' their spacing and are trimmed where they are used.
        Dim linhas = texto.Replace(vbCr, "").Split(ControlChars.Lf)

        ' Each Capturar call searches the full text and takes only the first match's group 1.
        r.CpfCnpj = Capturar(texto, "CNPJ/CPF\s+([\d\.\/\-]+)")
        r.PeriodoApuracao = Capturar(texto, "Período de apuração\s+([\d/]+)")
        r.Retificadora = Capturar(texto, "Declaração Retificadora\s+(\S+)")
        r.NumeroRecibo = Capturar(texto, "recibo de entrega\s+(\d+)")
        r.Nome = CapturarNome(linhas)

        ' Each index is the first line containing the phrase, ignoring case, or -1 when the phrase
        ' is absent.
        Dim iApur = IndiceContendo(linhas, "Identificação da apuração")
        Dim iTrib = IndiceContendo(linhas, "Totalização dos tributos")
        Dim iRod = IndiceContendo(linhas, "O presente Recibo")
        ' Without the footer, both sections run to the last line.
        If iRod < 0 Then iRod = linhas.Length

        If iApur >= 0 Then
            Dim fim = If(iTrib > iApur, iTrib, iRod)
            For i = iApur + 1 To fim - 1
                ' The pattern needs at least three digits, a slash and a name. "1217/Simples
                ' Nacional" gives Identificador "1217" and Sistema "Simples Nacional". Lines that
                ' do not match are skipped.
                Dim m = RxApuracao.Match(linhas(i).Trim)
                If m.Success Then r.Apuracoes.Add(New ApuracaoItem With {
                    .Identificador = m.Groups("id").Value.Trim,
                    .Sistema = m.Groups("sis").Value.Trim})
            Next
        End If

        If iTrib >= 0 Then
            For i = iTrib + 1 To iRod - 1
                ' The name is matched lazily up to the first "R$", and both amounts must end the
                ' line with two decimals. "IRPJ R$ 1.234,56 R$ 0,00" gives the name "IRPJ", débito
                ' "1.234,56" and saldo "0,00".
                Dim m = RxTributo.Match(linhas(i).Trim)
                If m.Success Then
                    Dim nome = m.Groups("nome").Value.Trim
                    ' descarta a própria linha de cabeçalho
                    If nome.Equals("Tributos", StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' The raw text and the parsed Double are both kept. ParseValor turns
                    ' unparsable text into 0, so the text fields preserve what was actually read.
                    r.Tributos.Add(New TributoItem With {
                        .Tributo = nome,
                        .DebitoApuradoTexto = m.Groups("deb").Value.Trim,
                        .SaldoPagarTexto = m.Groups("sal").Value.Trim,
                        .DebitoApurado = ParseValor(m.Groups("deb").Value),
                        .SaldoPagar = ParseValor(m.Groups("sal").Value)})
                End If
            Next
        End If

        Return r

    End Function

    ''' <summary>Extrai o texto de todas as páginas com PdfPig.</summary>
    Private Function ExtrairTexto(caminhoPdf As String) As String
        Dim sb As New System.Text.StringBuilder()

        ' Using garante que o documento seja FECHADO e o arquivo liberado.
        Using doc As PdfDocument = PdfDocument.Open(caminhoPdf)
            For Each pagina In doc.GetPages()
                ' A blank line after each page keeps the last line of one page from joining the
                ' first line of the next.
                sb.AppendLine(ContentOrderTextExtractor.GetText(pagina))
                sb.AppendLine()
            Next
        End Using

        Return sb.ToString()
    End Function

    Private Function Capturar(texto As String, padrao As String) As String
        ' Any exception from Regex.Match is swallowed, and the method returns "" just as it does
        ' when there is no match.
        Try
            Dim m = Regex.Match(texto, padrao)
            If m.Success Then Return m.Groups(1).Value.Trim
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>O nome pode vir dividido em 2 linhas. Junta esta com a próxima não rotulada.</summary>
    Private Function CapturarNome(linhas As String()) As String
        For i = 0 To linhas.Length - 1
            Dim l = linhas(i).Trim
            ' The trailing space in "Nome " keeps other words that start with "Nome" from
            ' matching. Substring(5) drops the label.
            If l.StartsWith("Nome ", StringComparison.OrdinalIgnoreCase) Then
                Dim nome = l.Substring(5).Trim
                If i + 1 < linhas.Length Then
                    Dim prox = linhas(i + 1).Trim
                    ' A name wrapped onto two lines is joined with a space, for example "ABC
                    ' COMERCIO" plus "LTDA". The next line is skipped if it is blank or starts
                    ' with a known label.
                    If prox <> "" AndAlso Not ComecaComRotulo(prox) Then nome &= " " & prox
                End If
                Return nome
            End If
        Next
        Return ""
    End Function

    Private Function ComecaComRotulo(linha As String) As Boolean
        ' The label prefixes are compared case-insensitively against the start of the line only.
        For Each r In {"Período", "Declaração", "CNPJ/CPF", "Identificação", "Totalização",
                       "Dados do Representante", "Nº", "CPF", "Telefone"}
            If linha.StartsWith(r, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function IndiceContendo(linhas As String(), trecho As String) As Integer
        For i = 0 To linhas.Length - 1
            If linhas(i).IndexOf(trecho, StringComparison.OrdinalIgnoreCase) >= 0 Then Return i
        Next
        Return -1
    End Function

    Private Function ParseValor(s As String) As Double
        Dim v As Double
        ' NumberStyles.Number with pt-BR parses "1.234,56" as 1234.56. Any failure returns 0.
        If Double.TryParse(s, Globalization.NumberStyles.Number, CulturaBR, v) Then Return v
        Return 0
    End Function

End Class

''' <summary>Recibo de entrega da DCTF Web.</summary>
Public Class ReciboDctf
    Public Property Arquivo As String = ""
    Public Property CpfCnpj As String = ""
    Public Property Nome As String = ""
    Public Property PeriodoApuracao As String = ""
    Public Property Retificadora As String = ""
    Public Property NumeroRecibo As String = ""
    ''' <summary>
    ''' Both lists are created with the object, so Ler can append to them without null checks.
    ''' </summary>
    Public Property Apuracoes As New List(Of ApuracaoItem)
    Public Property Tributos As New List(Of TributoItem)
End Class

Public Class ApuracaoItem
    Public Property Identificador As String = ""
    Public Property Sistema As String = ""  ' Simples Nacional ...
End Class

Public Class TributoItem
    Public Property Tributo As String = ""          ' texto como na coluna (ex.: "IRPJ")
    Public Property DebitoApurado As Double = 0
    Public Property SaldoPagar As Double = 0
    Public Property DebitoApuradoTexto As String = ""
    Public Property SaldoPagarTexto As String = ""
End Class
