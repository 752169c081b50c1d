Imports System.Data
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient

''' <summary>
''' Gera o .xlsx da DCTF Web a partir do que o ImportadorXmlDctfWeb gravou
''' (DctfWebXmlDeclaracoes + DctfWebXmlCreditos), filtrado pelo CNPJ solicitado.
''' </summary>
Public Class ExportadorExcelDctfWeb

    ''' <summary>
    ''' Target database for both queries; it must already hold the declaration and credit tables,
    ''' since nothing here creates them.
    ''' </summary>
    Public Property ConnString As String = ""
    Public Property CaminhoArquivo As String = ""
    Public Property FiltroCnpj As String = ""
    Public Property AbrirAposGerar As Boolean = False
    Public Property LogCallback As Action(Of String) = Nothing

    Private Sub Log(msg As String)
        LogCallback?.Invoke(msg)
    End Sub

    ''' <summary>Caminho gravado, ou "" quando não há dados ou deu erro (detalhe no log).</summary>
    Public Function Executar() As String
        ' Digits only, so "12.345.678/0001-90" and "12345678000190" give the same filter; both
        ' queries strip '.', '/' and '-' from the stored InscContrib too, and an empty filter
        ' makes the "@f = ''" branch match every contributor.
        Dim f As String = RpaPastas.SomenteDigitos(FiltroCnpj)
        Try
            Using wb As New XLWorkbook()
                Dim qtd As Integer
                Using cn As New SqlConnection(ConnString)
                    cn.Open()
                    ' Only this count decides whether the file is written. The LEFT JOIN keeps a
                    ' declaration with no credits, whose sums come out NULL. PerApuracao is stored
                    ' as MMYYYY, so "032024" shows as "03/2024", and ordering by year then month
                    ' descending lists the newest period first.
                    qtd = PreencherAba(wb, cn, "Declaracoes",
                        "SELECT d.InscContrib AS [CNPJ], d.NomeContribuinte AS [Contribuinte], " &
                        "CONCAT(LEFT(d.PerApuracao,2),'/',SUBSTRING(d.PerApuracao,3,4)) AS [Período], d.NumRecibo AS [Recibo], " &
                        "SUM(c.CtValor) AS [Valor Apurado], SUM(c.SaldoAPagar) AS [Saldo a Pagar], d.Arquivo, d.ImportadoEm AS [Importado em] " &
                        "FROM dbo.DctfWebXmlDeclaracoes d LEFT JOIN dbo.DctfWebXmlCreditos c ON c.XmlId = d.Id " &
                        "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(d.InscContrib,''),'.',''),'/',''),'-','') = @f) " &
                        "GROUP BY d.Id, d.InscContrib, d.NomeContribuinte, d.PerApuracao, d.NumRecibo, d.Arquivo, d.ImportadoEm " &
                        "ORDER BY d.InscContrib, SUBSTRING(d.PerApuracao,3,4) DESC, LEFT(d.PerApuracao,2) DESC", f)
                    ' The INNER JOIN gives one row per credit, and its row count is discarded.
                    PreencherAba(wb, cn, "Creditos",
                        "SELECT d.InscContrib AS [CNPJ], CONCAT(LEFT(d.PerApuracao,2),'/',SUBSTRING(d.PerApuracao,3,4)) AS [Período], " &
                        "d.NumRecibo AS [Recibo], c.CodReceita AS [Cód Receita], c.CtDescricaoTributo AS [Tributo], " &
                        "c.CtValor AS [Valor Apurado], c.SaldoAPagar AS [Saldo a Pagar] " &
                        "FROM dbo.DctfWebXmlCreditos c INNER JOIN dbo.DctfWebXmlDeclaracoes d ON d.Id = c.XmlId " &
                        "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(d.InscContrib,''),'.',''),'/',''),'-','') = @f) " &
                        "ORDER BY d.InscContrib, SUBSTRING(d.PerApuracao,3,4) DESC, LEFT(d.PerApuracao,2) DESC, c.CodReceita", f)
                End Using

                ' With no declarations the in-memory workbook is dropped unsaved; leaving the
                ' Using blocks disposes it and the connection.
                If qtd = 0 Then
                    Log($"Nenhuma declaração importada para o CNPJ {f} — planilha não gerada.")
                    Return ""
                End If
                ' Errors thrown while saving, such as the target being open elsewhere, fall into
                ' the Catch below and also return "".
                wb.SaveAs(CaminhoArquivo)
            End Using
        Catch ex As Exception
            Log("[ERRO] Excel DCTF Web: " & ex.Message)
            Return ""
        End Try

        Log("Excel gerado: " & CaminhoArquivo)
        If AbrirAposGerar Then
            ' O arquivo já está gravado; sem programa associado a .xlsx, só não abre.
            Try
                ' Shell execution is needed so the .xlsx opens with its associated program rather
                ' than being started as an executable.
                Process.Start(New ProcessStartInfo(CaminhoArquivo) With {.UseShellExecute = True})
            Catch
            End Try
        End If
        Return CaminhoArquivo
    End Function

    ''' <summary>Preenche a aba e devolve o número de linhas.</summary>
    Private Function PreencherAba(wb As XLWorkbook, cn As SqlConnection,
                                  nomeAba As String, sql As String, filtro As String) As Integer
        ' Column types come from the SQL result, and the formatting loop below depends on them:
        ' DATETIME becomes Date and SUM or DECIMAL becomes Decimal.
        Dim dt As New DataTable()
        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@f", filtro)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Dim ws = wb.Worksheets.Add(nomeAba)
        ' The query's column aliases become the header row, and the sheet name is reused as the
        ' Excel table name.
        ws.Cell(1, 1).InsertTable(dt, nomeAba, True).Theme = XLTableTheme.TableStyleMedium2
        ' DataTable columns are 0-based and sheet columns 1-based, hence c + 1.
        For c = 0 To dt.Columns.Count - 1
            If dt.Columns(c).DataType Is GetType(Date) Then
                ws.Column(c + 1).Style.DateFormat.Format = "dd/mm/yyyy"
            ElseIf dt.Columns(c).DataType Is GetType(Decimal) OrElse dt.Columns(c).DataType Is GetType(Double) Then
                ws.Column(c + 1).Style.NumberFormat.Format = "#,##0.00"
            End If
        Next
        ' Widths are measured only over rows 1 to 12, the header plus the first eleven data rows.
        ws.Columns().AdjustToContents(1, 12)
        ws.SheetView.FreezeRows(1)
        ' Data rows only, without the header.
        Return dt.Rows.Count
    End Function

End Class
