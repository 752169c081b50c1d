' Builds a self-contained HTML dashboard of payroll download requests for one CNPJ. It either
' writes the page to a temporary file for the default browser or hands a generator for it to
' FrmDashboardViewer. Data flows one way: CarregarDados reads ESOCIAL_FolhaSituacao and, when the
' table exists, ESOCIAL_FolhaParticao into a dictionary keyed by "Ano|Mes". GerarHtml then passes
' that dictionary to CalcularMedias for counts and average durations, and renders summary cards
' and a year-by-month grid whose cells come from CelulaHtml. The "Ano|Mes" key string is the
' shared contract between loading and rendering. Each call opens its own connection and keeps no
' state between calls.
Imports System.Text
Imports Microsoft.Data.SqlClient

''' <summary>
''' Dashboard de Solicitações de Download.
''' Gera uma página HTML (abre no WebView2 do sistema ou no navegador)
''' com um painel para acompanhar o ciclo completo de extração da folha
''' para cada competência:
'''   1) Folha mapeada (ESOCIAL_FolhaSituacao) + partições (ESOCIAL_FolhaParticao)
'''   2) Pedido de download feito no portal (DataSolicitacao + NumSolicitacao)
'''   3) Arquivo baixado com sucesso (DataDownload)
'''
'''  Indicadores exibidos:
'''   • Solicitações Realizadas – Aguardando Download – Downloads Concluídos
'''   • Tempo Médio Mapeamento → Solicitação
'''   • Tempo Médio Solicitação → Download
'''   • Tempo Médio de Ciclo Completo
'''
''' Para chamar:
'''   SeldaRen.DashboardSolicitacoes.Abrir(connString, cnpj, razaoSocial)          ' navegador
'''   SeldaRen.DashboardSolicitacoes.AbrirNoSistema(connString, cnpj, razaoSocial) ' WebView2
''' </summary>
Public Module DashboardSolicitacoes

    ''' <summary>
    ''' One competence (year and month, month 13 included) as read from ESOCIAL_FolhaSituacao.
    ''' String fields default to empty, and dates stay Nothing when the column is NULL. Particoes
    ''' starts empty and is filled only by the second query in CarregarDados.
    ''' </summary>
    Private Class LinhaFolha
        Public Ano As Integer
        Public Mes As Integer
        Public Situacao As String = ""
        Public NumSolicitacao As String = ""
        Public DataCriacao As Date? = Nothing
        Public DataSolicitacao As Date? = Nothing
        Public DataDownload As Date? = Nothing
        Public Particoes As New List(Of LinhaParticao)
    End Class

    ''' <summary>
    ''' One partition of a competence: a date range with its own request number and request and
    ''' download dates. When a competence has any partitions, counts, averages and cell rendering
    ''' use these instead of the parent row's dates.
    ''' </summary>
    Private Class LinhaParticao
        Public DataInicio As Date
        Public DataFim As Date
        Public NumSolicitacao As String = ""
        Public DataSolicitacao As Date? = Nothing
        Public DataDownload As Date? = Nothing
    End Class

    ' ============================================================
    ' ENTRADAS PÚBLICAS
    ' ============================================================

    ''' <summary>Gera o HTML e abre no navegador padrão do sistema.</summary>
    Public Sub Abrir(connString As String, cnpj As String, razaoSocial As String)
        ' Any failure while querying, writing the file or launching the browser is caught and
        ' shown in a message box, so the caller never receives an exception from this method.
        Try
            Dim html = GerarHtmlCompleto(connString, cnpj, razaoSocial)
            ' The file name carries the CNPJ and a timestamp to the second, so separate openings
            ' get separate files; two openings within the same second reuse the same name.
            Dim tmp = IO.Path.Combine(IO.Path.GetTempPath(),
                $"DashboardSolicitacoes_{cnpj}_{Date.Now:yyyyMMddHHmmss}.html")
            ' Written as UTF-8 to match the charset meta tag emitted in the page head, so accented
            ' Portuguese text displays correctly.
            IO.File.WriteAllText(tmp, html, Encoding.UTF8)
            ' UseShellExecute must be True for an .html path to open in the default browser.
            ' Without it, Process.Start tries to run the file as a program.
            ' Mono's shell execute hands no file to xdg-open, so on Linux xdg-open opens it.
            Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("xdg-open", $"""{tmp}"""),
                             New ProcessStartInfo(tmp) With {.UseShellExecute = True}))
        Catch ex As Exception
            MessageBox.Show($"Erro ao gerar o dashboard:{Environment.NewLine}{ex.Message}",
                            "Dashboard de Solicitações",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>Gera o HTML e abre dentro do WebView2 do sistema.</summary>
    Public Sub AbrirNoSistema(connString As String, cnpj As String, razaoSocial As String)
        ' razaoSocial goes into this title as given; only text placed inside the generated page
        ' passes through H.
        Dim titulo = $"Dashboard de Solicitações — {razaoSocial}"
        ' The viewer receives a function rather than finished HTML, so the database is queried
        ' only when that function is invoked, and each invocation rebuilds the page from current
        ' data.
        Dim f As New FrmDashboardViewer(titulo,
            Function() GerarHtmlCompleto(connString, cnpj, razaoSocial))
        f.Show()
    End Sub

    ''' <summary>Gera a string HTML completa do dashboard.</summary>
    Public Function GerarHtmlCompleto(connString As String, cnpj As String, razaoSocial As String) As String
        ' Loading and rendering are separate steps: only CarregarDados touches the database, and
        ' GerarHtml works purely on the returned dictionary.
        Dim dados = CarregarDados(connString, cnpj)
        Return GerarHtml(dados, cnpj, razaoSocial)
    End Function

    ' ============================================================
    ' CARGA DE DADOS
    ' ============================================================

    Private Function CarregarDados(connString As String, cnpj As String) As Dictionary(Of String, LinhaFolha)

        ' Keys have no zero padding, e.g. year 2024 month 3 gives "2024|3"; GerarHtml rebuilds the
        ' same strings to look cells up, so both formats must stay identical.
        Dim dict As New Dictionary(Of String, LinhaFolha)

        ' Both queries share this one connection, opened once and closed when the Using block
        ' ends.
        Using cn As New SqlConnection(connString)
            cn.Open()

            ' ---- FolhaSituacao ----
            Using cm As New SqlCommand(
                "SELECT TRY_CAST(Ano AS INT) AS Ano, TRY_CAST(Mes AS INT) AS Mes,
                        ISNULL(Situacao,'') AS Situacao,
                        ISNULL(NumSolicitacao,'') AS NumSolicitacao,
                        DataCriacao, DataSolicitacao, DataDownload
                   FROM ESOCIAL_FolhaSituacao
                  WHERE CNPJ=@CNPJ
                    AND TRY_CAST(Ano AS INT) IS NOT NULL
                    AND TRY_CAST(Mes AS INT) BETWEEN 1 AND 13", cn)

                ' TRY_CAST in the query drops rows whose Ano is not numeric or whose Mes falls
                ' outside 1 to 13, so the Convert.ToInt32 calls below only see valid integers;
                ' month 13 is kept and shown in the 13º column.
                cm.Parameters.AddWithValue("@CNPJ", cnpj)
                Using dr = cm.ExecuteReader()
                    While dr.Read()
                        Dim l As New LinhaFolha With {
                            .Ano = Convert.ToInt32(dr("Ano")),
                            .Mes = Convert.ToInt32(dr("Mes")),
                            .Situacao = dr("Situacao").ToString().Trim(),
                            .NumSolicitacao = dr("NumSolicitacao").ToString().Trim()
                        }
                        ' A NULL date column leaves the nullable field as Nothing, which later
                        ' means that stage has not been reached.
                        If Not IsDBNull(dr("DataCriacao")) Then _
                            l.DataCriacao = Convert.ToDateTime(dr("DataCriacao"))
                        If Not IsDBNull(dr("DataSolicitacao")) Then _
                            l.DataSolicitacao = Convert.ToDateTime(dr("DataSolicitacao"))
                        If Not IsDBNull(dr("DataDownload")) Then _
                            l.DataDownload = Convert.ToDateTime(dr("DataDownload"))
                        ' Assignment rather than Add means duplicate Ano|Mes rows do not throw;
                        ' the last row read replaces earlier ones.
                        dict($"{l.Ano}|{l.Mes}") = l
                    End While
                End Using
            End Using

            ' ---- FolhaParticao ----
            Using cm As New SqlCommand(
                "IF OBJECT_ID('dbo.ESOCIAL_FolhaParticao','U') IS NOT NULL
                 SELECT TRY_CAST(Ano AS INT) AS Ano, TRY_CAST(Mes AS INT) AS Mes,
                        DataInicio, DataFim,
                        ISNULL(NumSolicitacao,'') AS NumSolicitacao,
                        DataSolicitacao, DataDownload
                   FROM ESOCIAL_FolhaParticao
                  WHERE CNPJ=@CNPJ
                    AND TRY_CAST(Ano AS INT) IS NOT NULL
                    AND TRY_CAST(Mes AS INT) IS NOT NULL
                  ORDER BY Ano, Mes, DataInicio", cn)

                ' The batch tests OBJECT_ID first, so a database without ESOCIAL_FolhaParticao
                ' returns no rows instead of an error, and the HasRows test below ends the loop at
                ' once.
                cm.Parameters.AddWithValue("@CNPJ", cnpj)
                Using dr = cm.ExecuteReader()
                    While dr.HasRows AndAlso dr.Read()
                        Dim key As String = $"{Convert.ToInt32(dr("Ano"))}|{Convert.ToInt32(dr("Mes"))}"
                        ' Partitions are attached only to competences already loaded from
                        ' FolhaSituacao; a partition with no matching parent row, including any
                        ' month outside 1 to 13, is skipped.
                        If dict.ContainsKey(key) Then
                            Dim p As New LinhaParticao With {
                                .DataInicio = Convert.ToDateTime(dr("DataInicio")),
                                .DataFim = Convert.ToDateTime(dr("DataFim")),
                                .NumSolicitacao = dr("NumSolicitacao").ToString().Trim()
                            }
                            If Not IsDBNull(dr("DataSolicitacao")) Then _
                                p.DataSolicitacao = Convert.ToDateTime(dr("DataSolicitacao"))
                            If Not IsDBNull(dr("DataDownload")) Then _
                                p.DataDownload = Convert.ToDateTime(dr("DataDownload"))
                            ' The ORDER BY on DataInicio keeps each competence's partition list in
                            ' date order, which is the order the cell tooltip lists them.
                            dict(key).Particoes.Add(p)
                        End If
                    End While
                End Using
            End Using

        End Using

        Return dict
    End Function

    ' ============================================================
    ' CALC DE MÉDIAS E KPIs
    ' ============================================================

    Private Sub CalcularMedias(dados As Dictionary(Of String, LinhaFolha),
                               ByRef mediaMapSol As TimeSpan?,
                               ByRef mediaSolDown As TimeSpan?,
                               ByRef mediaCiclo As TimeSpan?,
                               ByRef qtdSolicitadas As Integer,
                               ByRef qtdBaixadas As Integer,
                               ByRef qtdMapeadas As Integer,
                               ByRef qtdAbertas As Integer,
                               ByRef qtdFechadas As Integer)

        ' All counters are ByRef and incremented with +=, so the caller must pass them in at zero.
        ' Durations are collected in seconds, and a sample is added only when both endpoints of
        ' that interval are known.
        Dim lstMapSol As New List(Of Double)
        Dim lstSolDown As New List(Of Double)
        Dim lstCiclo As New List(Of Double)

        For Each l In dados.Values

            ' Competências mapeadas = linha com Situacao informada (não nula/vazia)
            If Not String.IsNullOrWhiteSpace(l.Situacao) Then
                qtdMapeadas += 1
                ' Situacao is classified by substring after upper-casing: "Aberta" contains ABERT
                ' and counts as open, and "Encerrada" contains ENCERRAD and counts as closed. Open
                ' patterns are tested first, and a value matching neither counts as mapped only.
                Dim sit = l.Situacao.ToUpperInvariant()
                If sit.Contains("ABERT") OrElse sit.Contains("ABT") OrElse sit.Contains("ANDAMENTO") Then
                    qtdAbertas += 1
                ElseIf sit.Contains("FECHAD") OrElse sit.Contains("FCH") OrElse sit.Contains("ENCERRAD") Then
                    qtdFechadas += 1
                End If
            End If

            ' A competence with partitions is counted per partition, and its own request and
            ' download dates are ignored. For example, 3 partitions with 2 requested and 1
            ' downloaded add 2 to qtdSolicitadas and 1 to qtdBaixadas.
            If l.Particoes.Count > 0 Then
                For Each p In l.Particoes
                    ' A download date is only considered under a request date, so a partition
                    ' downloaded without a recorded request adds to no count and no average.
                    If p.DataSolicitacao.HasValue Then
                        qtdSolicitadas += 1
                        ' Mapping-to-request time uses the parent competence's DataCriacao, since
                        ' partitions carry no creation date of their own.
                        If l.DataCriacao.HasValue Then _
                            lstMapSol.Add((p.DataSolicitacao.Value - l.DataCriacao.Value).TotalSeconds)
                        If p.DataDownload.HasValue Then
                            qtdBaixadas += 1
                            lstSolDown.Add((p.DataDownload.Value - p.DataSolicitacao.Value).TotalSeconds)
                            If l.DataCriacao.HasValue Then _
                                lstCiclo.Add((p.DataDownload.Value - l.DataCriacao.Value).TotalSeconds)
                        End If
                    End If
                Next
            Else
                ' Without partitions, the competence row itself is one request and follows the
                ' same rules as a single partition.
                If l.DataSolicitacao.HasValue Then
                    qtdSolicitadas += 1
                    If l.DataCriacao.HasValue Then _
                        lstMapSol.Add((l.DataSolicitacao.Value - l.DataCriacao.Value).TotalSeconds)
                    If l.DataDownload.HasValue Then
                        qtdBaixadas += 1
                        lstSolDown.Add((l.DataDownload.Value - l.DataSolicitacao.Value).TotalSeconds)
                        If l.DataCriacao.HasValue Then _
                            lstCiclo.Add((l.DataDownload.Value - l.DataCriacao.Value).TotalSeconds)
                    End If
                End If
            End If
        Next

        ' An average is assigned only when its list has samples; otherwise it keeps the caller's
        ' Nothing. Example: intervals of 3600 and 7200 seconds average to 5400, a TimeSpan of
        ' 1h30min.
        If lstMapSol.Count > 0 Then mediaMapSol = TimeSpan.FromSeconds(lstMapSol.Average())
        If lstSolDown.Count > 0 Then mediaSolDown = TimeSpan.FromSeconds(lstSolDown.Average())
        If lstCiclo.Count > 0 Then mediaCiclo = TimeSpan.FromSeconds(lstCiclo.Average())
    End Sub

    ''' <summary>
    ''' Used for the KPI cards: a missing average shows a two-line waiting message instead of the
    ''' dash that FormatarTempo returns.
    ''' </summary>
    Private Function FormatarTempoKpi(t As TimeSpan?) As String
        If Not t.HasValue Then
            Return "<span style='font-size:14px'>aguardando<br>conclusões</span>"
        End If
        Return FormatarTempo(t)
    End Function

    Private Function FormatarTempo(t As TimeSpan?) As String
        If Not t.HasValue Then Return "—"
        Dim sp = t.Value
        ' Picks the largest whole unit plus at most one smaller one. 90061 seconds gives "1d 1h",
        ' 12600 seconds gives "3h 30min", and 150 seconds gives "2min".
        If sp.TotalDays >= 1 Then
            Return $"{Math.Floor(sp.TotalDays):0}d {sp.Hours}h"
        ElseIf sp.TotalHours >= 1 Then
            Return $"{Math.Floor(sp.TotalHours):0}h {sp.Minutes:00}min"
        ElseIf sp.TotalMinutes >= 1 Then
            Return $"{Math.Floor(sp.TotalMinutes):0}min"
        Else
            ' Below one minute, only the whole Seconds component is shown, so an average of 59.8
            ' seconds displays as "59s".
            Return $"{sp.Seconds}s"
        End If
    End Function

    ' ============================================================
    ' GERAÇÃO DO HTML
    ' ============================================================

    Private Function H(s As String) As String
        ' Every database-derived string passes through this before entering the page, and Nothing
        ' becomes an empty string. WebUtility.HtmlEncode also escapes the single quote, which
        ' matters because the title attributes here are single-quoted.
        Return Net.WebUtility.HtmlEncode(If(s, ""))
    End Function

    Private Function GerarHtml(dados As Dictionary(Of String, LinhaFolha),
                                cnpj As String, razaoSocial As String) As String

        ' The averages start as Nothing, so an interval type with no samples stays Nothing and
        ' renders as the waiting message.
        Dim mediaMapSol As TimeSpan? = Nothing
        Dim mediaSolDown As TimeSpan? = Nothing
        Dim mediaCiclo As TimeSpan? = Nothing
        Dim qtdSolicitadas As Integer = 0
        Dim qtdBaixadas As Integer = 0
        Dim qtdMapeadas As Integer = 0
        Dim qtdAbertas As Integer = 0
        Dim qtdFechadas As Integer = 0

        CalcularMedias(dados, mediaMapSol, mediaSolDown, mediaCiclo,
                       qtdSolicitadas, qtdBaixadas, qtdMapeadas, qtdAbertas, qtdFechadas)

        ' The waiting count is requested minus downloaded. It cannot go negative, because a
        ' download is only counted when its request is counted too.
        Dim qtdAguardandoDown As Integer = qtdSolicitadas - qtdBaixadas
        ' VB's / is floating-point division, so 2 downloaded of 3 requested gives 66.67, formatted
        ' as "67%". With no requests the card shows a dash instead of dividing by zero.
        Dim pctConclusao As String = If(qtdSolicitadas > 0,
            $"{qtdBaixadas * 100 / qtdSolicitadas:0}%", "—")

        ' Grid rows cover only years present in the data, in ascending order; a year with no
        ' competences gets no row, even when it lies between other years.
        Dim anosPresentes = dados.Values.Select(Function(l) l.Ano).Distinct().OrderBy(Function(a) a).ToList()
        ' Thirteen headers, January through December plus the thirteenth-month payroll, matching
        ' the month loop from 1 to 13 below.
        Dim mesNomes = New String() {"JAN", "FEV", "MAR", "ABR", "MAI", "JUN",
                                     "JUL", "AGO", "SET", "OUT", "NOV", "DEZ", "13º"}

        '=====================================================================
        ' MONTAGEM DO HTML
        '=====================================================================
        Dim s As New StringBuilder()

        ' The page is self-contained: styles are inline, and no scripts or external resources are
        ' referenced.
        s.AppendLine("<!DOCTYPE html><html lang='pt-BR'><head><meta charset='utf-8'>")
        s.AppendLine($"<title>Solicitações — {H(razaoSocial)}</title>")
        s.AppendLine("<style>")
        s.AppendLine("
:root{--bg:#141414;--card:#1f1f1f;--borda:#2e2e2e;--tx:#e8e8e8;--mut:#8f8f8f;
      --verm:#b22222;--vermCl:#e05252;
      --azul:#2d7ff9;--verde:#22a55a;--laranja:#e08a0b;--cinza:#3a3a3a;}
*{box-sizing:border-box;font-family:'Segoe UI',Arial,sans-serif;}
body{background:var(--bg);color:var(--tx);margin:0;padding:26px 32px;}
h1{font-size:23px;margin:0 0 2px;color:#fff;}
.sub{color:var(--mut);font-size:13px;margin-bottom:20px;}
.cards{display:flex;gap:12px;flex-wrap:wrap;margin-bottom:12px;}
.card{background:var(--card);border:1px solid var(--borda);border-radius:10px;
      padding:12px 18px;min-width:172px;flex:1;box-shadow:0 2px 6px rgba(0,0,0,.35);}
.card .t{font-size:10px;letter-spacing:.9px;color:var(--vermCl);font-weight:700;
         text-transform:uppercase;}
.card .v{font-size:24px;font-weight:700;margin-top:3px;color:#fff;line-height:1.15;}
.card .d{font-size:11px;color:var(--mut);margin-top:2px;}
.card.b1{border-bottom:3px solid var(--azul);}
.card.b2{border-bottom:3px solid var(--verde);}
.card.b3{border-bottom:3px solid var(--laranja);}
.card.b4{border-bottom:3px solid var(--verm);}
.card.b5{border-bottom:3px solid var(--cinza);}
.painel{background:var(--card);border:1px solid var(--borda);border-radius:10px;
        padding:16px 20px;box-shadow:0 2px 6px rgba(0,0,0,.35);margin-top:8px;}
.painel .cab{display:flex;justify-content:space-between;align-items:center;
             margin-bottom:12px;flex-wrap:wrap;gap:8px;}
.painel .tit{font-size:12px;letter-spacing:1px;color:var(--vermCl);font-weight:700;
             text-transform:uppercase;}
.leg{font-size:12px;color:var(--tx);display:flex;gap:14px;align-items:center;
     flex-wrap:wrap;}
.leg span{display:inline-flex;align-items:center;gap:5px;}
.leg i{width:11px;height:11px;border-radius:3px;display:inline-block;}
table{border-collapse:separate;border-spacing:5px;width:100%;}
th{font-size:11px;letter-spacing:.6px;color:var(--vermCl);font-weight:700;}
td.ano{font-size:13px;font-weight:600;color:#fff;padding-right:6px;
       white-space:nowrap;}
.cel{border-radius:7px;padding:6px 4px;text-align:center;min-width:82px;
     font-size:11px;line-height:1.35;cursor:default;}
.cel .num{font-weight:700;font-size:12px;letter-spacing:.3px;}
.cel .dt{font-size:10px;opacity:.9;}
.cel.baixada{background:var(--verde);color:#fff;}
.cel.solicitada{background:var(--azul);color:#fff;}
.cel.particao{background:var(--laranja);color:#fff;}
.cel.mapeada{background:var(--cinza);color:#c9c9c9;}
.cel.vazia{background:#1a1a1a;border:1px solid var(--borda);color:#4d4d4d;}
")
        s.AppendLine("</style></head><body>")

        s.AppendLine($"<h1>{H(razaoSocial)}</h1>")
        ' The generation time comes from the local clock at render time, not from any database
        ' value.
        s.AppendLine($"<div class='sub'>Ciclo de Solicitações de Download — CNPJ {H(cnpj)} — gerado em {Date.Now:dd/MM/yyyy HH:mm}</div>")

        ' ---- Cards principais ----
        s.AppendLine("<div class='cards'>")
        ' Open and closed counts come only from Situacao substring matching, so their sum can be
        ' below the mapped total.
        s.AppendLine($"<div class='card b5'><div class='t'>Competências Mapeadas</div><div class='v'>{qtdMapeadas}</div><div class='d'>{qtdAbertas} aberta(s) · {qtdFechadas} fechada(s)</div></div>")
        s.AppendLine($"<div class='card b1'><div class='t'>Solicitações Realizadas</div><div class='v'>{qtdSolicitadas}</div><div class='d'>pedidos enviados ao portal</div></div>")
        s.AppendLine($"<div class='card b3'><div class='t'>Aguardando Download</div><div class='v'>{qtdAguardandoDown}</div><div class='d'>solicitadas sem arquivo baixado</div></div>")
        s.AppendLine($"<div class='card b2'><div class='t'>Downloads Concluídos</div><div class='v'>{qtdBaixadas}</div><div class='d'>arquivos baixados</div></div>")
        s.AppendLine($"<div class='card b4'><div class='t'>Conclusão do Ciclo</div><div class='v'>{pctConclusao}</div><div class='d'>baixadas / solicitadas</div></div>")
        s.AppendLine("</div>")

        ' ---- Cards de tempo ----
        s.AppendLine("<div class='cards'>")
        ' Each average can rest on a different number of samples, because the three lists in
        ' CalcularMedias fill independently.
        s.AppendLine($"<div class='card b4'><div class='t'>Mapeamento → Solicitação</div><div class='v'>{FormatarTempoKpi(mediaMapSol)}</div><div class='d'>tempo médio (processos concluídos)</div></div>")
        s.AppendLine($"<div class='card b4'><div class='t'>Solicitação → Download</div><div class='v'>{FormatarTempoKpi(mediaSolDown)}</div><div class='d'>tempo médio (processos concluídos)</div></div>")
        s.AppendLine($"<div class='card b4'><div class='t'>Ciclo Completo</div><div class='v'>{FormatarTempoKpi(mediaCiclo)}</div><div class='d'>mapeamento → download (média)</div></div>")
        s.AppendLine("</div>")

        ' ---- Painel de competências ----
        s.AppendLine("<div class='painel'><div class='cab'>")
        s.AppendLine("<div class='tit'>&#128197;&nbsp; Mapa de Solicitações por Competência</div>")
        ' The legend swatches reuse the same CSS variables as the cell classes, so a palette
        ' change updates both together.
        s.AppendLine("<div class='leg'>" &
                    "<span><i style='background:var(--azul)'></i>Solicitada</span>" &
                    "<span><i style='background:var(--verde)'></i>Baixada</span>" &
                    "<span><i style='background:var(--laranja)'></i>Particionada</span>" &
                    "<span><i style='background:var(--cinza)'></i>Mapeada s/ pedido</span>" &
                    "<span><i style='background:#1a1a1a;border:1px solid var(--borda)'></i>Sem dados</span></div>")
        s.AppendLine("</div>")

        s.AppendLine("<table><tr><th></th>")
        For Each nm In mesNomes : s.AppendLine($"<th>{nm}</th>") : Next
        s.AppendLine("</tr>")

        For Each ano In anosPresentes
            s.AppendLine($"<tr><td class='ano'>{ano}</td>")
            ' Every year row gets all 13 columns; keys missing from the dictionary render as the
            ' empty 'vazia' cell.
            For mes = 1 To 13
                Dim key As String = $"{ano}|{mes}"
                If Not dados.ContainsKey(key) Then
                    s.AppendLine("<td><div class='cel vazia'>—</div></td>")
                Else
                    s.AppendLine($"<td>{CelulaHtml(dados(key))}</td>")
                End If
            Next
            s.AppendLine("</tr>")
        Next
        s.AppendLine("</table></div>") ' fecha painel

        s.AppendLine("</body></html>")
        Return s.ToString()
    End Function

    Private Function CelulaHtml(l As LinhaFolha) As String

        If l.Particoes.Count > 0 Then
            ' For example, 3 partitions with 2 requested and 1 downloaded show "S: 2/3" and "D:
            ' 1/3".
            Dim qtdBaixadas = l.Particoes.Where(Function(p) p.DataDownload.HasValue).Count()
            Dim qtdSolicitadas = l.Particoes.Where(Function(p) p.DataSolicitacao.HasValue).Count()

            Dim sbTip As New StringBuilder()
            For Each p In l.Particoes
                ' Builds one tooltip line per partition, in list order: the period as day/month,
                ' then the request number and request and download dates when present.
                sbTip.Append($"{p.DataInicio:dd/MM} a {p.DataFim:dd/MM}: ")
                sbTip.Append(If(String.IsNullOrEmpty(p.NumSolicitacao), "s/ nº", "nº " & p.NumSolicitacao))
                sbTip.Append(If(p.DataSolicitacao.HasValue, $" | S: {p.DataSolicitacao:dd/MM/yy}", " | não solicitada"))
                sbTip.Append(If(p.DataDownload.HasValue, $" | D: {p.DataDownload:dd/MM/yy}", ""))
                sbTip.AppendLine()
            Next

            ' The cell is green 'baixada' only when every partition is downloaded; with 2 of 3
            ' downloaded it stays orange 'particao'.
            Dim cls = If(qtdBaixadas = l.Particoes.Count AndAlso qtdBaixadas > 0, "baixada", "particao")
            ' The whole tooltip is HTML-encoded once, so request numbers containing quotes or
            ' angle brackets cannot break the attribute.
            Return $"<div class='cel {cls}' title='{H(sbTip.ToString())}'>" &
                   $"<div class='num'>{l.Particoes.Count} part.</div>" &
                   $"<div class='dt'>S: {qtdSolicitadas}/{l.Particoes.Count}</div>" &
                   $"<div class='dt'>D: {qtdBaixadas}/{l.Particoes.Count}</div></div>"

        Else
            ' For a competence without partitions, the cell state comes from its own dates:
            ' download takes precedence over request, and mapped-only is the fallback.
            Dim pedido = If(String.IsNullOrEmpty(l.NumSolicitacao), "—", l.NumSolicitacao)
            ' vbLf separates tooltip lines, and the creation line is omitted when DataCriacao is
            ' NULL.
            Dim tip As String = $"Situação da folha: {l.Situacao}" & If(l.DataCriacao.HasValue, $"{vbLf}Mapeada em: {l.DataCriacao:dd/MM/yyyy HH:mm}", "")

            ' A download date alone selects the green cell even when DataSolicitacao is Nothing;
            ' that nullable then formats as an empty string after "S:".
            If l.DataDownload.HasValue Then
                Return $"<div class='cel baixada' title='{H(tip)}'>" &
                       $"<div class='num'>{H(pedido)}</div>" &
                       $"<div class='dt'>S: {l.DataSolicitacao:dd/MM/yy}</div>" &
                       $"<div class='dt'>D: {l.DataDownload:dd/MM/yy}</div></div>"
            ElseIf l.DataSolicitacao.HasValue Then
                Return $"<div class='cel solicitada' title='{H(tip)}'>" &
                       $"<div class='num'>{H(pedido)}</div>" &
                       $"<div class='dt'>S: {l.DataSolicitacao:dd/MM/yy}</div>" &
                       "<div class='dt'>aguard. download</div></div>"
            Else
                ' With neither date set, the cell shows the raw Situacao, or a dash when it is
                ' empty.
                Return $"<div class='cel mapeada' title='{H(tip)}'>" &
                       $"<div class='num'>{H(If(String.IsNullOrEmpty(l.Situacao), "—", l.Situacao))}</div>" &
                       "<div class='dt'>sem solicitação</div></div>"
            End If
        End If
    End Function

End Module
