' Stand-in for the eSocial portal (www.esocial.gov.br and login.esocial.gov.br), one part of the portal stand-in.
' Sign-in is not rebuilt: the user is already signed in and the header shows the employer of the current profile,
' at first the first CNPJ of --cnpj (a comma list of the companies the user holds an electronic power of attorney
' for; the profile page switches among them), whose name --nome gives. The payroll runs from --inicio (MM/yyyy,
' default twelve months back) to the current month: past months are closed, the current one open. XML requests are
' kept with the numbers issued to them; each download is a ZIP built from its request, and the totals come from the
' same figures.
Imports System.Globalization
Imports System.IO.Compression
Imports System.Net

Public Class PortalESocial
    Private Shared ReadOnly PtBr As New CultureInfo("pt-BR")
    Private ReadOnly _cnpjs As String()
    Private ReadOnly _inicio As Date
    Private ReadOnly _nome As String
    Private ReadOnly _sessao As String = Guid.NewGuid().ToString("N")
    Private ReadOnly _pedidos As New List(Of Pedido)
    Private _perfil As String
    Private _numero As Long = CLng(Date.Now.ToString("yyMMdd")) * 10000

    Private Class Pedido
        Public Numero As Long, Cnpj As String, Inicio As Date, Fim As Date, Data As Date
    End Class

    Public Shared Sub Registrar(srv As Servidor, op As Dictionary(Of String, String))
        Dim p As New PortalESocial(op)
        srv.Registrar("www.esocial.gov.br", AddressOf p.Www)
        srv.Registrar("login.esocial.gov.br", AddressOf p.Login)
    End Sub

    Private Sub New(op As Dictionary(Of String, String))
        Dim v As String = ""
        op.TryGetValue("cnpj", v)
        ' The --cnpj list takes the place of the electronic power-of-attorney registry: any CNPJ
        ' in it passes the check in Login. The real portal checks the powers registered for the
        ' signed-in user.
        _cnpjs = If(v, "").Split(","c).Select(AddressOf Digitos).Where(Function(c) c <> "").ToArray()
        _perfil = _cnpjs.FirstOrDefault()
        _nome = If(op.TryGetValue("nome", v), v, "")
        Dim mes = Date.Today.AddDays(1 - Date.Today.Day)
        _inicio = If(op.TryGetValue("inicio", v), Date.ParseExact(v, "MM/yyyy", CultureInfo.InvariantCulture), mes.AddMonths(-12))
    End Sub

    Private Function Www(r As Requisicao) As Resposta
        SyncLock Me
            Select Case r.Caminho.TrimEnd("/"c).ToLowerInvariant()
                Case "", "/portal", "/portal/home", "/portal/home/inicial"
                    Return Pagina("Início", "<p>Bem-vindo ao eSocial.</p>")
                Case "/portal/folhapagamento/gestaofolha"
                    Return GestaoFolha()
                Case "/portal/folhapagamento/gestaofolha/obtermeses"
                    Return Resposta.Html(String.Concat(Competencias().Where(Function(d) d.Year.ToString() = r.Valor("ano")).Select(
                        Function(d) $"<div class=""mes""><a class=""data-mes"" data-mes=""{d.Month}"" href=""#"">{PtBr.DateTimeFormat.GetMonthName(d.Month)}</a></div>")))
                Case "/portal/folhapagamento/gestaofolha/obtersituacaofolha"
                    Dim d = Competencias().FirstOrDefault(Function(c) c.Year.ToString() = r.Valor("ano") AndAlso c.Month.ToString() = r.Valor("mes"))
                    ' Closing is derived only from the date: every month before the current one is
                    ' Fechada and the current one is Aberta. In the real eSocial a payroll stays
                    ' open until a closing event is sent for it.
                    Return Resposta.Html($"<span class=""data-situacao"">{If(d = Nothing, "Sem movimento", If(Fechada(d), "Fechada", "Aberta"))}</span>")
                Case "/portal/download/pedido/solicitacao"
                    Return Solicitacao(r)
                Case "/portal/download/pedido/consulta"
                    Return Consulta(r)
                Case "/portal/download/pedido/download"
                    Return Download(r.Valor("idPedido"))
                Case "/portal/folhapagamento/totalizadores/contribuicaoprevidenciaria"
                    Return Totalizador(r.Valor("PeriodoApuracao").Trim())
                ' Renewal just answers ok, since there is no session here to extend.
                Case "/portal/renovarsessao"
                    Return Resposta.Html("ok")
            End Select
            Return Resposta.NaoEncontrado()
        End SyncLock
    End Function

    ' Perfil de acesso: procurador de PJ com procuração vigente para um dos CNPJs de --cnpj, depois o módulo Geral.
    Private Function Login(r As Requisicao) As Resposta
        SyncLock Me
            Dim cnpj = Digitos(r.Valor("cnpj")), proc = Digitos(r.Valor("procuradorCnpj")), resultado = ""
            ' Switching the profile needs only the modulo and cnpj parameters, with no prior
            ' verification step. In the real portal, switching requires the signed-in user's
            ' credentials.
            If r.Valor("modulo") = "geral" AndAlso _cnpjs.Contains(cnpj) Then
                _perfil = cnpj
                Dim ir As New Resposta With {.Status = 302}
                ir.Cabecalhos("Location") = "https://www.esocial.gov.br/portal/Home/Inicial"
                Return ir
            End If
            If r.Valor("perfilAcesso") = "PROCURADOR_PJ" AndAlso proc <> "" Then
                resultado = If(_cnpjs.Contains(proc),
                    $"<p>Procuração eletrônica vigente para {Formatar(proc)}. Escolha o módulo:</p>" &
                    $"<a id=""geral"" class=""modulo"" href=""/SelecaoModulo.aspx?modulo=geral&amp;cnpj={proc}""><span>Geral</span></a>",
                    $"<div class=""alert alert-danger"">Não há procuração eletrônica vigente para o CNPJ {Formatar(proc)}.</div>")
            End If
            Return Resposta.Html("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>eSocial - Perfil de acesso</title></head><body>" &
                "<h1>eSocial</h1><p>Usuário autenticado. Selecione o perfil de acesso.</p>" &
                "<form method=""get"" action=""/SelecaoModulo.aspx""><select id=""perfilAcesso"" name=""perfilAcesso"">" &
                "<option value="""">Selecione</option><option value=""PROCURADOR_PJ"">Procurador de Pessoa Jurídica - CNPJ</option></select> " &
                $"<input id=""procuradorCnpj"" name=""procuradorCnpj"" placeholder=""CNPJ"" value=""{proc}""> " &
                "<button id=""btn-verificar-procuracao-cnpj"" type=""submit"">Verificar</button></form>" & resultado & "</body></html>")
        End SyncLock
    End Function

    Private Function Pagina(titulo As String, corpo As String) As Resposta
        Dim r = Resposta.Html("<!DOCTYPE html><html><head><meta charset=""utf-8""><title>eSocial - " & titulo & "</title><style>" &
            "nav li{list-style:none} nav li ul{display:none} nav li:hover>ul,nav li.aberto>ul{display:block}" &
            "#modalExpiracao{display:none;position:fixed;top:30%;left:35%;background:#fff;border:2px solid #333;padding:1em}</style></head><body>" &
            $"<header><p class=""usuario""><span class=""tipo-perfil-usuario"">Empregador:</span> <span class=""numero-inscricao"">{Formatar(_perfil)}</span></p>" &
            "<nav><ul><li><a id=""menuFolhaPagamento"" href=""#"">Folha de Pagamento</a><ul>" &
            "<li><a id=""menuGestaoFolha"" href=""/portal/FolhaPagamento/GestaoFolha/"">Gestão da Folha</a></li>" &
            "<li><a href=""#"">Totalizadores</a><ul><li><a href=""#"">Empregador</a><ul>" &
            "<li><a href=""/portal/FolhaPagamento/Totalizadores/ContribuicaoPrevidenciaria"">Contribuição Previdenciária</a></li></ul></li></ul></li></ul></li>" &
            "<li><a id=""menuDownload"" href=""#"">Download</a><ul><li><a href=""/portal/download/Pedido/Solicitacao"">Solicitar</a></li>" &
            "<li><a href=""/portal/download/Pedido/Consulta"">Consultar</a></li></ul></li></ul></nav></header>" &
            "<div id=""modalExpiracao""><p>Mensagem de Expiração: sua sessão vai expirar.</p><button id=""btnRenovarSessao"" onclick=""Renovar(this);"">OK</button></div>" &
            $"<main><h1>{titulo}</h1>{corpo}</main><script>" &
            "document.addEventListener('click',function(e){var a=e.target.closest('nav a[href=""#""]');if(a){e.preventDefault();a.parentNode.classList.toggle('aberto');}});" &
            "function Renovar(b){var x=new XMLHttpRequest();x.open('GET','/portal/RenovarSessao');x.onload=function(){b.parentNode.style.display='none';};x.send();}" &
            "setTimeout(function(){document.getElementById('modalExpiracao').style.display='block';},600000);</script></body></html>")
        ' The cookie is set on every page but never read back, and Www answers every path with or
        ' without it. The real portal refuses requests that have no valid session.
        r.Cabecalhos("Set-Cookie") = $"ESOCIAL_SESSAO={_sessao}; Path=/; Secure; HttpOnly"
        Return r
    End Function

    Private Function GestaoFolha() As Resposta
        Dim anos = Competencias().Select(Function(d) d.Year).Distinct().OrderByDescending(Function(a) a)
        Return Pagina("Gestão da Folha",
            String.Concat(anos.Select(Function(a) $"<a class=""seletorAno"" data-ano=""{a}"" href=""#"">{a}</a> ")) &
            "<div class=""containerMeses""></div><p>Situação: <span class=""data-situacao""></span></p><script>" &
            "document.addEventListener('click',function(e){var a=e.target.closest('a.seletorAno,a.data-mes');if(!a)return;e.preventDefault();" &
            "var x=new XMLHttpRequest(),c=document.querySelector('div.containerMeses'),ano=a.getAttribute('data-ano'),base='/portal/FolhaPagamento/GestaoFolha/';" &
            "if(ano){x.open('GET',base+'ObterMeses?ano='+ano);x.onload=function(){c.innerHTML=x.responseText;c.setAttribute('data-ano',ano);};}" &
            "else{x.open('GET',base+'ObterSituacaoFolha?ano='+c.getAttribute('data-ano')+'&mes='+a.getAttribute('data-mes'));" &
            "x.onload=function(){var d=document.createElement('div');d.innerHTML=x.responseText;document.querySelector('span.data-situacao').textContent=d.textContent.trim();};}" &
            "x.setRequestHeader('X-Requested-With','XMLHttpRequest');x.send();});</script>")
    End Function

    Private Function Solicitacao(r As Requisicao) As Resposta
        Dim aviso = "", ini, fim As Date
        If r.Metodo = "POST" Then
            If r.Valor("TipoPedido") = "1" AndAlso Data(r.Valor("DataInicial"), ini) AndAlso Data(r.Valor("DataFinal"), fim) AndAlso ini <= fim Then
                _numero += 1
                _pedidos.Add(New Pedido With {.Numero = _numero, .Cnpj = _perfil, .Inicio = ini, .Fim = fim, .Data = Date.Now})
                aviso = $"<div class=""alert alert-success"">Pedido {_numero} registrado com sucesso.</div>"
            Else
                aviso = "<div class=""alert alert-danger"">Informe o tipo de pedido e um período válido (dd/mm/aaaa).</div>"
            End If
        End If
        Return Pagina("Solicitação de download", aviso & "<form method=""post"" action=""/portal/download/Pedido/Solicitacao"">" &
            "<select id=""TipoPedido"" name=""TipoPedido""><option value="""">Selecione</option><option value=""1"">Eventos da folha (XML) por período</option></select> " &
            "<input id=""DataInicial"" name=""DataInicial"" placeholder=""dd/mm/aaaa""> <input id=""DataFinal"" name=""DataFinal"" placeholder=""dd/mm/aaaa""> " &
            "<button id=""btnSalvar"" type=""submit"">Salvar</button></form>")
    End Function

    ' Por data da solicitação (2) ou por situação (3: todo pedido registrado já fica disponível para baixar).
    Private Function Consulta(r As Requisicao) As Resposta
        Dim dia As Date, lista As List(Of Pedido) = Nothing
        If r.Valor("TipoConsulta") = "2" AndAlso Data(r.Valor("DataConsulta"), dia) Then lista = Meus().Where(Function(p) p.Data.Date = dia).ToList()
        If r.Valor("TipoConsulta") = "3" AndAlso r.Valor("Situacao") = "2" Then lista = Meus().ToList()
        Dim tabela = ""
        If lista IsNot Nothing Then
            tabela = "<table id=""DataTables_Table_0"" class=""table""><thead><tr><th>Número</th><th>Solicitante</th><th>Tipo</th><th>Período</th>" &
                "<th>Situação</th><th>Data da solicitação</th><th>Baixar</th></tr></thead><tbody>" & String.Concat(lista.Select(AddressOf LinhaPedido)) & "</tbody></table>" &
                "<div id=""DataTables_Table_0_info"" class=""dataTables_info""></div><div id=""DataTables_Table_0_paginate"" class=""dataTables_paginate"">" &
                "<a id=""DataTables_Table_0_previous"" class=""paginate_button previous"">Anterior</a><span></span>" &
                "<a id=""DataTables_Table_0_next"" class=""paginate_button next"">Próximo</a></div><script>" &
                "var tb=document.querySelector('#DataTables_Table_0 tbody'),todas=Array.prototype.slice.call(tb.rows),tam=10;" &
                "function pagina(n){var tot=todas.length,pags=Math.max(1,Math.ceil(tot/tam));n=Math.min(Math.max(1,n),pags);tb.innerHTML='';" &
                "todas.slice((n-1)*tam,n*tam).forEach(function(l){tb.appendChild(l);});" &
                "if(!tot)tb.innerHTML='<tr><td class=""dataTables_empty"" colspan=""7"">Nenhum registro encontrado</td></tr>';" &
                "document.getElementById('DataTables_Table_0_info').textContent='Mostrando '+(tot?(n-1)*tam+1:0)+' até '+Math.min(n*tam,tot)+' de '+tot+' registros';" &
                "var s='';for(var i=1;i<=pags;i++)s+='<a class=""paginate_button'+(i==n?' current':'')+'"" onclick=""pagina('+i+')"">'+i+'</a>';" &
                "document.querySelector('#DataTables_Table_0_paginate span').innerHTML=s;" &
                "var ant=document.getElementById('DataTables_Table_0_previous'),prox=document.getElementById('DataTables_Table_0_next');" &
                "ant.className='paginate_button previous'+(n<=1?' disabled':'');prox.className='paginate_button next'+(n>=pags?' disabled':'');" &
                "ant.onclick=function(){pagina(n-1);};prox.onclick=function(){pagina(n+1);};}pagina(1);</script>"
        End If
        Return Pagina("Consulta de pedidos", "<form method=""post"" action=""/portal/download/Pedido/Consulta"">" &
            "<select id=""TipoConsulta"" name=""TipoConsulta""><option value="""">Selecione</option><option value=""2"">Por data da solicitação</option>" &
            "<option value=""3"">Por situação da solicitação</option></select> <input id=""DataConsulta"" name=""DataConsulta"" placeholder=""dd/mm/aaaa""> " &
            "<select id=""Situacao"" name=""Situacao""><option value="""">Selecione</option><option value=""2"">Disponível para baixar</option></select> " &
            "<input type=""submit"" value=""Consultar""></form>" & tabela)
    End Function

    Private Shared Function LinhaPedido(p As Pedido) As String
        Return $"<tr><td>{p.Numero}</td><td>{Formatar(p.Cnpj)}</td><td>Eventos da folha (XML)</td><td>Data Inicial: {Dia(p.Inicio)}<br>Data Final: {Dia(p.Fim)}</td>" &
            $"<td>Disponível para baixar</td><td>{Dia(p.Data)} {p.Data:HH:mm:ss}</td><td><a class=""icone-baixar"" title=""Baixar"" " &
            $"href=""/portal/Download/Pedido/Download?idPedido={p.Numero}"">Baixar</a></td></tr>"
    End Function

    ' Um S-1200 (remuneração) por mês do período pedido, com os valores que o totalizador também mostra.
    Private Function Download(id As String) As Resposta
        Dim p = Meus().FirstOrDefault(Function(x) x.Numero.ToString() = id)
        If p Is Nothing Then Return Resposta.NaoEncontrado()
        Using ms As New MemoryStream()
            Using zip As New ZipArchive(ms, ZipArchiveMode.Create, True)
                Dim m = p.Inicio.AddDays(1 - p.Inicio.Day)
                Do While m <= p.Fim
                    Using w As New StreamWriter(zip.CreateEntry($"S-1200_{m:yyyyMM}_{p.Numero}.xml", CompressionLevel.NoCompression).Open(), New UTF8Encoding(False))
                        ' Each S-1200 here carries only the employer, the period and one
                        ' remuneration total. A real S-1200 also identifies the worker
                        ' (ideTrabalhador) and itemizes the pay inside dmDev, so these files do
                        ' not match the real event layout.
                        w.Write($"<?xml version=""1.0"" encoding=""UTF-8""?><eSocial xmlns=""http://www.esocial.gov.br/schema/evt/evtRemun/v_S_01_02_00"">" &
                            $"<evtRemun Id=""ID1{p.Cnpj.Substring(0, 8)}000000{m:yyyyMM}{p.Numero}""><ideEvento><indApuracao>1</indApuracao><perApur>{m:yyyy-MM}</perApur></ideEvento>" &
                            $"<ideEmpregador><tpInsc>1</tpInsc><nrInsc>{p.Cnpj.Substring(0, 8)}</nrInsc></ideEmpregador>" &
                            $"<dmDev><vrRemun>{Base(p.Cnpj, m.Year, m.Month).ToString("0.00", CultureInfo.InvariantCulture)}</vrRemun></dmDev></evtRemun></eSocial>")
                    End Using
                    m = m.AddMonths(1)
                Loop
            End Using
            Return Resposta.Arquivo(ms.ToArray(), "application/zip", $"{p.Numero}.zip")
        End Using
    End Function

    ' "MM/AAAA" é um mês; "AAAA" o 13º salário do ano. Só folhas fechadas têm totalizador.
    Private Function Totalizador(periodo As String) As Resposta
        Dim corpo = "<form method=""get""><label for=""PeriodoApuracao"">Período de Apuração</label> <input id=""PeriodoApuracao"" name=""PeriodoApuracao"" " &
            $"placeholder=""MM/AAAA ou AAAA"" value=""{WebUtility.HtmlEncode(periodo)}""> <button type=""submit"">Pesquisar</button></form>"
        Dim d As Date, mes = 13
        If Date.TryParseExact(periodo, "MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then mes = d.Month
        Dim temResumo = If(mes = 13, Date.TryParseExact(periodo, "yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso
                         Competencias().Contains(New Date(d.Year, 12, 1)) AndAlso Fechada(New Date(d.Year, 12, 1)),
                         Competencias().Contains(d) AndAlso Fechada(d))
        If periodo = "" Then Return Pagina("Contribuição Previdenciária", corpo)
        If Not temResumo Then Return Pagina("Contribuição Previdenciária", corpo & "<p class=""alert alert-warning"">Não há totalizador para o período informado.</p>")
        ' The totals are derived, not summed from events. The base is a hash of the CNPJ and
        ' period, from 20 000,00 to 99 999,99. The insured contribution is a flat 9% of it and
        ' salário-família a flat 1%, for example base 50 000,00 gives 4 500,00 and 500,00. The
        ' real totalizer adds up the transmitted events.
        Dim b = Base(_perfil, d.Year, mes), seg = Math.Round(b * 0.09D, 2), fam = Math.Round(b * 0.01D, 2)
        Return Pagina("Contribuição Previdenciária", corpo & "<h2>Resumo da Folha de Pagamento</h2>" &
            $"<p>Razão Social: <span id=""RazaoSocial"">{If(_perfil = _cnpjs.FirstOrDefault() AndAlso _nome <> "", WebUtility.HtmlEncode(_nome), $"Empresa {Formatar(_perfil)}")}</span> — Período: {WebUtility.HtmlEncode(periodo)}</p>" &
            "<table><thead><tr><th>Bases de Cálculo</th><th>Valor</th></tr></thead><tbody>" &
            Linha("Remuneração dos segurados empregados", b) & Linha("Base de cálculo da contribuição previdenciária", b) & "</tbody></table>" &
            "<table><thead><tr><th>Contribuições do Segurado</th><th>Calculado</th><th>Descontado</th></tr></thead><tbody>" &
            Linha("Contribuição descontada dos segurados", seg, seg) & "</tbody></table>" &
            "<table><thead><tr><th>Deduções</th><th>Valor</th></tr></thead><tbody>" & Linha("Salário-família", fam) & "</tbody></table>")
    End Function

    Private Shared Function Linha(rotulo As String, ParamArray valores As Decimal()) As String
        Return $"<tr><td>{rotulo}</td>" & String.Concat(valores.Select(Function(x) $"<td>{x.ToString("N2", PtBr)}</td>")) & "</tr>"
    End Function

    ' Remuneração do mês (13 = 13º salário), tirada do CNPJ e da competência.
    Private Shared Function Base(cnpj As String, ano As Integer, mes As Integer) As Decimal
        Dim h = 17L
        For Each ch In $"{cnpj}{ano}{mes}"
            h = ((h Xor AscW(ch)) * 16777619) Mod 2147483647
        Next
        Return 20000D + h Mod 80000 + (h Mod 100) / 100D
    End Function

    Private Function Competencias() As List(Of Date)
        Dim lista As New List(Of Date), atual = Date.Today.AddDays(1 - Date.Today.Day)
        Dim m = _inicio
        Do While m <= atual
            lista.Add(m)
            m = m.AddMonths(1)
        Loop
        Return lista
    End Function

    Private Shared Function Fechada(competencia As Date) As Boolean
        Return competencia < Date.Today.AddDays(1 - Date.Today.Day)
    End Function

    Private Function Meus() As IEnumerable(Of Pedido)
        Return _pedidos.Where(Function(p) p.Cnpj = _perfil)
    End Function

    Private Shared Function Data(texto As String, ByRef d As Date) As Boolean
        Return Date.TryParseExact(texto.Trim(), "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

    Private Shared Function Dia(d As Date) As String
        Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Digitos(s As String) As String
        Return New String(If(s, "").Where(AddressOf Char.IsDigit).ToArray())
    End Function

    Private Shared Function Formatar(cnpj As String) As String
        Dim d = Digitos(cnpj)
        Return If(d.Length = 14, $"{d.Substring(0, 2)}.{d.Substring(2, 3)}.{d.Substring(5, 3)}/{d.Substring(8, 4)}-{d.Substring(12)}", d)
    End Function

End Class
