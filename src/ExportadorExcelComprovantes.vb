Imports Microsoft.Data.SqlClient
Imports ClosedXML.Excel

Public Class ExportadorExcelComprovantes
    Public Property ConnString As String = ""

    ''' <summary>Gera um .xlsx espelho das tabelas ReceitaComprovantes +
    ''' ReceitaComprovanteItens, com o mesmo filtro de CNPJ da importação.</summary>
    Public Sub Executar(caminhoXlsx As String, Optional filtroCnpj As String = "")
        ' Keeps only digits, so "12.345.678/0001-90" becomes "12345678000190". Appending "" turns
        ' Nothing into "", and @f = '' then disables the filter.
        Dim f As String = New String((filtroCnpj & "").Where(AddressOf Char.IsDigit).ToArray())

        Using wb As New XLWorkbook()
            Using cn As New SqlConnection(ConnString)
                cn.Open()
                ' The SQL strips '.', '/' and '-' from the stored CNPJ so formatted and bare
                ' values both match the digits-only filter. The column aliases become the sheet's
                ' header text.
                PreencherAba(wb, cn, "Comprovantes",
                    "SELECT NumeroDocumento AS [Nº Documento], ISNULL(TipoGuia,'') AS [Tipo], CNPJ, RazaoSocial AS [Razão Social], " &
                    "PeriodoApuracao AS [Período Apuração], DataVencimento AS [Vencimento], DataArrecadacao AS [Data Arrecadação], " &
                    "BancoCodigo AS [Cód Banco], BancoNome AS [Banco], Agencia AS [Agência], Estabelecimento, " &
                    "TotalPrincipal AS [Principal], TotalMulta AS [Multa], TotalJuros AS [Juros], TotalGeral AS [Total], " &
                    "ValorReservado AS [Reservado/Restituído], Referencia AS [Referência], " &
                    "EmitidoEm AS [Comprovante Emitido em], CodigoControle AS [Código de Controle], ArquivoPdf AS [Arquivo] " &
                    "FROM dbo.ReceitaComprovantes " &
                    "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(CNPJ,''),'.',''),'/',''),'-','') = @f) " &
                    "ORDER BY DataArrecadacao DESC, NumeroDocumento", f)
                ' Items are joined to their receipt so the same CNPJ filter and date order apply,
                ' with Sequencia keeping each document's items in order.
                PreencherAba(wb, cn, "Itens",
                    "SELECT c.NumeroDocumento AS [Nº Documento], c.CNPJ, c.DataArrecadacao AS [Data Arrecadação], " &
                    "c.PeriodoApuracao AS [Período Apuração], i.Sequencia AS [Seq], " &
                    "i.CodigoReceita AS [Cód Receita], i.Descricao AS [Descrição], i.VariacaoCodigo AS [Var], i.VariacaoDescricao AS [Variação], " &
                    "i.ValorPrincipal AS [Principal], i.ValorMulta AS [Multa], i.ValorJuros AS [Juros], i.ValorTotal AS [Total] " &
                    "FROM dbo.ReceitaComprovanteItens i " &
                    "INNER JOIN dbo.ReceitaComprovantes c ON c.Id = i.ComprovanteId " &
                    "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(c.CNPJ,''),'.',''),'/',''),'-','') = @f) " &
                    "ORDER BY c.DataArrecadacao DESC, c.NumeroDocumento, i.Sequencia", f)
            End Using
            wb.SaveAs(caminhoXlsx)
        End Using
    End Sub

    Private Sub PreencherAba(wb As XLWorkbook, cn As SqlConnection,
                             nomeAba As String, sql As String, filtro As String)
        Dim dt As New DataTable()
        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@f", filtro)
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Dim ws = wb.Worksheets.Add(nomeAba)
        ' The sheet name is reused as the table name, and True writes the DataTable column names
        ' as the header row.
        ws.Cell(1, 1).InsertTable(dt, nomeAba, True).Theme = XLTableTheme.TableStyleMedium2
        ' Formatos numéricos amigáveis (valor, data)
        For c = 0 To dt.Columns.Count - 1
            ' Worksheet columns are 1-based while DataTable columns are 0-based, hence c + 1.
            ' Columns of other types keep the default format.
            If dt.Columns(c).DataType Is GetType(Date) Then
                ws.Column(c + 1).Style.DateFormat.Format = "dd/mm/yyyy"
            ElseIf dt.Columns(c).DataType Is GetType(Decimal) Then
                ws.Column(c + 1).Style.NumberFormat.Format = "#,##0.00"
            End If
        Next
        ' The Int32 overload measures widths only from rows 1 to 12, meaning the header plus the
        ' first eleven data rows.
        ws.Columns().AdjustToContents(1, 12)
        ws.SheetView.FreezeRows(1)
    End Sub
End Class
