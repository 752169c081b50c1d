' Stand-in for the FAP portal (fap-mps.dataprev.gov.br): the consultation page — year combo, CNPJ root,
' establishments combo filled (after a server round trip) once the 8-digit root is typed, Consultar, and the
' result card #grid-fap or the "inexistente" message. The FAP of each root, year and establishment comes from
' a data file (--fap-dados, lines "cnpj;ano;responsavel;fap;cat;b91;b92;b93;b94", a line with only "cnpj;ano"
' being an establishment without FAP in that year) or is generated from the company CNPJ (--cnpj).
Imports System.Globalization

Public Class PortalFap

    Public Const Host As String = "fap-mps.dataprev.gov.br"

    Public Class Fap
        Public Cnpj As String = ""          ' 14 dígitos
        Public Ano As String = ""
        Public Existe As Boolean
        Public Responsavel As String = ""
        Public Valor As Decimal
        Public Cat, B91, B92, B93, B94 As Integer
    End Class

    Public ReadOnly Dados As New List(Of Fap)
    ''' <summary>Tempo de resposta das consultas do portal (o real leva algum tempo a responder).</summary>
    Public AtrasoMs As Integer = 400

    Public Shared Function Registrar(srv As Servidor, op As Dictionary(Of String, String)) As PortalFap
        Dim p As New PortalFap()
        If op.ContainsKey("fap-dados") Then
            For Each l In File.ReadAllLines(op("fap-dados")).Where(Function(x) x.Trim() <> "")
                Dim c = l.Split(";"c)
                Dim f As New Fap With {.Cnpj = Digitos(c(0)), .Ano = c(1).Trim(), .Existe = c.Length > 3 AndAlso c(3).Trim() <> ""}
                If f.Existe Then
                    f.Responsavel = c(2).Trim()
                    f.Valor = Decimal.Parse(c(3).Replace(",", "."), CultureInfo.InvariantCulture)
                    f.Cat = CInt(c(4)) : f.B91 = CInt(c(5)) : f.B92 = CInt(c(6)) : f.B93 = CInt(c(7)) : f.B94 = CInt(c(8))
                End If
                p.Dados.Add(f)
            Next
        ElseIf op.ContainsKey("cnpj") Then
            p.Gerar(Digitos(op("cnpj")))
        End If
        srv.Registrar(Host, AddressOf p.Atender)
        Return p
    End Function

    ''' <summary>De 1 a 3 estabelecimentos (mais o do CNPJ dado), três vigências até o ano corrente; valores e
    ''' ausências derivados do CNPJ, sempre os mesmos para o mesmo CNPJ.</summary>
    Private Sub Gerar(cnpj As String)
        Dim raiz = cnpj.PadRight(8, "0"c).Substring(0, 8)
        Dim ordens As New List(Of String)
        For i = 1 To 1 + CInt(Hash(raiz) Mod 3UL)
            ordens.Add(i.ToString("0000"))
        Next
        If cnpj.Length = 14 AndAlso Not ordens.Contains(cnpj.Substring(8, 4)) Then ordens.Add(cnpj.Substring(8, 4))
        For ano = Date.Today.Year To Date.Today.Year - 2 Step -1
            For Each o In ordens
                Dim c = ComDv(raiz & o), h = Hash(c & "|" & ano)
                ' Generated FAP values fall between 0,5000 and 1,9999, so the 2,0000 ceiling that
                ' the real factor can reach never appears in this stub.
                Dados.Add(New Fap With {.Cnpj = c, .Ano = ano.ToString(), .Existe = h Mod 5UL <> 0UL,
                    .Responsavel = "EMPRESA " & raiz & If(o = "0001", " - MATRIZ", " - FILIAL " & o),
                    .Valor = 0.5D + CDec(h Mod 15000UL) / 10000D, .Cat = CInt(h Mod 13UL), .B91 = CInt((h >> 8) Mod 9UL),
                    .B92 = CInt((h >> 16) Mod 2UL), .B93 = CInt((h >> 20) Mod 2UL), .B94 = CInt((h >> 24) Mod 4UL)})
            Next
        Next
    End Sub

    Private Function Atender(req As Requisicao) As Resposta
        Select Case req.Caminho
            Case "/"
                Return Resposta.Html(Pagina())
            Case "/api/estabelecimentos"
                Threading.Thread.Sleep(AtrasoMs)
                Dim raiz = Digitos(req.Valor("raiz"))
                Dim lista = Dados.Where(Function(d) raiz.Length = 8 AndAlso d.Cnpj.StartsWith(raiz)).
                    Select(Function(d) d.Cnpj).Distinct().OrderBy(Function(c) c)
                Return Json("{""estabelecimentos"":[" & String.Join(",", lista.Select(Function(c) """" & Formatar(c) & """")) & "]}")
            Case "/api/fap"
                Threading.Thread.Sleep(AtrasoMs)
                Dim cnpj = Digitos(req.Valor("cnpj")), ano = req.Valor("ano")
                Dim f = Dados.FirstOrDefault(Function(d) d.Existe AndAlso d.Cnpj = cnpj AndAlso d.Ano = ano)
                If f Is Nothing Then
                    Return Json($"{{""mensagem"":""Estabelecimento {Formatar(cnpj)} inexistente ou não constante na vigência {Texto(ano)}.""}}")
                End If
                Return Json($"{{""cnpj"":""{Formatar(f.Cnpj)}"",""ano"":""{f.Ano}"",""responsavel"":""{Texto(f.Responsavel)}"",""fap"":""{f.Valor.ToString("0.0000", CultureInfo.InvariantCulture).Replace(".", ",")}""," &
                            $"""cat"":{f.Cat},""b91"":{f.B91},""b92"":{f.B92},""b93"":{f.B93},""b94"":{f.B94}}}")
        End Select
        Return Resposta.NaoEncontrado()
    End Function

    Private Function Pagina() As String
        Dim anos = Dados.Select(Function(d) d.Ano).Distinct().OrderByDescending(Function(a) a)
        Dim itens = String.Join("", anos.Select(Function(a, i) $"<div class=""br-item"" tabindex=""-1""><div class=""br-radio""><input type=""radio"" id=""anoVigencia-{i}"" name=""anoVigencia-op"" value=""{a}""><label for=""anoVigencia-{i}"">{a}</label></div></div>"))
        Return "<!DOCTYPE html><html lang=""pt-BR""><head><meta charset=""utf-8""><title>FAP - Fator Acidentário de Prevenção</title><style>" &
            "body{font-family:sans-serif;margin:0}header{background:#1351b4;color:#fff;padding:12px 24px;font-size:20px}main{padding:24px;max-width:900px}" &
            ".campo{width:420px;margin-bottom:16px}.br-input label{display:block;font-weight:600}.br-input input{width:360px;padding:6px}" &
            ".br-list{display:none;border:1px solid #ccc;max-height:220px;overflow:auto}.br-select[aria-expanded=true] .br-list{display:block}" &
            ".br-item{padding:6px 10px;cursor:pointer}.br-item.highlighted,.br-item:hover{background:#dbe8fb}.br-item[hidden]{display:none}" &
            ".br-message{padding:10px;background:#fde0db;border-left:4px solid #e52207;margin:12px 0}.br-card{border:1px solid #ccc;padding:16px;margin-top:16px}" &
            ".MuiGrid-container{display:flex;flex-wrap:wrap}.MuiGrid-grid-xs-12{width:100%}.MuiGrid-grid-sm-4{width:33%;padding:8px;box-sizing:border-box}" &
            ".text-up-04{font-size:28px}.text-up-03{font-size:22px;display:block}</style></head><body>" &
            "<header>FAP — Fator Acidentário de Prevenção</header><main><form id=""form-fap"">" &
            "<div class=""br-select campo"" id=""select-anoVigencia"" aria-expanded=""false""><div class=""br-input""><label for=""anoVigencia"">Ano de vigência</label>" &
            "<input id=""anoVigencia"" type=""text"" placeholder=""Selecione o ano"" autocomplete=""off""><button class=""br-button circle"" type=""button"" aria-label=""Exibir lista"">&#9662;</button></div>" &
            $"<div class=""br-list"" tabindex=""0"">{itens}</div></div>" &
            "<div class=""br-input campo""><label for=""cnpjRaiz"">CNPJ raiz</label><input id=""cnpjRaiz"" type=""text"" placeholder=""00.000.000"" autocomplete=""off""></div>" &
            "<div class=""br-select campo"" id=""select-estabelecimentos"" aria-expanded=""false""><div class=""br-input""><label for=""estabelecimentos"">Estabelecimento</label>" &
            "<input id=""estabelecimentos"" type=""text"" placeholder=""Informe o CNPJ raiz"" autocomplete=""off""><button class=""br-button circle"" type=""button"" aria-label=""Exibir lista"">&#9662;</button></div>" &
            "<div class=""br-list"" tabindex=""0""></div></div>" &
            "<button class=""br-button primary"" type=""submit"">Consultar</button></form><div id=""mensagens""></div><div id=""resultado""></div></main>" &
            "<script>" & Script & "</script></body></html>"
    End Function

    ' Comportamento do select do padrão gov.br (filtro ao digitar, desfeito ao escolher; setas/Enter/Esc, clique no
    ' item; como num componente React, um evento 'input' sem mudança de valor não muda nada) e do formulário:
    ' a consulta limpa a mensagem anterior ao enviar; o card anterior fica até chegar a resposta seguinte.
    Private Const Script As String = "
function $(id){return document.getElementById(id);}
function esc(s){return String(s).replace(/&/g,'&amp;').replace(/</g,'&lt;');}
function get(url,fn){var x=new XMLHttpRequest();x.open('GET',url);x.onload=function(){fn(JSON.parse(x.responseText));};x.send();}
function combo(contId,inputId){
 var cont=$(contId),inp=$(inputId),lista=cont.querySelector('.br-list'),btn=cont.querySelector('.br-input button'),marcado=-1,ultimo='';
 var c={valor:''};
 function vis(){return [].filter.call(lista.querySelectorAll('.br-item'),function(i){return !i.hidden;});}
 function marcar(i){vis().forEach(function(x,k){x.classList.toggle('highlighted',k===i);});marcado=i;}
 c.abrir=function(a){cont.setAttribute('aria-expanded',a?'true':'false');if(!a)marcar(-1);};
 c.preencher=function(textos){lista.innerHTML='';textos.forEach(function(t,k){var it=document.createElement('div');it.className='br-item';it.tabIndex=-1;
  it.innerHTML='<div class=""br-radio""><input type=""radio"" id=""'+inputId+'-'+k+'"" name=""'+inputId+'-op"" value=""'+esc(t)+'""><label for=""'+inputId+'-'+k+'"">'+esc(t)+'</label></div>';lista.appendChild(it);});
  c.valor='';inp.value=ultimo='';inp.placeholder=textos.length?'Selecione o estabelecimento':'Informe o CNPJ raiz';};
 c.escolher=function(it){var t=it.querySelector('label').textContent;c.valor=t;inp.value=ultimo=t;it.querySelector('input').checked=true;
  [].forEach.call(lista.querySelectorAll('.br-item'),function(i){i.hidden=false;});c.abrir(false);};
 btn.addEventListener('click',function(){c.abrir(cont.getAttribute('aria-expanded')!=='true');});
 inp.addEventListener('click',function(){c.abrir(true);});
 inp.addEventListener('input',function(){if(inp.value===ultimo)return;ultimo=inp.value;c.valor='';var f=inp.value.replace(/\s+/g,'').toLowerCase();
  [].forEach.call(lista.querySelectorAll('.br-item'),function(it){it.hidden=f!==''&&it.textContent.replace(/\s+/g,'').toLowerCase().indexOf(f)<0;});marcar(-1);c.abrir(true);});
 inp.addEventListener('keydown',function(e){var v=vis();
  if(e.key==='ArrowDown'){e.preventDefault();c.abrir(true);marcar(Math.min(marcado+1,v.length-1));}
  else if(e.key==='ArrowUp'){e.preventDefault();marcar(Math.max(marcado-1,0));}
  else if(e.key==='Enter'){e.preventDefault();if(marcado>=0&&v[marcado])c.escolher(v[marcado]);}
  else if(e.key==='Escape'){c.abrir(false);}});
 lista.addEventListener('click',function(e){var it=e.target.closest('.br-item');if(it)c.escolher(it);});
 document.addEventListener('click',function(e){if(!cont.contains(e.target))c.abrir(false);});
 return c;}
var ano=combo('select-anoVigencia','anoVigencia'),estab=combo('select-estabelecimentos','estabelecimentos'),raiz='';
$('cnpjRaiz').addEventListener('input',function(){var d=this.value.replace(/\D/g,'').substr(0,8);
 this.value=d.replace(/^(\d{2})(\d)/,'$1.$2').replace(/^(\d{2})\.(\d{3})(\d)/,'$1.$2.$3');
 if(d===raiz)return;raiz=d;estab.preencher([]);
 if(d.length===8)get('/api/estabelecimentos?raiz='+d,function(r){if(raiz===d)estab.preencher(r.estabelecimentos);});});
function mensagem(t){$('mensagens').innerHTML='<div class=""br-message danger"" role=""alert""><div class=""content""><span class=""message-body"">'+esc(t)+'</span></div></div>';}
function bloco(n,t){return '<div class=""MuiGrid-root MuiGrid-item MuiGrid-grid-xs-12 MuiGrid-grid-sm-4""><span class=""text-up-03 text-weight-bold"">'+n+'</span><span class=""text-base"">'+t+'</span></div>';}
$('form-fap').addEventListener('submit',function(e){e.preventDefault();$('mensagens').innerHTML='';
 if(!ano.valor||!estab.valor){mensagem('Informe o ano de vigência, o CNPJ raiz e o estabelecimento.');return;}
 get('/api/fap?ano='+ano.valor+'&cnpj='+estab.valor.replace(/\D/g,''),function(r){if(r.mensagem){mensagem(r.mensagem);return;}
  $('resultado').innerHTML='<div id=""grid-fap"" class=""MuiGrid-root MuiGrid-container br-card""><div class=""MuiGrid-root MuiGrid-item MuiGrid-grid-xs-12"">'+
  '<span class=""text-up-01 text-weight-semi-bold"">'+esc(r.responsavel)+'</span><p>CNPJ: <span class=""label"">'+r.cnpj+'</span></p><p>Vigência '+r.ano+'</p>'+
  '<span class=""text-base"">FAP </span><span class=""text-up-04 text-weight-bold"">'+r.fap+'</span></div>'+
  bloco(r.cat,'Comunicação de Acidente de Trabalho (CAT)')+bloco(r.b91,'Auxílio por incapacidade temporária acidentário (B91)')+
  bloco(r.b92,'Aposentadoria por incapacidade permanente acidentária (B92)')+bloco(r.b93,'Pensão por morte acidentária (B93)')+bloco(r.b94,'Auxílio-acidente (B94)')+'</div>';});});
"

    Private Shared Function Json(texto As String) As Resposta
        Return New Resposta With {.Tipo = "application/json; charset=utf-8", .Corpo = Encoding.UTF8.GetBytes(texto)}
    End Function

    Private Shared Function Texto(s As String) As String
        Return s.Replace("\", "\\").Replace("""", "\""")
    End Function

    Private Shared Function Digitos(s As String) As String
        Return New String(If(s, "").Where(AddressOf Char.IsDigit).ToArray())
    End Function

    Public Shared Function Formatar(c As String) As String
        Return If(c.Length = 14, $"{c.Substring(0, 2)}.{c.Substring(2, 3)}.{c.Substring(5, 3)}/{c.Substring(8, 4)}-{c.Substring(12, 2)}", c)
    End Function

    ''' <summary>Acrescenta os dois dígitos verificadores aos 12 primeiros.</summary>
    Private Shared Function ComDv(c12 As String) As String
        Dim c = c12
        For Each pesos In {"543298765432", "6543298765432"}
            Dim s = Enumerable.Range(0, pesos.Length).Sum(Function(i) (AscW(c(i)) - 48) * (AscW(pesos(i)) - 48))
            c &= If(s Mod 11 < 2, 0, 11 - s Mod 11).ToString()
        Next
        Return c
    End Function

    Private Shared Function Hash(s As String) As ULong
        Dim h As ULong = 2166136261UL
        For Each ch In s
            h = ((h Xor CULng(AscW(ch))) * 16777619UL) And &HFFFFFFFFUL
        Next
        Return h
    End Function

End Class
