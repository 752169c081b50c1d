' Stand-in for e-CAC's PER/DCOMP Web (www3.cav.receita.fazenda.gov.br), already signed in as the company it is
' started with (--cnpj, --nome): the page whose #informacao-perfil shows that CNPJ, the grid of documents sent
' (inside an iframe, with a pager) and the copy API that returns each document's receipt as a PDF made on the
' fly from that document's data. The documents are generated from the CNPJ; one sent today has no copy yet (404).
' /ecac/Aplicacao.aspx is the e-CAC page that shows the application inside its own frame (frmApp).
Imports System.Globalization
Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

Public Class PortalPerdcomp
    Public Const Host As String = "www3.cav.receita.fazenda.gov.br"
    Public Const POR_PAGINA As Integer = 10
    Private Const API_COPIA As String = "/perdcomp-web/rest/api/documento-enviado/copia/"
    Private Const FONTE As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly PtBr As New CultureInfo("pt-BR")

    Public ReadOnly Cnpj As String
    Public ReadOnly Nome As String
    Public ReadOnly Documentos As New List(Of DocumentoPerdcomp)

    ''' <summary>Options: cnpj (company signed in, default as the other parts), nome (its name).</summary>
    Public Shared Function Registrar(srv As Servidor, op As Dictionary(Of String, String)) As PortalPerdcomp
        Dim v As String = Nothing
        Dim p As New PortalPerdcomp(If(op.TryGetValue("cnpj", v), v, "11222333000181"), If(op.TryGetValue("nome", v), v, ""))
        srv.Registrar(Host, AddressOf p.Atender)
        Return p
    End Function

    Private Sub New(cnpj As String, nome As String)
        Me.Cnpj = Digitos(cnpj)
        Me.Nome = If(nome <> "", nome, "CONTRIBUINTE " & Me.Cnpj.Substring(0, 8))
        Dim r As New Random(CInt(Long.Parse(Me.Cnpj) Mod Integer.MaxValue))
        Dim data = Date.Today
        For i = 1 To POR_PAGINA + 3 + r.Next(POR_PAGINA - 3)
            Documentos.Add(New DocumentoPerdcomp(r, data))
            data = data.AddDays(-r.Next(5, 40))
        Next
    End Sub

    Public Shared Function Digitos(s As String) As String
        Return New String(s.Where(AddressOf Char.IsDigit).ToArray())
    End Function

    ''' <summary>
    ''' Every path is answered without checking a session, cookie or certificate, while the real
    ''' e-CAC serves these pages only to a user who has logged in.
    ''' </summary>
    Private Function Atender(req As Requisicao) As Resposta
        If req.Caminho.StartsWith(API_COPIA) Then
            Dim num = req.Caminho.Substring(API_COPIA.Length)
            Dim d = Documentos.FirstOrDefault(Function(x) x.Data < Date.Today AndAlso Digitos(x.Numero) = num)
            Return If(d Is Nothing, Resposta.NaoEncontrado(), Resposta.Arquivo(Recibo(d), "application/pdf", num & ".pdf"))
        End If
        If req.Caminho = "/perdcomp-web/documentos-enviados" Then Return Resposta.Html(Grid(req.Valor("pagina")))
        If req.Caminho = "/ecac/Aplicacao.aspx" Then Return Resposta.Html("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>e-CAC</title></head><body>" &
            "<iframe id=""frmApp"" src=""/perdcomp-web/"" style=""width:100%;height:640px""></iframe></body></html>")
        If req.Caminho <> "/" AndAlso Not req.Caminho.StartsWith("/perdcomp-web") Then Return Resposta.NaoEncontrado()
        Return Resposta.Html("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>PER/DCOMP Web</title></head><body>" &
            $"<div id=""informacao-perfil""><span>Titular (Responsável Legal): {FormatarCnpj(Cnpj)} - {Nome}</span></div>" &
            "<h2>PER/DCOMP Web - Documentos Enviados</h2>" &
            "<iframe src=""/perdcomp-web/documentos-enviados?pagina=1"" style=""width:100%;height:560px""></iframe></body></html>")
    End Function

    Private Function Grid(paginaTxt As String) As String
        Dim total = (Documentos.Count + POR_PAGINA - 1) \ POR_PAGINA
        Dim pagina As Integer
        If Not Integer.TryParse(paginaTxt, pagina) Then pagina = 1
        pagina = Math.Max(1, Math.Min(pagina, total))
        Dim sb As New StringBuilder("<!DOCTYPE html><html><head><meta charset=""utf-8""></head><body><table><thead><tr>" &
            "<th>Tipo</th><th>Data de Entrega</th><th>Número</th><th>Tipo de Crédito</th><th>Período de Apuração</th><th>O/R/C</th></tr></thead><tbody>")
        For Each d In Documentos.Skip((pagina - 1) * POR_PAGINA).Take(POR_PAGINA)
            sb.Append($"<tr><td><img alt=""{d.Tipo}""></td><td>{d.Data.ToString("dd/MM/yyyy", Inv)}</td><td>{d.Numero}</td>" &
                      $"<td>{d.TipoCredito}</td><td>{d.Periodo.ToString("dd/MM/yyyy", Inv)}</td><td>{d.OrigRetif}</td></tr>")
        Next
        sb.Append("</tbody></table><ul class=""pagination"">")
        For i = 1 To total
            sb.Append($"<li class=""page-item{If(i = pagina, " active", "")}""><a href=""?pagina={i}"">{i}</a></li>")
        Next
        sb.Append($"<li class=""page-item{If(pagina = total, " disabled", "")}""><a aria-label=""Próximo"" href=""?pagina={pagina + 1}"">›</a></li></ul></body></html>")
        Return sb.ToString()
    End Function

    Public Shared Function FormatarCnpj(d As String) As String
        Return $"{d.Substring(0, 2)}.{d.Substring(2, 3)}.{d.Substring(5, 3)}/{d.Substring(8, 4)}-{d.Substring(12, 2)}"
    End Function

    Private Shared Function V(valor As Decimal) As String
        Return valor.ToString("N2", PtBr)
    End Function

    Private Shared Function Dt(data As Date) As String
        Return data.ToString("dd/MM/yyyy", Inv)
    End Function

    ''' <summary>The receipt PDF: one label and its value per line, in the order e-CAC prints them.</summary>
    Private Function Recibo(doc As DocumentoPerdcomp) As Byte()
        Dim ni = FormatarCnpj(Cnpj)
        Dim l As New List(Of String())
        Dim A = Sub(rotulo As String, valor As String) l.Add({rotulo, valor})
        A("MINISTÉRIO DA FAZENDA", "") : A("Receita Federal", "")
        A("PER/DCOMP " & doc.Numero, "PERDCOMP 4.9") : A("CNPJ " & ni, "")
        A("DADOS INICIAIS", "")
        A("Nome Empresarial", Nome) : A("Data de Criação", Dt(doc.Data)) : A("Data de Transmissão", Dt(doc.Data))
        A("Tipo de Documento", "Declaração de Compensação") : A("Tipo de Crédito", doc.TipoCredito)
        A("PER/DCOMP Retificador", If(doc.OrigRetif = "R", "Sim", "Não"))
        If doc.OrigRetif = "R" Then A("Nº do PER/DCOMP Retificado", doc.Retificado)
        A("Crédito Oriundo de Ação Judicial", "Não") : A("Qualificação do Contribuinte", "Outra")
        A("Pessoa Jurídica Extinta por Liquidação Voluntária", "Não")
        A("DADOS DO RESPONSÁVEL DA PESSOA JURÍDICA", "")
        A("Nome", "RESPONSÁVEL LEGAL " & Cnpj.Substring(0, 4)) : A("CPF", doc.Cpf)
        A("ORIGEM DO CRÉDITO", "")
        A("Informado em Processo Administrativo Anterior", "Não") : A("Informado em Outro PER/DCOMP", "Não")
        A("Situação Especial do Titular do Crédito", "Não") : A("Crédito de Sucedida", "Não")
        Dim seq = 0
        For Each o In doc.Origens
            seq += 1
            A(seq & ". Período de Apuração", Dt(doc.Periodo))
            A("Número do Documento de Arrecadação", o.Documento) : A("CNPJ do Pagamento", ni)
            A("Código da Receita", doc.CodigoCredito) : A("Data de Arrecadação", Dt(o.Arrecadacao))
            A("Valor do Principal", V(o.Principal)) : A("Valor da Multa", V(0)) : A("Valor dos Juros", V(0))
            A("Valor Total", V(o.Principal))
        Next
        Dim original = doc.Origens.Sum(Function(o) o.Principal)
        Dim debitos = doc.Debitos.Sum(Function(x) x.Principal + x.Multa + x.Juros)
        Dim utilizado = Math.Round(debitos / (1 + doc.Selic / 100), 2)
        A("CRÉDITO " & doc.TipoCredito.ToUpperInvariant(), "")
        A("Selic Acumulada", V(doc.Selic) & "%")
        A("Valor Original do Crédito Inicial", V(original)) : A("Crédito Original na Data da Entrega", V(original))
        A("Crédito Atualizado", V(Math.Round(original * (1 + doc.Selic / 100), 2)))
        A("Total dos Débitos deste Documento", V(debitos))
        A("Total do Crédito Original Utilizado neste Documento", V(utilizado))
        A("Saldo do Crédito Original", V(original - utilizado))
        A("DÉBITOS COMPENSADOS", "")
        seq = 0
        For Each x In doc.Debitos
            seq += 1
            A($"{seq:000}. Débito", "DCTFWeb") : A("CNPJ do Detentor do Débito", ni) : A("Débito de Sucedida", "Não")
            A("Grupo de Tributo", "Contribuições Previdenciárias") : A("Código da Receita/Denominação", x.Receita)
            A("Débito Controlado em Processo", "Não") : A("Período de Apuração", x.Periodo.ToString("MM/yyyy", Inv))
            A("Periodicidade", "Mensal") : A("Data de Vencimento do Tributo/Quota", Dt(x.Periodo.AddMonths(1).AddDays(19)))
            A("Número do Recibo de Transmissão DCTFWeb", x.Recibo)
            A("Data de Transmissão DCTFWeb", Dt(x.Periodo.AddMonths(1).AddDays(10)))
            A("Categoria DCTFWeb", "Geral") : A("Indicativo de organismo estrangeiro DCTFWeb", "Não")
            A("Periodicidade DCTFWeb", "Mensal") : A("Período Apuração DCTFWeb", x.Periodo.ToString("MM/yyyy", Inv))
            A("Principal", V(x.Principal)) : A("Multa", V(x.Multa)) : A("Juros", V(x.Juros))
            A("Total", V(x.Principal + x.Multa + x.Juros))
        Next
        A("TOTAL", V(debitos))

        Dim b As New PdfDocumentBuilder()
        Dim f = b.AddTrueTypeFont(File.ReadAllBytes(FONTE))
        Dim pg As PdfPageBuilder = Nothing
        Dim y = 0.0
        For Each par In l
            If pg Is Nothing OrElse y < 50 Then pg = b.AddPage(PageSize.A4) : y = 800
            pg.AddText(par(0), 9, New PdfPoint(40, y), f)
            If par(1) <> "" Then pg.AddText(par(1), 9, New PdfPoint(330, y), f)
            y -= 13
        Next
        Return b.Build()
    End Function
End Class

''' <summary>One document sent, as the grid lists it, with the credit origins and debits of its receipt.</summary>
Public Class DocumentoPerdcomp
    Public Tipo, Numero, TipoCredito, CodigoCredito, OrigRetif, Retificado, Cpf As String
    Public Data, Periodo As Date
    Public Selic As Decimal
    Public Origens As New List(Of (Documento As String, Arrecadacao As Date, Principal As Decimal))
    Public Debitos As New List(Of (Receita As String, Periodo As Date, Recibo As String, Principal As Decimal, Multa As Decimal, Juros As Decimal))

    Public Sub New(r As Random, data As Date)
        Dim Num = Function() $"{r.Next(10000, 99999)}.{r.Next(10000, 99999)}.{data:ddMMyy}.1.3.{r.Next(1, 10):00}-{r.Next(1000, 9999)}"
        Me.Data = data
        Tipo = If(data = Date.Today, "E", "R")
        Numero = Num()
        Dim c = r.Next(4)
        TipoCredito = {"Saldo Negativo de IRPJ", "Saldo Negativo de CSLL", "Pagamento Indevido ou a Maior",
                       "Contribuição Previdenciária Indevida ou a Maior"}(c)
        CodigoCredito = {"2362", "2484", "5952", "1082"}(c)
        OrigRetif = {"O", "O", "O", "R", "C"}(r.Next(5))
        Retificado = Num()
        Cpf = $"{r.Next(100, 999)}.{r.Next(100, 999)}.{r.Next(100, 999)}-{r.Next(10, 99)}"
        Dim inicio = New Date(data.Year, data.Month, 1).AddMonths(-r.Next(2, 14))
        Periodo = inicio.AddMonths(1).AddDays(-1)
        Selic = CDec(r.Next(100, 2500)) / 100D
        For i = 0 To r.Next(2)
            Origens.Add(($"{r.Next(10000000, 99999999)}{r.Next(100000000, 999999999)}", Periodo.AddDays(r.Next(10, 30)), CDec(r.Next(10000, 9000000)) / 100D))
        Next
        ' Each debit takes 5-20% of the credit, so the credit always covers them.
        Dim original = Origens.Sum(Function(o) o.Principal)
        For i = 0 To r.Next(3)
            Dim principal = Math.Round(original * r.Next(5, 20) / 100D, 2)
            Debitos.Add(({"1082-01 - Contribuição Previdenciária Segurados", "1138-01 - Contribuição Previdenciária Patronal",
                          "1646-01 - Contribuição para Terceiros"}(r.Next(3)), inicio.AddMonths(i + 1),
                         "0" & r.Next(1000000, 9999999) & r.Next(1000000, 9999999), principal,
                         Math.Round(principal * r.Next(0, 5) / 100D, 2), Math.Round(principal * r.Next(0, 3) / 100D, 2)))
        Next
    End Sub
End Class
