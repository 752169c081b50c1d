' Exports the three PER/DCOMP tables (documents, credit origins and debits) to an .xlsx workbook,
' one worksheet per table. Executar reduces the optional CNPJ filter to digits and opens a single
' connection. It then calls PreencherAba three times with that connection and the same filter, and
' saves the workbook after the connection is closed. PreencherAba runs one query into a DataTable
' and lays it out as a styled Excel table with a frozen header row.
Imports System
Imports System.Data
Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient

Public Class ExportadorExcelPerdcomp

    Public Property ConnString As String = ""

    ''' <summary>Se informado (CNPJ sem formatação), filtra tudo por ele.</summary>
    Public Sub Executar(caminhoXlsx As String, Optional filtroCnpj As String = "")

        ' Keeps only the digits, so "12.345/6-7" becomes "1234567"; Nothing or a string with no
        ' digits gives "", which the queries read as "no filter".
        Dim cnpj As String = New String(If(filtroCnpj, "").Where(AddressOf Char.IsDigit).ToArray())

        Using wb As New XLWorkbook()
            Using cn As New SqlConnection(ConnString)
                cn.Open()

                ' With @f empty every document is returned. Otherwise the stored CNPJ has '.', '/'
                ' and '-' stripped before it is compared with the digits, so formatted and
                ' unformatted values both match. A NULL CNPJ becomes '' and shows up only in the
                ' unfiltered export.
                PreencherAba(wb, cn, "Documentos",
                    "SELECT NumeroPerdcomp AS [Nº PER/DCOMP], CnpjContribuinte AS [CNPJ], " &
                    "VersaoLayout AS [Versão], NomeEmpresarial AS [Nome Empresarial], " &
                    "DataCriacao AS [Data Criação], DataTransmissao AS [Data Transmissão], " &
                    "TipoDocumento AS [Tipo Documento], TipoCredito AS [Tipo Crédito], " &
                    "Retificador, NumeroPerdcompRetificado AS [Nº Retificado], " &
                    "InformadoOutroPerdcomp AS [Outro PER/DCOMP], " &
                    "NumeroPerdcompInicial AS [Nº PER/DCOMP Inicial], " &
                    "SelicAcumulada AS [Selic %], " &
                    "ValorOriginalCreditoInicial AS [Crédito Inicial], " &
                    "CreditoOriginalDataEntrega AS [Crédito na Entrega], " &
                    "CreditoAtualizado AS [Crédito Atualizado], " &
                    "TotalDebitosDocumento AS [Débitos do Doc], " &
                    "TotalCreditoOrigUtilizado AS [Crédito Utilizado], " &
                    "SaldoCreditoOriginal AS [Saldo Crédito], " &
                    "TotalGeralDebitos AS [TOTAL Ficha], ArquivoPdf AS [Arquivo], " &
                    "DataImportacao AS [Importado em] " &
                    "FROM dbo.PerdcompDocumentos " &
                    "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(CnpjContribuinte,''),'.',''),'/',''),'-','') = @f) " &
                    "ORDER BY DataTransmissao DESC, NumeroPerdcomp", cnpj)

                ' The inner join ties each origin to its document, so the CNPJ filter is applied
                ' to the parent document's CNPJ. Rows are grouped by document and kept in their
                ' parsed order.
                PreencherAba(wb, cn, "OrigensCredito",
                    "SELECT d.NumeroPerdcomp AS [Nº PER/DCOMP], d.CnpjContribuinte AS [CNPJ], " &
                    "o.Sequencia AS [Seq], o.PeriodoApuracao AS [Período Apuração], " &
                    "o.NumeroDocArrecadacao AS [Doc Arrecadação], o.CnpjPagamento AS [CNPJ Pagamento], " &
                    "o.CodigoReceita AS [Cód Receita], o.DataArrecadacao AS [Data Arrecadação], " &
                    "o.ValorPrincipal AS [Principal], o.ValorMulta AS [Multa], " &
                    "o.ValorJuros AS [Juros], o.ValorTotal AS [Total] " &
                    "FROM dbo.PerdcompOrigensCredito o " &
                    "INNER JOIN dbo.PerdcompDocumentos d ON d.Id = o.DocumentoId " &
                    "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(d.CnpjContribuinte,''),'.',''),'/',''),'-','') = @f) " &
                    "ORDER BY d.NumeroPerdcomp, o.Sequencia", cnpj)

                ' Same join and filter as the origins sheet, here over the debit rows.
                PreencherAba(wb, cn, "Debitos",
                    "SELECT d.NumeroPerdcomp AS [Nº PER/DCOMP], d.CnpjContribuinte AS [CNPJ], " &
                    "b.Sequencia AS [Seq], b.GrupoDebito AS [Débito], b.GrupoTributo AS [Grupo Tributo], " &
                    "b.CodigoReceitaDenominacao AS [Cód Receita/Denominação], " &
                    "b.PeriodoApuracao AS [Período Apuração], b.Periodicidade, " &
                    "b.DataVencimento AS [Vencimento], b.ReciboDctfweb AS [Recibo DCTFWeb], " &
                    "b.DataTransmissaoDctfweb AS [Transm DCTFWeb], b.CategoriaDctfweb AS [Categoria], " &
                    "b.PeriodoApuracaoDctfweb AS [PA DCTFWeb], " &
                    "b.ValorPrincipal AS [Principal], b.ValorMulta AS [Multa], " &
                    "b.ValorJuros AS [Juros], b.ValorTotal AS [Total] " &
                    "FROM dbo.PerdcompDebitos b " &
                    "INNER JOIN dbo.PerdcompDocumentos d ON d.Id = b.DocumentoId " &
                    "WHERE (@f = '' OR REPLACE(REPLACE(REPLACE(ISNULL(d.CnpjContribuinte,''),'.',''),'/',''),'-','') = @f) " &
                    "ORDER BY d.NumeroPerdcomp, b.Sequencia", cnpj)
            End Using

            ' Runs only after all three queries have succeeded. An exception in any of them leaves
            ' the Using blocks before this line, so no file is written.
            wb.SaveAs(caminhoXlsx)
        End Using
    End Sub

    ''' <summary>
    ''' Each call adds a new worksheet and table, both named nomeAba, so the names passed by
    ''' Executar must differ from one another.
    ''' </summary>
    Private Sub PreencherAba(wb As XLWorkbook, cn As SqlConnection,
                             nomeAba As String, sql As String, filtro As String)
        Dim dt As New DataTable()
        Using cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@f", filtro)
            ' The connection is already open, so Fill uses it as it is and leaves it open for the
            ' next sheet.
            Using da As New SqlDataAdapter(cmd) : da.Fill(dt) : End Using
        End Using

        Dim ws As IXLWorksheet = wb.Worksheets.Add(nomeAba)
        ' The DataTable's column names, taken from the SQL aliases, become the header row of an
        ' Excel table anchored at A1.
        ws.Cell(1, 1).InsertTable(dt, nomeAba, True).Theme = XLTableTheme.TableStyleMedium2

        ' DataTable columns are zero-based and worksheet columns are one-based, and the table
        ' starts in column A, so column i lands in sheet column i + 1.
        For i As Integer = 0 To dt.Columns.Count - 1
            Dim c As DataColumn = dt.Columns(i)
            ' SQL DATE and DATETIME columns arrive as DateTime, so dates are shown day-first, and
            ' the time part of DataImportacao is not displayed.
            If c.DataType Is GetType(DateTime) Then
                ws.Column(i + 1).Style.DateFormat.Format = "dd/mm/yyyy"
            ElseIf c.DataType Is GetType(Decimal) Then
                ' DECIMAL columns arrive as Decimal and are shown with two places and thousands
                ' grouping.
                ws.Column(i + 1).Style.NumberFormat.Format = "#,##0.00"
            End If
        Next

        ws.Columns().AdjustToContents(1, 12)
        ' Keeps the header row visible while scrolling through long sheets.
        ws.SheetView.FreezeRows(1)
    End Sub

End Class
