' Stand-in for the DCTFWeb portal (dctfweb.cav.receita.fazenda.gov.br): the declarations list ListaDctfs.aspx with
' paging, and per declaration its receipt PDF (Recibo.aspx) and XML (XmlDeclaracao.aspx), all built from the rows
' this part holds. The rows are generated deterministically from the CNPJ it is started with (--cnpj): declarations
' of that company, of one of its branches and of another company, as a proxy's list shows them.
Imports System.Globalization
Imports System.Xml.Linq
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

Public Class PortalDctf

    Public Const Host As String = "dctfweb.cav.receita.fazenda.gov.br"
    Private Const Fonte As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
    Private Shared ReadOnly BR As New CultureInfo("pt-BR")

    Public Class Tributo
        Public Codigo, Descricao As String
        Public Debito, Saldo As Decimal
    End Class

    Public Class Declaracao
        Public Codigo As Integer
        Public Ni, Nome, Periodo, Transmissao, Categoria, Origem, Tipo, Situacao, Recibo As String
        Public Tributos As New List(Of Tributo)
    End Class

    Public ReadOnly Declaracoes As New List(Of Declaracao)
    Public ReadOnly PorPagina As Integer

    ''' <summary>Options: cnpj and nome (company signed in), dctf-por-pagina (rows per page, default 10).</summary>
    Public Shared Function Registrar(srv As Servidor, op As Dictionary(Of String, String)) As PortalDctf
        Dim v As String = Nothing
        Dim p As New PortalDctf(If(op.TryGetValue("cnpj", v), v, "11222333000181"), If(op.TryGetValue("nome", v), v, ""),
                                If(op.TryGetValue("dctf-por-pagina", v), CInt(v), 10))
        srv.Registrar(Host, AddressOf p.Atender)
        Return p
    End Function

    Public Sub New(cnpj As String, nome As String, linhasPorPagina As Integer)
        PorPagina = linhasPorPagina
        Dim d = New String(cnpj.Where(AddressOf Char.IsDigit).ToArray()).PadLeft(14, "0"c)
        ' The declarations come from a seed computed from the CNPJ digits and from today's month,
        ' so the same --cnpj gives the same list, codes, receipt numbers and amounts within a
        ' month. The real DCTFWeb lists the declarations that were actually transmitted.
        Dim semente = d.Aggregate(17, Function(a, c) (a * 31 + AscW(c)) Mod 1000003)
        Dim rnd As New Random(semente)
        Dim outra = ComDv(((semente Mod 89999999) + 10000000).ToString() & "0001")
        If nome = "" Then nome = "EMPRESA " & d.Substring(0, 8) & " LTDA"
        Dim empresas = {
            (Ni:=d, Nome:=nome, Meses:=8),
            (Ni:=ComDv(d.Substring(0, 8) & "0002"), Nome:=nome, Meses:=3),
            (Ni:=outra, Nome:="COMERCIAL " & outra.Substring(0, 8) & " S.A.", Meses:=4)}
        Dim codigo = 100000 + rnd.Next(800000)
        Dim ultimo = New Date(Date.Today.Year, Date.Today.Month, 1).AddMonths(-1)
        ' Most recent first, companies interleaved as the portal lists by transmission date.
        For m = 0 To 7
            Dim mes = m
            For Each e In empresas.Where(Function(x) x.Meses > mes)
                Dim pa = ultimo.AddMonths(-m)
                Dim dec As New Declaracao With {
                    .Codigo = codigo, .Ni = e.Ni, .Nome = e.Nome, .Periodo = pa.ToString("MM/yyyy"),
                    .Transmissao = pa.AddMonths(1).AddDays(rnd.Next(5, 14)).AddMinutes(rnd.Next(480, 1080)).ToString("dd/MM/yyyy HH:mm:ss"),
                    .Categoria = "Geral", .Origem = "eSocial/EFD-Reinf", .Tipo = "Original", .Situacao = "Ativa",
                    .Recibo = (rnd.Next(10000000, 99999999).ToString() & rnd.Next(1000000, 9999999).ToString())}
                codigo += 1
                For Each t In {("1082", "CP SEGURADOS"), ("1138", "CP PATRONAL"), ("1170", "CP TERCEIROS"), ("0561", "IRRF")}
                    If t.Item1 = "0561" AndAlso rnd.Next(2) = 0 Then Continue For
                    Dim deb = Math.Round(CDec(rnd.Next(5000, 5000000)) / 100D, 2)
                    ' Some debits are already settled by compensation: balance 0.
                    dec.Tributos.Add(New Tributo With {.Codigo = t.Item1, .Descricao = t.Item2, .Debito = deb,
                                                       .Saldo = If(rnd.Next(4) = 0, 0D, deb)})
                Next
                Declaracoes.Add(dec)
            Next
        Next
    End Sub

    ''' <summary>Base of 12 digits plus the two CNPJ check digits.</summary>
    Private Shared Function ComDv(base As String) As String
        For Each pesos In {"543298765432", "6543298765432"}
            Dim s = 0
            For i = 0 To base.Length - 1
                s += (AscW(base(i)) - 48) * (AscW(pesos(i)) - 48)
            Next
            base &= If(s Mod 11 < 2, 0, 11 - s Mod 11).ToString()
        Next
        Return base
    End Function

    Private Shared Function Formatar(ni As String) As String
        Return $"{ni.Substring(0, 2)}.{ni.Substring(2, 3)}.{ni.Substring(5, 3)}/{ni.Substring(8, 4)}-{ni.Substring(12)}"
    End Function

    Public Function Atender(req As Requisicao) As Resposta
        Dim pagina = Path.GetFileName(req.Caminho)
        Dim dec As Declaracao = Nothing
        Dim cod As Integer
        ' Any generated code is served whichever company it belongs to, and no session or
        ' certificate is asked for. The real portal answers only within an authenticated e-CAC
        ' session.
        If Integer.TryParse(req.Valor("codigo"), cod) Then dec = Declaracoes.FirstOrDefault(Function(x) x.Codigo = cod)
        Select Case pagina.ToLowerInvariant()
            Case "", "listadctfs.aspx"
                Dim n As Integer
                Return Resposta.Html(Lista(If(Integer.TryParse(req.Valor("pagina"), n), n, 1)))
            Case "recibo.aspx"
                If dec Is Nothing Then Return Resposta.NaoEncontrado()
                Return Resposta.Arquivo(ReciboPdf(dec), "application/pdf", $"Recibo_{dec.Recibo}.pdf")
            Case "xmldeclaracao.aspx"
                If dec Is Nothing Then Return Resposta.NaoEncontrado()
                Return Resposta.Arquivo(Encoding.UTF8.GetBytes(Xml(dec)), "application/xml", $"DCTFWeb_{dec.Recibo}.xml")
        End Select
        Return Resposta.NaoEncontrado()
    End Function

    Private Function Lista(pagina As Integer) As String
        Dim total = Math.Max(1, CInt(Math.Ceiling(Declaracoes.Count / PorPagina)))
        pagina = Math.Min(Math.Max(pagina, 1), total)
        Dim sb As New StringBuilder()
        sb.Append("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>DCTFWeb - Declarações</title></head><body>")
        sb.Append($"<h2>DCTFWeb — Consulta de Declarações</h2><p>Contribuinte: {Declaracoes(0).Nome} ({Formatar(Declaracoes(0).Ni)})</p>")
        sb.Append("<table id=""tblDeclaracoes"" border=""1""><thead><tr><th>Tipo NI</th><th>NI</th><th>Período de Apuração</th>" &
                  "<th>Data Transmissão</th><th>Categoria</th><th>Origem</th><th>Tipo</th><th>Situação</th><th>Ações</th></tr></thead><tbody>")
        For Each d In Declaracoes.Skip((pagina - 1) * PorPagina).Take(PorPagina)
            sb.Append($"<tr class=""declaracao"" data-codigo=""{d.Codigo}""><td>CNPJ</td><td>{Formatar(d.Ni)}</td><td>{d.Periodo}</td>" &
                      $"<td>{d.Transmissao}</td><td>{d.Categoria}</td><td>{d.Origem}</td><td>{d.Tipo}</td><td>{d.Situacao}</td>" &
                      $"<td><a class=""recibo"" href=""Recibo.aspx?codigo={d.Codigo}"">Recibo</a> " &
                      $"<a class=""xml"" href=""XmlDeclaracao.aspx?codigo={d.Codigo}"">XML</a></td></tr>")
        Next
        sb.Append($"</tbody></table><p>Página {pagina} de {total} ")
        If pagina < total Then sb.Append($"<a id=""lnkProximaPagina"" href=""ListaDctfs.aspx?pagina={pagina + 1}"">Próxima</a>")
        sb.Append("</p></body></html>")
        Return sb.ToString()
    End Function

    Private Shared Function ReciboPdf(d As Declaracao) As Byte()
        Dim linhas As New List(Of String) From {
            "MINISTÉRIO DA FAZENDA", "RECEITA FEDERAL DO BRASIL", "Recibo de Entrega da DCTFWeb", "",
            "Dados do Contribuinte", "CNPJ/CPF " & Formatar(d.Ni), "Nome " & d.Nome,
            "Período de apuração " & d.Periodo, "Declaração Retificadora Não", "Data de transmissão " & d.Transmissao, "",
            "Totalização dos tributos", "Tributos Débito apurado Saldo a pagar"}
        For Each t In d.Tributos
            linhas.Add($"{t.Descricao} R$ {t.Debito.ToString("N2", BR)} R$ {t.Saldo.ToString("N2", BR)}")
        Next
        linhas.AddRange({"", "Nº do recibo de entrega " & d.Recibo, "",
                         "O presente Recibo de Entrega reproduz as informações prestadas pelo contribuinte."})

        Dim b As New PdfDocumentBuilder()
        Dim f = b.AddTrueTypeFont(File.ReadAllBytes(Fonte))
        Dim pg = b.AddPage(PageSize.A4)
        Dim y = 800.0
        For Each l In linhas
            ' The receipt is a plain column of text lines, one every 18 points from the top of an
            ' A4 page. It is not the real receipt's layout.
            If l <> "" Then pg.AddText(l, 11, New PdfPoint(50, y), f)
            y -= 18
        Next
        Return b.Build()
    End Function

    Private Shared Function Xml(d As Declaracao) As String
        Dim pa = Date.ParseExact(d.Periodo, "MM/yyyy", CultureInfo.InvariantCulture)
        Dim doc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing),
            New XElement("DctfWeb",
                New XElement("Declaracao",
                    New XElement("InscContrib", d.Ni),
                    New XElement("NomeContribuinte", d.Nome),
                    New XElement("PerApuracao", pa.ToString("yyyy-MM")),
                    New XElement("NumRecibo", d.Recibo),
                    New XElement("DtTransmissao", d.Transmissao),
                    New XElement("Creditos", d.Tributos.Select(Function(t) New XElement("Credito",
                        New XElement("CodReceita", t.Codigo),
                        New XElement("CtDescricaoTributo", t.Descricao),
                        New XElement("CtValor", t.Debito.ToString("0.00", CultureInfo.InvariantCulture)),
                        New XElement("SaldoAPagar", t.Saldo.ToString("0.00", CultureInfo.InvariantCulture))))))))
        Return doc.Declaration.ToString() & vbLf & doc.ToString()
    End Function

End Class
