' Reads and pages through a DataTables grid in a Selenium-driven browser session. Small helpers
' wait for the table, collect attribute values, click an element matched by attribute value, read
' a status span and detect a success confirmation. Page counts come from the numeric pagination
' buttons and from the "Mostrando X a Y de Z" info text. NavegarParaPagina jumps to a page through
' the DataTables JavaScript API, while NavegaProximaPagina steps forward by clicking; each then
' polls until the redraw shows. ExtrairLinha turns one row into a RegistroSolicitacao, and
' PrimeiraLinha and GerarHash fingerprint the current page so callers can detect change.
Imports Microsoft.Data.SqlClient
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome
Imports OpenQA.Selenium.Support.UI
Imports System.Data
Imports System.Net.Mail
Imports System.Text.Json
Imports System.Threading

Partial Public Class RpaEngine

    ''' <summary>
    ''' Ready means the first row matched by either selector in the CSS group is displayed; only
    ''' that first row is checked, and lookup errors inside the lambda count as not ready so a table
    ''' being redrawn keeps the wait going.
    ''' </summary>
    Private Sub AguardarTabela(driver As IWebDriver, tSeg As Integer)
        AteBooleanoOuIgnora(driver, tSeg, Function(d)
                                              Try
                                                  Dim t = d.FindElements(By.CssSelector("#DataTables_Table_0 tbody tr, table tbody tr"))
                                                  Return t.Count > 0 AndAlso t(0).Displayed
                                              Catch
                                                  Return False
                                              End Try
                                          End Function)
    End Sub

    ' ---------------------------------------------------------------
    ' ColetarAtributos
    ' ---------------------------------------------------------------
    Private Function ColetarAtributos(driver As IWebDriver, tSeg As Integer,
                                  seletor As String, atributo As String) As List(Of String)
        ' The list is shared across attempts and cleared only after the wait succeeds, so values
        ' gathered before a stale error can still be returned by the timeout branch or the final
        ' return.
        Dim resultado As New List(Of String)()
        ' Up to three attempts, and only StaleElementReferenceException leads to another one,
        ' after 200 ms; a timeout ends the method at once.
        For tentativa = 1 To 3
            Try
                AteBooleano(driver, tSeg,
                    Function(d)
                        Dim els = d.FindElements(By.CssSelector(seletor))
                        Return els.Count > 0 AndAlso els(0).Displayed
                    End Function)

                ' Elements are fetched again after the wait instead of reusing those seen by the
                ' lambda, so the list reflects the DOM at collection time.
                Dim elementos = driver.FindElements(By.CssSelector(seletor))
                resultado.Clear()
                For Each el In elementos
                    Dim val = el.GetAttribute(atributo)
                    ' Null or empty attribute values are dropped, so the result can be shorter
                    ' than the number of matched elements.
                    If Not String.IsNullOrEmpty(val) Then resultado.Add(val)
                Next
                Return resultado
            Catch ex As WebDriverTimeoutException
                ' On a timeout the list is returned as it stands: empty on the first attempt, or
                ' the partial values of an earlier attempt that went stale.
                Return resultado
            Catch ex As StaleElementReferenceException
                Thread.Sleep(200)
            End Try
        Next
        ' Reached only after three stale errors; it returns whatever the last attempt gathered
        ' before failing.
        Return resultado
    End Function

    ' ---------------------------------------------------------------
    ' ClicarPorAtributo
    ' ---------------------------------------------------------------
    Private Function ClicarPorAtributo(driver As IWebDriver, tSeg As Integer,
                                       seletor As String, atributo As String, valor As String) As Boolean
        ' Each attempt polls for up to tSeg seconds, but only a stale error starts another
        ' attempt, so not finding the element ends the method after a single window.
        For tentativa = 1 To 3
            Try
                Dim elemento As IWebElement = Nothing
                Dim fim = DateTime.Now.AddSeconds(tSeg)

                While DateTime.Now < fim
                    For Each el In driver.FindElements(By.CssSelector(seletor))
                        ' The match is an exact, case-sensitive string equality; in Visual Basic a
                        ' Nothing attribute compares equal to an empty valor.
                        If el.GetAttribute(atributo) = valor Then
                            elemento = el : Exit For
                        End If
                    Next
                    If elemento IsNot Nothing Then Exit While
                    Thread.Sleep(POLL_MS)
                End While

                ' Not finding a match within the window returns False without retrying.
                If elemento Is Nothing Then Return False

                ' Unica JS permitida: scroll estrutural
                CType(driver, IJavaScriptExecutor).ExecuteScript(
                "arguments[0].scrollIntoView({block:'center'});", elemento)
                ' A short pause after the scroll lets the element settle in the viewport before
                ' the click.
                Thread.Sleep(100)

                ClicarComFallback(driver, elemento)
                Return True
            Catch ex As StaleElementReferenceException
                ' A stale element between lookup and click restarts the whole search after 150 ms.
                Thread.Sleep(150)
            End Try
        Next
        Return False
    End Function

    ' ---------------------------------------------------------------
    ' CapturarSituacao
    ' ---------------------------------------------------------------
    Private Function CapturarSituacao(driver As IWebDriver, tSeg As Integer) As String
        ' Stale errors retry up to three times; a timeout returns a fixed message instead of
        ' throwing, so callers always get text and must compare it with these literals to tell
        ' failure from a real status.
        For tentativa = 1 To 3
            Try
                Dim el = AteElemento(driver, tSeg,
                        Function(d) As IWebElement
                            Try
                                Dim e = d.FindElement(By.CssSelector("span.data-situacao"))
                                ' Returning Nothing for a hidden span keeps AteElemento polling
                                ' instead of accepting an invisible element.
                                Return If(e.Displayed, e, Nothing)
                            Catch
                                Return Nothing
                            End Try
                        End Function)
                Return el.Text.Trim()
            Catch ex As StaleElementReferenceException
                Thread.Sleep(200)
            Catch ex As WebDriverTimeoutException
                Return "Situacao nao encontrada"
            End Try
        Next
        Return "Falha apos retries"
    End Function

    ' ---------------------------------------------------------------
    ' AguardarConfirmacao
    ' ---------------------------------------------------------------
    Private Function AguardarConfirmacao(driver As IWebDriver) As Boolean
        ' Success is either a visible success message within 20 seconds or, if that wait fails, a
        ' change of URL during a further 2-second pause.
        Try
            AteBooleano(driver, 20,
                Function(d)
                    Try
                        Return d.FindElement(By.CssSelector(".alert-success, .mensagem-sucesso, #msgSucesso")).Displayed
                    Catch
                        Return False
                    End Try
                End Function)
            ' AteBooleano reports failure by throwing, which sends control to the URL-change
            ' fallback below.
            Return True
        Catch
            Try
                ' Any exception from the wait lands here, not only a timeout; the URL is captured
                ' first and compared after the pause, so a navigation that finished before the
                ' capture is not seen as a change.
                Dim u = driver.Url
                Thread.Sleep(2000)
                Return driver.Url <> u
            Catch
                Return False
            End Try
        End Try
    End Function

    ' ---------------------------------------------------------------
    ' Paginação — DataTables client-side
    ' ---------------------------------------------------------------
    Private Function ObterLinhas(driver As IWebDriver) As List(Of IWebElement)
        ' Selectors run from the most specific to the most generic, and the first one that finds
        ' any row wins; a generic table is used only when the named tables have no rows.
        Dim seletores = {
            "#DataTables_Table_0 tbody tr",
            "#tblSolicitacoes tbody tr",
            "table.table tbody tr",
            "table tbody tr"
        }
        For Each sel In seletores
            Dim linhas = driver.FindElements(By.CssSelector(sel))
            ' The rows are copied into a new List so the caller gets a list it can change.
            If linhas.Count > 0 Then Return New List(Of IWebElement)(linhas)
        Next
        Return New List(Of IWebElement)()
    End Function

    ''' <summary>
    ''' The count is the highest numeric label among the pagination buttons; labels such as
    ''' "Anterior" fail TryParse and are skipped. Buttons 1, 2, 3, 8 give 8.
    ''' </summary>
    Private Function ContarPaginas(driver As IWebDriver) As Integer
        Try
            Dim maximo As Integer = 1
            For Each el In driver.FindElements(By.CssSelector("#DataTables_Table_0_paginate span a.paginate_button"))
                Dim n As Integer = 0
                If Integer.TryParse(el.Text.Trim(), n) AndAlso n > maximo Then maximo = n
            Next
            ' Any error while reading the buttons also yields 1, so callers always get at least
            ' one page.
            Return If(maximo < 1, 1, maximo)
        Catch
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Combines the button labels with the info text and keeps the larger result; each source fails
    ''' quietly, leaving the other's value.
    ''' </summary>
    Private Function ContarPaginasAmpliado(driver As IWebDriver) As Integer
        Dim maximo As Integer = 1
        Try
            ' 1a tentativa: le numero dos botoes de paginacao
            For Each el In driver.FindElements(
                By.CssSelector("#DataTables_Table_0_paginate span a.paginate_button, " &
                               "#DataTables_Table_0_paginate a.paginate_button"))
                Dim n As Integer = 0
                If Integer.TryParse(el.Text.Trim(), n) AndAlso n > maximo Then maximo = n
            Next

            ' 2a tentativa: calcular do "Mostrando 1 a 20 de 150 entradas"
            Try
                Dim infoEls = driver.FindElements(By.CssSelector("#DataTables_Table_0_info, .dataTables_info"))
                If infoEls.Count > 0 Then
                    ' Formato: "Mostrando 1 a 20 de 150 entradas"
                    Dim txt = infoEls(0).Text.Trim()
                    ' Extrai o numero antes de "entradas"
                    Dim partes = txt.Split(" "c)
                    ' O total costuma estar perto do fim, antes de "entradas"
                    Dim totalEntradas As Integer = 0
                    ' Scanning backwards stops at the last positive number, which is the total:
                    ' "Mostrando 1 a 20 de 150 entradas" gives 150. Dots and commas are stripped
                    ' so "1.250" reads as 1250.
                    For idx = partes.Length - 1 To 0 Step -1
                        If Integer.TryParse(partes(idx).Replace(".", "").Replace(",", "").Trim(), totalEntradas) AndAlso totalEntradas > 0 Then
                            Exit For
                        End If
                    Next
                    ' descobrir tamanho da pagina (length)
                    Dim tamPagina As Integer = 20
                    ' tenta extrair pelo numero "a" (inclusive)
                    Dim numeros = New List(Of Integer)()
                    ' Collects every positive number in order so the first two give the page
                    ' range.
                    For Each p In partes
                        Dim v As Integer = 0
                        If Integer.TryParse(p.Replace(".", "").Replace(",", "").Trim(), v) AndAlso v > 0 Then numeros.Add(v)
                    Next
                    ' numeros deve ser [inicio, fim, total] ex [1, 20, 150]
                    If numeros.Count >= 2 Then tamPagina = numeros(1) - numeros(0) + 1
                    ' With [1, 20, 150] the page size is 20 - 1 + 1 = 20; a non-positive result
                    ' falls back to 20.
                    If tamPagina < 1 Then tamPagina = 20
                    ' The / operator in Visual Basic divides as floating point, so 150 / 20 = 7.5
                    ' and Ceiling makes it 8 pages.
                    Dim paginasCalc = CInt(Math.Ceiling(totalEntradas / tamPagina))
                    If paginasCalc > maximo Then maximo = paginasCalc
                End If
            Catch
            End Try
        Catch
        End Try
        ' maximo starts at 1 and only grows, so the result is at least 1 whatever fails above.
        Return If(maximo >= 1, maximo, 1)
    End Function

    ''' <summary>
    ''' Concatenating with "" turns a missing class attribute into an empty string, and Contains
    ''' matches "disabled" anywhere in the class list. The fallback selectors run only when the
    ''' DataTables next button is absent, and any error yields False.
    ''' </summary>
    Private Shared Function BotaoNextDesabilitado(driver As IWebDriver) As Boolean
        Try
            ' Botao "Next" do DataTables tem id DataTables_Table_0_next
            Dim btns = driver.FindElements(By.Id("DataTables_Table_0_next"))
            If btns.Count > 0 Then
                Return (btns(0).GetAttribute("class") & "").Contains("disabled")
            End If
            ' fallback: li.next desabilitado
            Return driver.FindElements(
                By.CssSelector("li.next.disabled, li.page-item.disabled a[aria-label*='ext'], .pagination li:last-child.disabled")
            ).Count > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DataTables pages are 0-based, so page 3 runs tbl.page(2). Calling draw(false) redraws
    ''' without moving back to the first page.
    ''' </summary>
    Private Function NavegarParaPagina(driver As IWebDriver, paginaAlvo As Integer) As Boolean
        Try
            Dim jsDT = CType(driver, IJavaScriptExecutor)

            ' Paginas do DataTables sao 0-based: pag 2 = indice 1
            Dim indice = paginaAlvo - 1
            ' The script returns 'ok' or 'err:' with the message; a missing jQuery or DataTable
            ' also throws inside the script's try and comes back as 'err'.
            Dim resultado = jsDT.ExecuteScript(
                "try {  var tbl = $('#DataTables_Table_0').DataTable();  tbl.page(" & indice.ToString() & ").draw(false);  return 'ok';} catch(e) { return 'err:' + e.message; }")
            ' A Nothing result becomes an empty string, which does not start with "err" and so
            ' counts as success.
            Dim resultStr = If(resultado IsNot Nothing, resultado.ToString(), "")

            Log($"[NAV] JS DataTables pagina {paginaAlvo}: {resultStr}")

            If resultStr.StartsWith("err") Then
                ' fallback: tenta clicar no botao de paginacao visivel via Selenium
                Log($"[NAV] Fallback: clique Selenium no botao {paginaAlvo}")
                Dim clicou = False
                For Each sel In {
                "#DataTables_Table_0_paginate span a.paginate_button",
                "#DataTables_Table_0_paginate a.paginate_button",
                ".pagination a",
                "ul.pagination a"}
                    Try
                        For Each el In driver.FindElements(By.CssSelector(sel))
                            ' A button is chosen only if it is visible and its trimmed label
                            ' equals the target page number exactly.
                            If el.Displayed AndAlso el.Text.Trim() = paginaAlvo.ToString() Then
                                Thread.Sleep(200)
                                el.Click()
                                clicou = True
                                Exit For
                            End If
                        Next
                    Catch
                    End Try
                    ' The inner Exit For leaves only the element loop; this line stops trying
                    ' further selectors once a click landed.
                    If clicou Then Exit For
                Next
                ' Fallback 2: botao "Proximo" do DataTables
                If Not clicou Then
                    ' The next button moves one page forward no matter what paginaAlvo is, and it
                    ' is used only when it is not disabled.
                    Dim proxBtns = driver.FindElements(By.Id("DataTables_Table_0_next"))
                    If proxBtns.Count > 0 Then
                        If Not (proxBtns(0).GetAttribute("class") & "").Contains("disabled") Then
                            Thread.Sleep(200)
                            proxBtns(0).Click()
                            clicou = True
                        End If
                    End If
                End If
                If Not clicou Then Return False
            End If

            ' Aguarda DataTables redesenhar com polling rapido
            Dim fim = DateTime.Now.AddSeconds(25)
            While DateTime.Now < fim
                Thread.Sleep(400)
                Try
                    ' Verifica botao ativo
                    Dim btnAtivos = driver.FindElements(By.CssSelector(
                    "#DataTables_Table_0_paginate span a.paginate_button.current, " &
                    "#DataTables_Table_0_paginate a.paginate_button.current"))
                    If btnAtivos.Count > 0 Then
                        Dim pn As Integer = 0
                        ' The first signal that the redraw finished: the button marked current
                        ' shows the target number.
                        If Integer.TryParse(btnAtivos(0).Text.Trim(), pn) AndAlso pn = paginaAlvo Then Exit While
                    End If
                    ' Verifica info
                    Dim infoEls = driver.FindElements(By.CssSelector("#DataTables_Table_0_info, .dataTables_info"))
                    If infoEls.Count > 0 Then
                        Dim partes = infoEls(0).Text.Trim().Split(" "c)
                        Dim nums = New List(Of Integer)()
                        For Each p In partes
                            Dim v As Integer = 0
                            If Integer.TryParse(p.Replace(".", "").Replace(",", "").Trim(), v) AndAlso v > 0 Then nums.Add(v)
                        Next
                        If nums.Count >= 2 Then
                            Dim total = nums(0)
                            Dim tam = nums(1) - nums(0) + 1
                            If tam > 0 AndAlso CInt(Math.Ceiling(total / tam)) = paginaAlvo Then Exit While
                        End If
                    End If
                    ' Waits briefly for jQuery between polls; errors in a poll are swallowed so
                    ' the loop continues.
                    AguardarJQueryIdle(driver, 2)
                Catch
                End Try
            End While

            ' After the loop, a final jQuery wait and a POLL_MS pause come before reporting
            ' success.
            AguardarJQueryIdle(driver, T_CURTO)
            Thread.Sleep(POLL_MS)
            Return True

        Catch ex As Exception
            ' Any unexpected error is logged with the target page and reported as False.
            Log($"[NAV ERRO pag {paginaAlvo}] {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The info text is read first, then button labels can only raise the count. "Mostrando 1 a 20
    ''' de 150 entradas" gives [1, 20, 150] and ceiling(150 / 20) = 8; zeros are filtered out, so "0
    ''' a 0 de 0" leaves fewer than three numbers and the count stays 1.
    ''' </summary>
    Private Function ContarPaginasTotal(driver As IWebDriver) As Integer
        ' Tenta obter o total via "info" do DataTables (mais preciso que botoes)
        Dim maximo As Integer = 1
        Try
            Dim infoEls = driver.FindElements(By.CssSelector("#DataTables_Table_0_info, .dataTables_info"))
            If infoEls.Count > 0 Then
                ' "Mostrando 1 a 20 de 150 entradas"
                Dim partes = infoEls(0).Text.Trim().Split(" "c)
                Dim numeros = New List(Of Integer)()
                For Each p In partes
                    Dim v As Integer = 0
                    If Integer.TryParse(p.Replace(".", "").Replace(",", "").Trim(), v) AndAlso v > 0 Then numeros.Add(v)
                Next
                ' padrao: [primeiro, ultimo, total]
                If numeros.Count >= 3 Then
                    Dim tamPagina = numeros(1) - numeros(0) + 1
                    ' The last number found is taken as the total entries.
                    Dim totalEntradas = numeros(numeros.Count - 1)
                    If tamPagina > 0 AndAlso totalEntradas > 0 Then
                        maximo = CInt(Math.Ceiling(totalEntradas / tamPagina))
                    End If
                End If
            End If
            ' Button labels raise maximo only when higher, so the larger of the two sources wins.
            For Each el In driver.FindElements(By.CssSelector("#DataTables_Table_0_paginate span a.paginate_button, #DataTables_Table_0_paginate a.paginate_button"))
                Dim n As Integer = 0
                If Integer.TryParse(el.Text.Trim(), n) AndAlso n > maximo Then maximo = n
            Next
        Catch
        End Try
        Return If(maximo >= 1, maximo, 1)
    End Function

    ' ---------------------------------------------------------------
    ' Leitura de linha (leitura direta DOM)
    ' ---------------------------------------------------------------
    Private Function ExtrairLinha(linha As IWebElement) As RegistroSolicitacao
        ' Rows with fewer than five cells, such as a single-cell "no records" row, return Nothing,
        ' and callers must skip them.
        Dim cols = linha.FindElements(By.TagName("td"))
        If cols.Count < 5 Then Return Nothing
        Dim reg As New RegistroSolicitacao With {
        .NumeroSolicitacao = cols(0).Text.Trim(),
        .Solicitante = cols(1).Text.Trim(),
        .Tipo = cols(2).Text.Trim()
    }
        ' The period cell holds both labelled dates, and each is cut out by its prefix.
        Dim periodo = cols(3).Text.Trim()
        reg.DataInicio = ExtrairData(periodo, "Data Inicial:")
        reg.DataFim = ExtrairData(periodo, "Data Final:")
        reg.Situacao = cols(4).Text.Trim()
        ' A sixth column is optional; without it the request timestamp is an empty string.
        reg.DataHoraSolicitacao = If(cols.Count > 5, cols(5).Text.Trim(), "")
        Return reg
    End Function

    ''' <summary>
    ''' The prefix is found case-insensitively; empty text or a missing prefix gives an empty
    ''' string.
    ''' </summary>
    Private Shared Function ExtrairData(texto As String, prefixo As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        Dim idx = texto.IndexOf(prefixo, StringComparison.OrdinalIgnoreCase)
        If idx < 0 Then Return ""
        Dim resto = texto.Substring(idx + prefixo.Length).Trim()
        ' Takes at most 10 characters after the prefix, enough for a "dd/mm/aaaa"
        ' value. Any following text, such as the next label, is cut off.
        Return If(resto.Length >= 10, resto.Substring(0, 10).Trim(), resto)
    End Function

    ' ---------------------------------------------------------------
    ' Navegacao de proxima pagina
    ' ---------------------------------------------------------------
    Private Function NavegaProximaPagina(driver As IWebDriver, paginaAtual As Integer) As Boolean
        ' Tries four ways to reach the next page in order and stops at the first that clicks:
        ' data-page links, the DataTables next button, arrow or "next" labels, then the numeric
        ' label.
        Try
            Dim js = CType(driver, IJavaScriptExecutor)
            Dim paginaAlvo As String

            paginaAlvo = (paginaAtual + 1).ToString()
            ' The first cell is captured before clicking so the wait below can tell when new rows
            ' are drawn.
            Dim primeiraLinhaAntes = PrimeiraLinha(driver)

            Dim clicou = False

            ' 1. Tenta clique direto pelo atributo data-page (funciona em versoes novas)
            For Each sel In {
                $"ul.pagination li a[data-page='{paginaAlvo}']",
                $".pagination a[data-page='{paginaAlvo}']",
                $"a[data-page='{paginaAlvo}']"}
                Dim btns = driver.FindElements(By.CssSelector(sel))
                If btns.Count > 0 AndAlso btns(0).Displayed Then
                    js.ExecuteScript("arguments[0].scrollIntoView({block:'center'});", btns(0))
                    Thread.Sleep(200)
                    ClicarComFallback(driver, btns(0))
                    clicou = True : Exit For
                End If
            Next

            ' 2. Versao 2015: paginacao via botao "Próximo" do DataTables
            If Not clicou Then
                Dim btnProx = driver.FindElements(By.Id("DataTables_Table_0_next"))
                If btnProx.Count > 0 Then
                    If Not (btnProx(0).GetAttribute("class") & "").Contains("disabled") Then
                        ' This strategy clicks through JavaScript, while the others use
                        ' ClicarComFallback or a native click.
                        js.ExecuteScript("arguments[0].click();", btnProx(0))
                        clicou = True
                    End If
                End If
            End If

            ' 3. Fallback generico: texto/title do botao
            If Not clicou Then
                ' Button text must equal one of these labels exactly after trimming.
                Dim setasVisuais = {"›", ">", "»", "Next", "Proxima", "Proximo"}
                For Each el In driver.FindElements(
                By.CssSelector("ul.pagination a, .pagination a, .pager a, div.dataTables_paginate a"))
                    If el.Displayed Then
                        Dim txt = el.Text.Trim()
                        Dim ttl = el.GetAttribute("title") & ""
                        Dim ehSeta As Boolean = False
                        For Each s In setasVisuais
                            If txt = s Then ehSeta = True : Exit For
                        Next
                        ' Matching "roxima" and "ext" in the title accepts both capitalised and
                        ' lower-case "Proxima" and "Next".
                        If Not ehSeta AndAlso (ttl.Contains("roxima") OrElse ttl.Contains("ext")) Then ehSeta = True
                        If ehSeta Then
                            Try
                                ' A parent element with a disabled class skips this candidate; an
                                ' error while reading the parent is ignored and the element is
                                ' clicked anyway.
                                If (el.FindElement(By.XPath("..")).GetAttribute("class") & "").Contains("disabled") Then Continue For
                            Catch
                            End Try
                            js.ExecuteScript("arguments[0].scrollIntoView({block:'center'});", el)
                            Thread.Sleep(200)
                            ClicarComFallback(driver, el)
                            clicou = True : Exit For
                        End If
                    End If
                Next
            End If

            ' 4. Fallback numerico ultimo recurso
            If Not clicou Then
                For Each el In driver.FindElements(
                By.CssSelector("ul.pagination a, .pagination a, div.dataTables_paginate a"))
                    ' The last resort clicks a visible link whose label equals the next page
                    ' number.
                    If el.Displayed AndAlso el.Text.Trim() = paginaAlvo Then
                        js.ExecuteScript("arguments[0].scrollIntoView({block:'center'});", el)
                        Thread.Sleep(200)
                        el.Click()
                        clicou = True : Exit For
                    End If
                Next
            End If

            If Not clicou Then Return False

            ' Aguarda carregamento: espera a primeira linha mudar
            AteBooleanoOuIgnora(driver, 15, Function(d) PrimeiraLinha(d) <> primeiraLinhaAntes)
            ' If the new page's first cell has the same text as the old one, the change check
            ' above cannot succeed, and only its 15-second limit and these waits stand between the
            ' click and the return.
            AguardarJQueryIdle(driver, T_LONGO)
            Thread.Sleep(POLL_MS)

            Return True

        Catch ex As Exception
            ' Errors from any strategy or wait are logged and reported as False.
            Log($"[NAV ERRO] {ex.Message}")
            Return False
        End Try
    End Function

    ' ---------------------------------------------------------------
    ' Utilitarios de paginacao
    ' ---------------------------------------------------------------
    Private Shared Function PrimeiraLinha(driver As IWebDriver) As String
        Try
            ' The selector order here puts #tblSolicitacoes before #DataTables_Table_0, unlike
            ' ObterLinhas; the first selector with rows decides, and an empty first row gives an
            ' empty string.
            Dim res = DirectCast(driver, IJavaScriptExecutor).ExecuteScript(
            "var sels=['#tblSolicitacoes tbody tr','#DataTables_Table_0 tbody tr','table tbody tr'];" &
            "for(var s=0;s<sels.length;s++){" &
            "  var rows=document.querySelectorAll(sels[s]);" &
            "  if(rows.length>0){" &
            "    var cells=rows[0].querySelectorAll('td');" &
            "    if(cells.length>0) return cells[0].innerText.trim();}}" &
            "return '';")
            ' A Nothing script result or any error gives an empty string, so callers compare
            ' strings without null checks.
            Return If(res IsNot Nothing, res.ToString().Trim(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a plain text key, not a cryptographic hash: 20 rows starting "A" and ending "Z" give
    ''' "A|Z|n=20". Two pages with the same first row, last row and count give the same key. An
    ''' empty list makes linhas(0) throw, and the catch turns that into an empty string.
    ''' </summary>
    Private Shared Function GerarHash(linhas As List(Of IWebElement)) As String
        Try
            ' Monta hash com primeira + ultima linha + contagem
            Return linhas(0).Text.Trim() & "|" &
               linhas(linhas.Count - 1).Text.Trim() & "|" &
               "n=" & linhas.Count.ToString()
        Catch
            Return ""
        End Try
    End Function

End Class
