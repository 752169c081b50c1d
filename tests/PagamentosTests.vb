Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient

''' <summary>
''' Pagamentos module jobs through the program's classes, on receipt PDFs the tests write and a
''' fresh catalog of the SQL Server stand-in.
''' </summary>
Public Class PagamentosTests
    Inherits BancoTeste

    ' Catálogo do módulo (o do AxPagamentos); o Data Source nunca é contatado pelo stand-in.
    Private Const cs As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=x;"

    ''' <summary>
    ''' The tests hand this masked form to the conciliator and the exporter, while the importer
    ''' filter and the inserted payment rows use the same 14 digits without punctuation, so those
    ''' lookups have to match across both forms.
    ''' </summary>
    Private Const Cnpj As String = "12.345.678/0001-95"
    ''' <summary>
    ''' N1 and N2 differ only in the last digit; N2 is the receipt that never gets a payment row
    ''' until the repair test rebuilds one.
    ''' </summary>
    Private Const N1 As String = "07201234567890123", N2 As String = "07201234567890124"

    ''' <summary>A receipt folder: two of <see cref="Cnpj"/>, one of another CNPJ, one with no number.</summary>
    Private Shared Function PastaComprovantes() As String
        ' Each call makes a new folder, so a second import reads four fresh files with the same
        ' numbers.
        Dim p = PdfTeste.PastaNova()
        PdfTeste.Gravar(Path.Combine(p, "a.pdf"), LeitoresPdfTests.LinhasComprovante(Cnpj, N1))
        PdfTeste.Gravar(Path.Combine(p, "b.pdf"), LeitoresPdfTests.LinhasComprovante(Cnpj, N2))
        ' This receipt has another CNPJ, so the filter drops it and the log names it as [IGNORADO]
        ' by number.
        PdfTeste.Gravar(Path.Combine(p, "c.pdf"), LeitoresPdfTests.LinhasComprovante("98.765.432/0001-10", "07201234567890999"))
        ' This receipt is for the filtered CNPJ but has no document number, so it is skipped and
        ' logged as [PULADO] by file name.
        PdfTeste.Gravar(Path.Combine(p, "d.pdf"), LeitoresPdfTests.LinhasComprovante(Cnpj, "sem-numero"))
        Return p
    End Function

    ''' <summary>
    ''' Runs one import and checks that exactly N1 and N2 came back, then returns the importer so
    ''' the caller can read its counters.
    ''' </summary>
    Private Shared Function Importar(log As List(Of String)) As ImportadorComprovantePdf
        Dim imp As New ImportadorComprovantePdf With {.ConnString = cs, .FiltroCnpj = "12345678000195", .LogCallback = AddressOf log.Add}
        ' Sorting removes any dependence on the order in which the folder's files are listed.
        Assert.Equal({N1, N2}, imp.Executar(PastaComprovantes()).Select(Function(c) c.NumeroDocumento).OrderBy(Function(n) n))
        Return imp
    End Function

    <Fact>
    Public Sub ImportaSoOsComprovantesDoCnpjComNumero()
        Dim log As New List(Of String)
        Dim imp = Importar(log)

        Assert.Equal(2, imp.TotalNoBanco)
        Assert.Contains(log, Function(l) l.Contains("[IGNORADO] 07201234567890999"))
        Assert.Contains(log, Function(l) l.Contains("[PULADO] d.pdf"))
        ' Two receipts built by the same line generator give four item rows, so each receipt has
        ' two items.
        Assert.Equal(4, CInt(Escalar(cs, "SELECT COUNT(*) FROM dbo.ReceitaComprovanteItens")))
        ' Reimportar não duplica (UPSERT por NumeroDocumento).
        Importar(log)
        Assert.Equal(2, CInt(Escalar(cs, "SELECT COUNT(*) FROM dbo.ReceitaComprovantes")))
        Assert.Equal(4, CInt(Escalar(cs, "SELECT COUNT(*) FROM dbo.ReceitaComprovanteItens")))
    End Sub

    <Fact>
    Public Sub ExcelTemAbasComprovantesEItensComOsValores()
        Importar(New List(Of String))
        Dim xlsx = Path.Combine(PdfTeste.PastaNova(), "c.xlsx")
        ' The export is filtered by the masked CNPJ, while the importer was filtered by the bare
        ' digits.
        Call New ExportadorExcelComprovantes With {.ConnString = cs}.Executar(xlsx, Cnpj)

        Using wb As New XLWorkbook(xlsx)
            Assert.Equal({"Comprovantes", "Itens"}, wb.Worksheets.Select(Function(w) w.Name))
            Dim ws = wb.Worksheet("Comprovantes")
            ' One header row plus one row per receipt: 1 + 2 = 3.
            Assert.Equal(3, ws.LastRowUsed().RowNumber())
            Assert.Equal(N1, ws.Cell(2, 1).GetString())
            ' Columns 2, 3, 7 and 15 hold type, CNPJ as printed on the receipt, collection date
            ' and total.
            Assert.Equal(("DARF", Cnpj, #8/16/2023#, 3052.5D), (ws.Cell(2, 2).GetString(), ws.Cell(2, 3).GetString(),
                         ws.Cell(2, 7).GetDateTime(), ws.Cell(2, 15).GetValue(Of Decimal)()))
            Dim it = wb.Worksheet("Itens")
            ' One header row plus the four items gives 5.
            Assert.Equal(5, it.LastRowUsed().RowNumber())
            ' Row 3 is N1's second item, so the sheet lists each receipt's items together in
            ' sequence order.
            Assert.Equal((N1, 2, "1138", 2052.5D), (it.Cell(3, 1).GetString(), it.Cell(3, 5).GetValue(Of Integer)(),
                         it.Cell(3, 6).GetString(), it.Cell(3, 13).GetValue(Of Decimal)()))
        End Using
    End Sub

    <Fact>
    Public Sub ConciliaContagemESomaEReparaOPagamentoFaltante()
        ' The payment inserts below need dbo.ReceitaPagamentos, so the schema is applied before
        ' importing.
        AplicarSchema(cs)
        Importar(New List(Of String))
        ' N1 tem pagamento; o pagamento 0720...777 não tem comprovante; N2 não tem pagamento.
        For Each p In {(N1, "3.052,50"), ("07201234567890777", "100,00")}
            Escalar(cs, "INSERT INTO dbo.ReceitaPagamentos (CNPJ, Pagina, Linha, NumeroDocumento, ValorTotal, CaminhoArquivo) " &
                        "VALUES (@p0, 1, 1, @p1, @p2, @p3)", "12345678000195", p.Item1, p.Item2, Path.Combine(Path.GetTempPath(), "nao-existe.pdf"))
        Next
        Dim log As New List(Of String)
        Dim r = New ConciliadorPagamentosComprovantes With {.ConnString = cs, .LogCallback = AddressOf log.Add}.Executar(Cnpj)

        ' Payments: 2 rows, 3052.50 + 100.00 = 3152.50; receipts: 2 × 3052.50 = 6105. The counts
        ' agree (2 = 2) even though the two sets differ, while the sums do not.
        Assert.Equal((2, 3152.5D, 2, 6105D, True, False), (r.QtdArquivosPagamentos, r.SomaValorPagamentos, r.QtdComprovantes,
                     r.SomaTotalComprovantes, r.ContagemConfere, r.SomaConfere))
        Assert.Equal({"07201234567890777"}, r.DocsSemComprovante)
        Assert.Equal({N2}, r.ComprovantesSemPagamento)
        Assert.Contains(log, Function(l) l.Contains("07201234567890777 → arquivo não existe no disco"))

        ' Reparo: a linha de N2 é reconstruída do comprovante e vinculada ao PDF da pasta.
        Dim pasta = PdfTeste.PastaNova()
        ' The name carries N2 without its leading zero; the stored path checked below shows the
        ' repair still links this file to N2.
        Dim pdf = Path.Combine(pasta, "PAG_3_7201234567890124.pdf")
        ' The file only needs to exist, because only its path is compared.
        File.WriteAllText(pdf, "%PDF")
        r = New ConciliadorPagamentosComprovantes With {.ConnString = cs, .RepararFaltantes = True, .PastaPdfs = pasta}.Executar(Cnpj)
        ' The rebuilt N2 row adds 3052.50: 3152.50 + 3052.50 = 6205.
        Assert.Equal((3, 6205D, True), (r.QtdArquivosPagamentos, r.SomaValorPagamentos, r.ComprovantesSemPagamento.Count = 0))
        Using cn As New SqlConnection(cs)
            cn.Open()
            Using cmd As New SqlCommand("SELECT Pagina, Linha, DataArrecadacao, CodigoReceita, PeriodoApuracao, ValorTotal, CaminhoArquivo " &
                                        "FROM dbo.ReceitaPagamentos WHERE NumeroDocumento = @d", cn)
                cmd.Parameters.AddWithValue("@d", N2)
                Using rd = cmd.ExecuteReader()
                    Assert.True(rd.Read())
                    ' The rebuilt row has Pagina and Linha 0, dd/MM/yyyy dates, receipt code 1082
                    ' and the total as pt-BR text, the same format as the inserted payments.
                    Assert.Equal("0|0|16/08/2023|1082|31/07/2023|3.052,50|" & pdf,
                                 String.Join("|", Enumerable.Range(0, 7).Select(Function(i) rd(i).ToString())))
                    ' A second row here would mean the repair inserted N2 twice.
                    Assert.False(rd.Read())
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReparoSemPdfNaPastaTiraOComprovanteDaListaSemPagamento()
        AplicarSchema(cs)
        Importar(New List(Of String))
        ' Sem pasta de PDFs as duas linhas reconstruídas ficam sem CaminhoArquivo.
        Dim r = New ConciliadorPagamentosComprovantes With {.ConnString = cs, .RepararFaltantes = True}.Executar(Cnpj)
        ' The table holds 2 rows, yet QtdArquivosPagamentos is 0, whereas the earlier test counted
        ' rows whose path pointed at a missing file. So the count depends on having a path, not on
        ' the file existing. The receipts still leave the without-payment list.
        Assert.Equal((2, 0, 0), (CInt(Escalar(cs, "SELECT COUNT(*) FROM dbo.ReceitaPagamentos")), r.QtdArquivosPagamentos,
                     r.ComprovantesSemPagamento.Count))
    End Sub

End Class
