Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Support.UI

Partial Public Class RpaEngine

#Region "Campos e Configuração"

    Private _AtualizarJaMapeados As Boolean
    ''' <summary>
    ''' Quando True, refaz a etapa de mapeamento da SITUAÇÃO DA FOLHA ao invés de
    ''' pular as competências já mapeadas.
    ''' </summary>
    Public Property AtualizarJaMapeados As Boolean
        Get
            Return _AtualizarJaMapeados
        End Get
        Set(ByVal value As Boolean)
            _AtualizarJaMapeados = value
        End Set
    End Property

#End Region

#Region "Helpers do e-Social - Janela e Perfil"

    ''' <summary>
    ''' Every attempt walks all window handles, and the first one whose URL contains the domain wins
    ''' and stays selected. After 15 failed rounds, about 15 s, the driver is left on the last
    ''' handle tried and the exception is thrown.
    ''' </summary>
    Private Sub GarantirJanelaEsocial(driver As IWebDriver)
        ' CHROMEDRIVER: se não estiver na janela do e-Social, troca para ela.
        ' Faz até 15 tentativas (15 segundos) aguardando a janela abrir.
        Dim tentativas As Integer = 0
        Dim ok As Boolean = False
        Do While Not ok AndAlso tentativas < 15
            tentativas += 1
            For Each h As String In driver.WindowHandles
                driver.SwitchTo().Window(h)
                If driver.Url.Contains("esocial.gov.br") Then
                    ok = True
                    Exit For
                End If
            Next
            If Not ok Then Threading.Thread.Sleep(1000)
        Loop

        If Not ok Then
            Throw New Exception("Janela do e-Social nao encontrada. Faca login primeiro.")
        End If

        ' Unhiding div.informacoes is best effort; a missing element or script error does not stop
        ' the flow.
        Try
            DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                "var d=document.querySelector('div.informacoes');" &
                "if(d && d.style && d.style.display==='none'){ " &
                " d.style.display='';" &
                "}")
        Catch
        End Try

    End Sub

    Private Sub PreencherPerfilCNPJ(driver As IWebDriver)
        ' Troca de Perfil/Modulo (SelecaoModulo.aspx):
        '   1. Seleciona Procurador PJ no dropdown #perfilAcesso
        '   2. Preenche o CNPJ em #procuradorCnpj
        '   3. Clica em "Verificar Procuracao" (#btn-verificar-procuracao-cnpj)
        ' A visibilidade do CNPJ eh controlada por JS no proprio onchange.
        ' Com WebElementWait valendo ate T_LONGO, nao da mais pra ficar "nao
        ' visivel indefinido" — o elemento eh aguardado ate alcancar, com timeout.
        Try
            ' The profile must be selected first, because its onchange is what makes
            ' #procuradorCnpj visible.
            Dim selPerfil As New SelectElement(
                AteElemento(driver, T_LONGO,
                    Function(d) EncontrarElemento(d, By.Id("perfilAcesso"))))
            selPerfil.SelectByValue("PROCURADOR_PJ")

            ' aguarda o CNPJ ficar visivel via mecanismo explicito
            Dim inputCnpj As IWebElement =
                AteElemento(driver, T_LONGO,
                    Function(d) ElementoClicavel(d, By.Id("procuradorCnpj")))
            RolarAteElemento(driver, inputCnpj)
            ' valor estável via JS (sem ordem errada), exatamente como o legado
            PreencherCampoRapido(driver, inputCnpj, _cnpj)

            ' The verify button gets the shorter T_CURTO wait (5 s) instead of T_LONGO.
            AteElemento(driver, T_CURTO,
                Function(d) ElementoClicavel(d, By.Id("btn-verificar-procuracao-cnpj"))).Click()
        Catch te As WebDriverTimeoutException
            ' Passed on, so a caller does not go on as if profile and CNPJ were set and verified.
            Throw
        End Try
    End Sub

#End Region

#Region "Helpers de Interação"

    Private Sub ClicarBotaoComWait(driver As IWebDriver, locator As By, tSeg As Integer)
        Dim btn As IWebElement = AteElemento(driver, tSeg,
            Function(d) ElementoClicavel(d, locator))
        RolarAteElemento(driver, btn)
        ClicarComFallback(driver, btn)
    End Sub

    ''' <summary>
    ''' Only click-intercepted or not-interactable errors trigger the fallback chain. Any other
    ''' exception, such as a stale element, propagates. The JS click runs if Actions throws anything
    ''' at all.
    ''' </summary>
    Private Sub ClicarComFallback(driver As IWebDriver, elemento As IWebElement)
        ' Espelho de ClicarBotao($WebElement) do legado.
        ' Tenta clique nativo. Se não funcionar (overlay, click intercept),
        ' usa Actions como fallback. Último recurso: JS.
        Try
            elemento.Click()
        Catch ex As Exception When TypeOf ex Is ElementClickInterceptedException OrElse
                                   TypeOf ex Is ElementNotInteractableException OrElse
                                   (TypeOf ex Is WebDriverException AndAlso
                                    ex.Message.IndexOf("not interactable", StringComparison.OrdinalIgnoreCase) >= 0)
            Try
                Dim acoes As New OpenQA.Selenium.Interactions.Actions(driver)
                acoes.MoveToElement(elemento).
                      Pause(TimeSpan.FromMilliseconds(150)).
                      Click().Perform()
            Catch
                DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                    "arguments[0].click();", elemento)
            End Try
        End Try
    End Sub

    Private Sub RolarAteElemento(driver As IWebDriver, elemento As IWebElement)
        ' scrollIntoView{behavior:'smooth', block:'center'} garante visibilidade
        DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
            "arguments[0].scrollIntoView({behavior:'smooth',block:'center'});", elemento)
        ' Smooth scrolling is asynchronous; the pause lets the element settle before a click.
        Threading.Thread.Sleep(200)
    End Sub

    ''' <summary>
    ''' Setting value by JS fires no key events; only the bubbling input/change events reach page
    ''' listeners, including delegated ones on ancestors.
    ''' </summary>
    Private Sub PreencherCampoRapido(driver As IWebDriver, campo As IWebElement, valor As String)
        ' Preenche campo via JS e joga cursor pro fim.
        ' Espelho de PreencherCampoRapido($Campo, $Valor) do legado.
        DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
            "arguments[0].value=arguments[1];" &
            "arguments[0].dispatchEvent(new Event('input',{bubbles:true}));" &
            "arguments[0].dispatchEvent(new Event('change',{bubbles:true}));",
            campo, valor)
        ' garante foco e cursor no fim (replicando o SendKeys de forma compatível)
        campo.SendKeys("")
        ' SendKeys("") focuses the field without changing the value, then End moves the caret to
        ' the end.
        campo.SendKeys(OpenQA.Selenium.Keys.End)
        Threading.Thread.Sleep(150)
    End Sub

    ''' <summary>
    ''' A 14-digit CNPJ takes about 100 + 14 × 40 = 660 ms of sleeps.
    ''' </summary>
    Private Sub LimparEDigitar(driver As IWebDriver, campo As IWebElement, valor As String)
        ' Limpa e digita caractere por caractere com delay.
        ' Espelho de LimparEDigitar($Campo,$Valor) do legado (com Sleep 40ms por char).
        DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
            "arguments[0].value='';", campo)
        campo.Clear()
        Threading.Thread.Sleep(100)

        For Each c As Char In valor
            campo.SendKeys(c.ToString())
            Threading.Thread.Sleep(40)
        Next
    End Sub

#End Region

#Region "Helpers de AJAX e Loading"

    Private Sub AguardarPaginaCarregar(driver As IWebDriver, tSeg As Integer)
        AteBooleanoOuIgnora(driver, tSeg,
            Function(d) DirectCast(d, IJavaScriptExecutor).
                ExecuteScript("return document.readyState").ToString() = "complete")
    End Sub

    ''' <summary>
    ''' Idle means readyState is "complete" and jQuery.active is 0. Pages without jQuery report 0,
    ''' and a failed read of jQuery.active also counts as idle.
    ''' </summary>
    Private Sub AguardarJQueryIdle(driver As IWebDriver, tSeg As Integer)
        AteBooleanoOuIgnora(driver, tSeg,
            Function(d)
                Dim js = DirectCast(d, IJavaScriptExecutor)
                If js.ExecuteScript("return document.readyState").ToString() <> "complete" Then Return False
                Try
                    Return CInt(js.ExecuteScript("return (typeof jQuery!=='undefined') ? jQuery.active : 0")) = 0
                Catch
                    Return True
                End Try
            End Function)
    End Sub

    ''' <summary>
    ''' Each selector gets up to 1 s and then up to tSeg, and only the first match's visibility is
    ''' checked. With tSeg = 10 this can reach 7 × 11 = 77 s before the jQuery wait.
    ''' </summary>
    Private Sub AguardarLoadingDesaparecer(driver As IWebDriver, tSeg As Integer)
        ' Espera o spinner de "loading" desaparecer (algumas paginas usam).
        ' Espelho de AguardarLoadingDesaparecer($tSeg) do legado (TimeOut=0 curto).
        Dim seletoresComuns() As String = {
            ".loading", ".spinner", "#loading", "[class*='loading']",
            "[class*='spinner']", ".blockUI", ".overlay-loading"
        }
        For Each s In seletoresComuns
            AteBooleanoOuIgnora(driver, 1,
                Function(d)
                    ' FindElements returns an empty collection instead of throwing, so an absent
                    ' spinner counts as gone.
                    Dim loadings = d.FindElements(By.CssSelector(s))
                    Return loadings.Count = 0 OrElse
                           (loadings(0).Displayed = False)
                End Function)
            AteBooleanoOuIgnora(driver, tSeg,
                Function(d)
                    Dim loadings = d.FindElements(By.CssSelector(s))
                    Return loadings.Count = 0 OrElse
                           (loadings(0).Displayed = False)
                End Function)
        Next
        AguardarJQueryIdle(driver, tSeg)
    End Sub

    ''' <summary>
    ''' Uses the same selector as MesesDisponiveis; keep the two in step.
    ''' </summary>
    Private Sub AguardarMesesCarregarem(driver As IWebDriver, tSeg As Integer)
        AteBooleanoOuIgnora(driver, tSeg,
            Function(d) d.FindElements(By.CssSelector("div.containerMeses div.mes a.data-mes")).Count > 0)
    End Sub

    ''' <summary>
    ''' Checks once without waiting; any error counts as no months.
    ''' </summary>
    Private Function MesesDisponiveis(driver As IWebDriver) As Boolean
        Try
            Return driver.FindElements(By.CssSelector("div.containerMeses div.mes a.data-mes")).Count > 0
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Helpers de XHR (JSON)"

    ''' <summary>
    ''' Scans resource timings newest first and cuts the URL just before the method name. For
    ''' example ".../Folha/ObterMeses?ano=2023" gives ".../Folha/". With no such entry it returns
    ''' the current page's directory. On error it returns "", which both XHR readers treat as "no
    ''' URL" and answer empty.
    ''' </summary>
    Private Function ResolverUrlBaseFolha(driver As IWebDriver) As String
        ' Tenta resolver URL base do servidor de folha de pagamento (contexto).
        ' Espelho de ResolverUrlBaseFolha($driver) do legado.
        Try
            Return Convert.ToString(
                DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                    "var es=performance.getEntriesByType('resource');" &
                    "for(var i=es.length-1;i>=0;i--){var n=es[i].name;" &
                    "  var k=n.indexOf('ObterMeses');" &
                    "  if(k<0) k=n.indexOf('ObterSituacaoFolha');" &
                    "  if(k>=0) return n.substring(0,k);}" &
                    "return new URL('.', location.href).href;"))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The request is synchronous and runs inside the page, so it uses the browser session. Status
    ''' 0 means the JS or driver call failed, with the error text as body. Callers split only at the
    ''' first '|' because the body may contain more.
    ''' </summary>
    Private Function ChamarXhrPortal(driver As IWebDriver, url As String) As String
        ' Faz uma chamada XHR no navegador e retorna payload no formato "status|body"
        ' Espelho de ChamarXhrPortal($driver,$url) do legado.
        Try
            Return Convert.ToString(
                DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                    "var u=arguments[0];" &
                    "try{var x=new XMLHttpRequest();" &
                    "x.open('GET',u,false);" &
                    "x.setRequestHeader('X-Requested-With','XMLHttpRequest');" &
                    "x.send(null);" &
                    "return x.status+'|'+x.responseText;}catch(e){return '0|'+e;}", url))
        Catch ex As Exception
            Return "0|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' An empty list means "no month list from XHR", and the logs announce click mode. Months are
    ''' kept as strings, deduplicated, in page order.
    ''' </summary>
    Private Function ObterMesesViaXhr(driver As IWebDriver, urlBase As String, ano As String) As List(Of String)
        ' Tenta descobrir os meses disponíveis via xhr + extração de data-mes no HTML.
        ' Espelho de ObterMesesViaXhr($urlBase,$ano) do legado.
        Dim r As New List(Of String)

        If String.IsNullOrEmpty(urlBase) Then Return r

        Try
            Dim payload = ChamarXhrPortal(driver, urlBase & "ObterMeses?ano=" & ano)
            ' payload é "status|body"
            Dim idx = payload.IndexOf("|"c)
            Dim status = If(idx >= 0, payload.Substring(0, idx), "?")
            Dim body = If(idx >= 0, payload.Substring(idx + 1), "")

            If status <> "200" Then
                Log($"[XHR] ObterMeses {ano}: status {status} — usando modo clique.")
                Return r
            End If

            ' Tentativas de extração em ordem de preferência:
            ' 1) data-mes="N" (atributo canônico, espelho do legado)
            ' 2) data-mes='N' (aspas simples)
            ' 3) números de 1 a 13 isolados entre aspas (último recurso)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(
                body, "data-mes\s*=\s*[""']?(\d{1,2})")
                Dim mes = m.Groups(1).Value
                If Not r.Contains(mes) Then r.Add(mes)
            Next

            If r.Count = 0 Then
                For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(
                    body, "[""'](\d{1,2})[""']")
                    Dim mes As Integer = 0
                    If Integer.TryParse(m.Groups(1).Value, mes) AndAlso mes >= 1 AndAlso mes <= 13 Then
                        Dim s = m.Groups(1).Value
                        If Not r.Contains(s) Then r.Add(s)
                    End If
                Next
            End If

            If r.Count = 0 Then
                ' The sample is capped at 120 characters with line breaks flattened so the log
                ' entry stays on one line.
                Dim amostra = body.Substring(0, Math.Min(120, body.Length)).Replace(vbCr, " ").Replace(vbLf, " ")
                Log($"[XHR] ObterMeses {ano}: resposta sem data-mes " &
                    $"(amostra: '{amostra}') — usando modo clique.")
            End If

        Catch ex As Exception
            Log($"[XHR] ObterMeses {ano}: {ex.Message} — usando modo clique.")
        End Try

        Return r
    End Function

    ''' <summary>
    ''' Returns "" for a missing base URL, a non-200 status, no matching element or any error, so
    ''' the caller sees these cases the same way. Selectors are tried from the most specific
    ''' span.data-situacao to any class containing "situacao".
    ''' </summary>
    Private Function ObterSituacaoViaXhr(driver As IWebDriver, urlBase As String, ano As String, mes As String) As String
        ' Busca a situação da folha via xhr + parse do span[data-situacao].
        ' Espelho de ObterSituacaoViaXhr($urlBase,$ano,$mes) do legado.
        If String.IsNullOrEmpty(urlBase) Then Return ""

        Try
            Dim js = DirectCast(driver, IJavaScriptExecutor)
            Dim url = urlBase & "ObterSituacaoFolha?ano=" & ano & "&mes=" & mes
            Return If(Convert.ToString(
                js.ExecuteScript(
                    "var u=arguments[0];" &
                    "try{var x=new XMLHttpRequest();" &
                    "x.open('GET',u,false);" &
                    "x.setRequestHeader('X-Requested-With','XMLHttpRequest');" &
                    "x.send(null);" &
                    "if(x.status!==200) return '';" &
                    "var d=new DOMParser().parseFromString(x.responseText,'text/html');" &
                    "var s=d.querySelector('span.data-situacao')" &
                    "     ||d.querySelector('.data-situacao')" &
                    "     ||d.querySelector('[class*=situacao]');" &
                    "return s ? s.textContent.trim() : '';}catch(e){return '';}",
                    url)), "").Trim()
        Catch ex As Exception
            Log($"[XHR] ObterSituacaoFolha {mes}/{ano}: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Keys are "ano|mes" built from integers, so Ano "2023" and Mes "07" give "2023|7". TRY_CAST
    ''' turns non-numeric values into NULL and those rows are skipped. The two placeholder
    ''' situations are excluded so those periods are not treated as mapped. On a database error the
    ''' set holds whatever was read before it, possibly nothing.
    ''' </summary>
    Private Function CarregarPeriodosMapeados() As HashSet(Of String)
        ' Carrega ano|mes cujas situações já foram exibidas/mapeadas — espelho do
        ' carregamento do Access em ExecutarAcao no legado (T_Configuracao).
        Dim periodos As New HashSet(Of String)
        Try
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                Using cmd As New SqlCommand(
                    "SELECT TRY_CAST(Ano AS INT) AS A, TRY_CAST(Mes AS INT) AS M
               FROM ESOCIAL_FolhaSituacao
              WHERE CNPJ=@CNPJ
                AND Situacao IS NOT NULL
                AND LTRIM(RTRIM(Situacao)) <> ''
                AND Situacao NOT IN ('Situacao nao encontrada','Falha apos retries')",
                    cn)
                    ' AddWithValue infers the parameter type from the .NET string.
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    Using rdr As SqlDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            If Not IsDBNull(rdr("A")) AndAlso Not IsDBNull(rdr("M")) Then
                                periodos.Add($"{Convert.ToInt32(rdr("A"))}|{Convert.ToInt32(rdr("M"))}")
                            End If
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Log($"[BD] CarregarPeriodosMapeados: {ex.Message}")
        End Try
        Return periodos
    End Function

#End Region

#Region "Helpers de Navegação/Solicitação"

    ''' <summary>
    ''' The menu is clicked through Actions (move, then click) rather than a direct click.
    ''' urlSolicitacao is an output parameter.
    ''' </summary>
    Private Sub AbrirTelaSolicitacao(driver As IWebDriver, ByRef urlSolicitacao As String)
        ' Abre o menu Download (#menuDownload) e clica em Listagem/Solicitação.
        ' Espelho de AbrirTelaSolicitacao do legado: clique no menuDownload e no link
        ' "/portal/download/Pedido/Solicitacao". A URL efetiva
        ' é memorizada para reabri-la via HTTP direto (sem re-clicar o menu).
        Dim btnMenu As IWebElement =
            AteElemento(driver, T_LONGO,
                Function(d) ElementoClicavel(d, By.Id("menuDownload")))
        RolarAteElemento(driver, btnMenu)
        Call New OpenQA.Selenium.Interactions.Actions(driver).
            MoveToElement(btnMenu).Click().Perform()

        ' Matches the exact href attribute text; an absolute or differently written href would not
        ' match.
        AteElemento(driver, T_LONGO,
            Function(d) ElementoClicavel(d, By.CssSelector("a[href='/portal/download/Pedido/Solicitacao']"))).Click()
        AguardarPaginaCarregar(driver, T_LONGO)
        AguardarJQueryIdle(driver, T_LONGO)
        ' Read after the load and jQuery waits, so it is the URL the page settled on.
        urlSolicitacao = driver.Url
        Log($"[NAV] Tela de solicitacao memorizada: {urlSolicitacao}")
    End Sub

    ''' <summary>
    ''' Returns "KIND|detail", where KIND is OK, TOKEN (HTTP 400/403, or the reply mentions
    ''' antiforgery/verificationtoken), FORM (no #TipoPedido or no enclosing form) or ERR. Disabled
    ''' attributes are removed before FormData is built because FormData skips disabled fields.
    ''' FormData(f) also carries every other named input of the form, hidden ones included. Any
    ''' reply whose text says "sucesso", but not after "não" or "sem" in the same sentence, counts
    ''' as OK, and ERR details are cut to 180 characters.
    ''' </summary>
    Private Function SolicitarViaPost(driver As IWebDriver, dataInicio As String, dataFim As String) As String
        ' submete a solicitacao via POST assincrono no proprio form do portal
        ' (set TipoPedido=1 + datas e POST) e le a confirmacao.
        Try
            Dim payload As String = Convert.ToString(
                DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                    "var dtIni=arguments[0], dtFim=arguments[1];" &
                    "try{" &
                    "  var tp=document.getElementById('TipoPedido');" &
                    "  var f=tp? tp.form : null;" &
                    "  if(!tp||!f) return 'FORM|tela de solicitacao nao carregada';" &
                    "  function seta(el,v){ if(!el) return;" &
                    "    el.removeAttribute('disabled'); el.removeAttribute('readonly');" &
                    "    el.value=v;" &
                    "    el.dispatchEvent(new Event('input',{bubbles:true}));" &
                    "    el.dispatchEvent(new Event('change',{bubbles:true})); }" &
                    "  seta(tp,'1');" &
                    "  seta(document.getElementById('DataInicial'),dtIni);" &
                    "  seta(document.getElementById('DataFinal'),dtFim);" &
                    "  var fd=new FormData(f);" &
                    "  fd.set('TipoPedido','1');" &
                    "  fd.set('DataInicial',dtIni);" &
                    "  fd.set('DataFinal',dtFim);" &
                    "  var body=new URLSearchParams();" &
                    "  fd.forEach(function(v,k){ body.append(k,''+v); });" &
                    "  var x=new XMLHttpRequest();" &
                    "  x.open('POST', f.action || location.href, false);" &
                    "  x.setRequestHeader('Content-Type'," &
                    "      'application/x-www-form-urlencoded; charset=UTF-8');" &
                    "  x.send(body.toString());" &
                    "  if(x.status===400||x.status===403)" &
                    "      return 'TOKEN|status '+x.status;" &
                    "  if(x.status!==200) return 'ERR|status http '+x.status;" &
                    "  var d=new DOMParser().parseFromString(x.responseText,'text/html');" &
                    "  var okEl=d.querySelector('.alert-success, .mensagem-sucesso, #msgSucesso');" &
                    "  var txtTudo=(d.body? d.body.textContent : x.responseText).toLowerCase();" &
                    "  if(okEl || (txtTudo.indexOf('sucesso')>=0 &&" &
                    "      !/(n[aã]o|sem)[^.]*sucesso/.test(txtTudo))) return 'OK|';" &
                    "  if(txtTudo.indexOf('antiforgery')>=0||" &
                    "     txtTudo.indexOf('verificationtoken')>=0)" &
                    "      return 'TOKEN|token na resposta';" &
                    "  var al=d.querySelector('.alert, .validation-summary-errors," &
                    "        .text-danger, .field-validation-error');" &
                    "  var det=al? al.textContent.replace(/\s+/g,' ').trim() : '';" &
                    "  if(!det){var ti=d.querySelector('title');" &
                    "           det='sem alerta identificado (pagina: '+" &
                    "               (ti? ti.textContent.trim():'?')+')';}" &
                    "  return 'ERR|'+det.substring(0,180);}catch(e){" &
                    " return 'ERR|excecao js: '+(e&&e.message? e.message:e); }",
                    dataInicio, dataFim))
            ' An empty or null script result is reported as ERR so callers always get a
            ' "KIND|detail" string.
            If String.IsNullOrEmpty(payload) Then Return "ERR|resposta nula"
            Return payload
        Catch ex As Exception
            Return "ERR|" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Compares digits only. A header value of "11.111.111/0001-11" becomes "11111111000111", which
    ''' must have exactly 14 digits and equal the digits of _cnpj. Returns "" only when all three
    ''' checks pass. Checks run in order: missing, wrong length, different.
    ''' </summary>
    Private Function ValidarPerfilEmpresa(driver As IWebDriver) As String
        ' Espelho de ExigirPerfilEmpresa($Pagina) do legado: confirma no portal que o
        ' EMPREGADOR certo (este CNPJ) esta selecionado na troca de perfil. O cabecalho
        ' traz uma linha "Empregador:" quando a empresa esta no perfil correto. Se nada
        ' estiver selecionado (sem linha do empregador) ou for outro CNPJ, retorna o
        ' motivo; string vazia quando tudo confere. O poll (ate ~5s) cobre o atraso de
        ' renderizacao do cabecalho que o legado tratava com seu "loop de carregamento".
        Dim raw As String = ""
        ' Polls every POLL_MS until the header yields non-blank text or about 5 s pass. JS errors
        ' count as "not yet".
        Dim limite As Date = Date.Now.AddSeconds(5)
        Do While Date.Now < limite
            Try
                raw = Convert.ToString(
                    DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                        "var ps=document.querySelectorAll('p.usuario');" &
                        "for(var i=0;i<ps.length;i++){" &
                        "  var t=ps[i].querySelector('span.tipo-perfil-usuario');" &
                        "  if(t && t.textContent.toLowerCase().indexOf('empregador')>=0){" &
                        "    var n=ps[i].querySelector('span.numero-inscricao');" &
                        "    return n? n.textContent.trim() : '';" &
                        "  }" &
                        "}" &
                        "return '';"))
            Catch
            End Try
            If Not String.IsNullOrWhiteSpace(raw) Then Exit Do
            Threading.Thread.Sleep(POLL_MS)
        Loop

        Dim atual As String = New String(If(raw, "").Where(AddressOf Char.IsDigit).ToArray())
        Dim esperado As String = New String(If(_cnpj, "").Where(AddressOf Char.IsDigit).ToArray())

        If atual = "" Then
            Return "Perfil da empresa NAO esta selecionado no e-Social (cabecalho sem a " &
                   "linha 'Empregador:'). Clique em 'Trocar Perfil/Modulo' e selecione o " &
                   "empregador antes de executar a operacao."
        End If
        If atual.Length <> 14 Then
            Return "Inscricao do empregador lida em formato inesperado " &
                   $"('{raw.Trim()}'). Confirme o perfil selecionado no portal."
        End If
        If atual <> esperado Then
            Return $"Empregador selecionado no e-Social ({raw.Replace("-", "").Trim()}) " &
                   $"e DIFERENTE do CNPJ desta operacao ({esperado}). " &
                   "Troque o perfil no portal para o empregador correto."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Logs the reason and throws InvalidOperationException when the employer check fails.
    ''' </summary>
    Private Sub ExigirPerfilEmpresa(driver As IWebDriver)
        Dim motivo As String = ValidarPerfilEmpresa(driver)
        If motivo <> "" Then
            Log($"[PERFIL] {motivo}")
            Throw New InvalidOperationException(motivo)
        End If
        Log("[PERFIL] Empregador confirmado na sessao do e-Social.")
    End Sub

    ''' <summary>
    ''' Must run before the action that loads a situation. Otherwise AguardarRespostaSituacao can
    ''' accept the previous month's text still in span.data-situacao. Clearing resource timings also
    ''' makes ResolverUrlBaseFolha fall back to the page directory until a new
    ''' ObterMeses/ObterSituacaoFolha request is recorded.
    ''' </summary>
    Private Sub PrepararLeituraSituacao(driver As IWebDriver)
        ' estado limpo para a leitura por completude: zera o span[data-situacao] e
        ' limpa os resource timings (buffer grande), evitando leitura velha/acumulada.
        Try
            DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
                "try{performance.clearResourceTimings();" &
                "performance.setResourceTimingBufferSize(500);}catch(e){}" &
                "var s=document.querySelector('span.data-situacao');" &
                "if(s) s.textContent='';")
        Catch
            ' best-effort
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once the span has non-blank text. A wait timeout becomes False, and other
    ''' exceptions propagate.
    ''' </summary>
    Private Function AguardarRespostaSituacao(
            driver As IWebDriver, ano As String, mes As String, tSeg As Integer) As Boolean
        ' aguarda, por espera forte, o preenchimento real do span[data-situacao].
        Try
            AteBooleano(driver, tSeg,
                Function(d)
                    Return Not String.IsNullOrWhiteSpace(Convert.ToString(
                        DirectCast(d, IJavaScriptExecutor).ExecuteScript(
                            "var s=document.querySelector('span.data-situacao');" &
                            "return s ? s.textContent.trim() : '';")))
                End Function)
            Return True
        Catch te As WebDriverTimeoutException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A missing span counts as not ready and polling continues until it exists and is displayed.
    ''' </summary>
    Private Sub AguardarEstabilidadeDOM(driver As IWebDriver, tSeg As Integer)
        ' delay de DOM para o span data-situacao existir/estabilizar antes do res check.
        AteBooleanoOuIgnora(driver, tSeg,
            Function(d)
                Try
                    Return d.FindElement(By.CssSelector("span.data-situacao")).Displayed
                Catch
                    Return False
                End Try
            End Function)
    End Sub

#End Region

End Class
