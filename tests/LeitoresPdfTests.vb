''' <summary>
''' The two PDF readers on PDFs written line by line in the layouts their regexes parse.
''' </summary>
Public Class LeitoresPdfTests

    ''' <summary>A receipt in the layout LeitorComprovantePdf reads; the CNPJ and number vary.</summary>
    Public Shared Function LinhasComprovante(cnpj As String, numero As String) As String()
        ' Lines follow the receipt's reading order: each label line is followed by its values
        ' line, and item rows use "-" for an empty column. The final dotted line is the one read
        ' as the control code.
        Return {
            "Comprovante de Arrecadação",
            "Emissão e Pagamento – arrecadação de DARF",
            "CNPJ Razão Social",
            cnpj & " EMPRESA TESTE LTDA",
            "Período de Apuração Data de Vencimento Número do Documento",
            "31/07/2023 18/08/2023 " & numero,
            "Banco Data de Arrecadação",
            "001 - BANCO DO BRASIL S.A. 16/08/2023",
            "Agência Estabelecimento Valor Reservado Referência",
            "0036 2200862 201,80 Marcado - DES",
            "Código Denominação Principal Multa Juros Total",
            "1082 CP SEGURADOS - 1.000,00 - - 1.000,00",
            "1138 CP PATRONAL 2.000,00 40,00 12,50 2.052,50",
            "01 - Competência",
            "Totais 3.000,00 40,00 12,50 3.052,50",
            "Comprovante emitido às 16:42:53 de 16/08/2023",
            "0d84.433f.fb21.81f2.8044.b0d2.20a6.8f8d"}
    End Function

    <Fact>
    Public Sub Comprovante_LeCabecalhoBancoItensETotais()
        ' Gravar writes each string as one line of a new PDF in a fresh folder, so each test reads
        ' only its own file.
        Dim pdf = PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "c.pdf"),
                                  LinhasComprovante("12.345.678/0001-95", "07201234567890123"))
        Dim c = LeitorComprovantePdf.Ler(pdf)

        ' Expected: the guide type is the last word of the "arrecadação de" heading (DARF), and
        ' the CNPJ line splits into the formatted number and the company name after it.
        Assert.Equal(("DARF", "12.345.678/0001-95", "EMPRESA TESTE LTDA", "07201234567890123"),
                     (c.TipoGuia, c.Cnpj, c.RazaoSocial, c.NumeroDocumento))
        ' Period and due date come from the line below their labels, and the collection date from
        ' the end of the bank line, all read as dd/MM/yyyy.
        Assert.Equal({#7/31/2023#, #8/18/2023#, #8/16/2023#},
                     {c.PeriodoApuracao.Value, c.DataVencimento.Value, c.DataArrecadacao.Value})
        ' The bank line splits at " - " into code and name. In the agency line, "201,80" uses a
        ' decimal comma and becomes 201.8, and the text after it is the reference.
        Assert.Equal(("001", "BANCO DO BRASIL S.A.", "0036", "2200862", 201.8D, "Marcado - DES"),
                     (c.BancoCodigo, c.BancoNome, c.Agencia, c.Estabelecimento, c.ValorReservado.Value, c.Referencia))
        Assert.Equal(2, c.Itens.Count)
        Dim i1 = c.Itens(0), i2 = c.Itens(1)
        ' "-" nas colunas = sem valor; o traço antes do principal não fica na descrição.
        Assert.Equal((1, "1082", "CP SEGURADOS", CType(1000D, Decimal?), CType(Nothing, Decimal?), CType(1000D, Decimal?), ""),
                     (i1.Sequencia, i1.CodigoReceita, i1.Descricao, i1.ValorPrincipal, i1.ValorMulta, i1.ValorTotal, i1.VariacaoCodigo))
        ' Items are numbered by position. The "01 - Competência" line after the second item
        ' becomes that item's variation code and description, while the first item's variation
        ' code stays empty.
        Assert.Equal((2, "1138", 40D, 12.5D, 2052.5D, "01", "Competência"),
                     (i2.Sequencia, i2.CodigoReceita, i2.ValorMulta.Value, i2.ValorJuros.Value, i2.ValorTotal.Value, i2.VariacaoCodigo, i2.VariacaoDescricao))
        ' Dots separate thousands and the comma marks decimals: "3.052,50" parses to 3052.5.
        Assert.Equal({3000D, 40D, 12.5D, 3052.5D},
                     {c.TotalPrincipal.Value, c.TotalMulta.Value, c.TotalJuros.Value, c.TotalGeral.Value})
        ' The clock time and the date in "Comprovante emitido às ... de ..." are joined into one
        ' DateTime.
        Assert.Equal(#8/16/2023 4:42:53 PM#, c.EmitidoEm.Value)
        Assert.Equal("0d84.433f.fb21.81f2.8044.b0d2.20a6.8f8d", c.CodigoControle)
        ' ArquivoPdf keeps only the file name, without the folder.
        Assert.Equal("c.pdf", c.ArquivoPdf)
    End Sub

    <Fact>
    Public Sub Comprovante_VarianteMensal_CompetenciaViraPrimeiroDiaDoMes()
        ' Only the heading and the period line are present, so the test looks only at the fields
        ' those lines feed.
        Dim pasta = PdfTeste.PastaNova()
        Dim c = LeitorComprovantePdf.Ler(PdfTeste.Gravar(Path.Combine(pasta, "m.pdf"),
            "Emissão e Pagamento – arrecadação de DAS", "07/2023 20/08/2023 07209876543210987"))
        ' A period written as MM/yyyy becomes the first day of that month: "07/2023" becomes 1
        ' July 2023.
        Assert.Equal(("DAS", CType(#7/1/2023#, Date?), CType(#8/20/2023#, Date?), "07209876543210987"),
                     (c.TipoGuia, c.PeriodoApuracao, c.DataVencimento, c.NumeroDocumento))
        ' Mês inválido: a data de vencimento e o número ficam, o período não.
        c = LeitorComprovantePdf.Ler(PdfTeste.Gravar(Path.Combine(pasta, "x.pdf"), "13/2023 20/08/2023 07209876543210987"))
        Assert.Equal((CType(Nothing, Date?), CType(#8/20/2023#, Date?), "07209876543210987"),
                     (c.PeriodoApuracao, c.DataVencimento, c.NumeroDocumento))
    End Sub

    <Fact>
    Public Sub Comprovante_SemNumeroNemCampos_NaoLancaEDeixaVazio()
        ' None of the receipt labels are present. The reader must return empty strings, no items
        ' and null totals instead of throwing.
        Dim c = LeitorComprovantePdf.Ler(PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "o.pdf"),
                                                         "Outro documento qualquer", Nothing, "Página 2"))
        Assert.Equal(("", "", 0), (c.NumeroDocumento, c.Cnpj, c.Itens.Count))
        Assert.Null(c.TotalGeral)
    End Sub

    <Fact>
    Public Sub Comprovante_TotaisComTracoEControleComPontoFinal()
        Dim c = LeitorComprovantePdf.Ler(PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "t.pdf"),
                                                         "Totais 1.000,00 - - 1.000,00", "0d84.433f.fb21.81f2.8044.b0d2.20a6.8f8d."))
        Assert.Equal((CType(1000D, Decimal?), CType(Nothing, Decimal?), CType(Nothing, Decimal?), CType(1000D, Decimal?)),
                     (c.TotalPrincipal, c.TotalMulta, c.TotalJuros, c.TotalGeral))
        Assert.Equal("0d84.433f.fb21.81f2.8044.b0d2.20a6.8f8d", c.CodigoControle)
    End Sub

    <Fact>
    Public Sub Perdcomp_LeCabecalhoResponsaveisOrigensEDebitos()
        ' The PDF covers the header, two responsible persons, two credit origins, the credit
        ' summary and two debits. The company name continues on a second line, and the second
        ' debit has its DCTFWeb labels and values on separate lines.
        Dim pdf = PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "p.pdf"),
            "PEDIDO DE RESTITUIÇÃO, RESSARCIMENTO OU REEMBOLSO E DECLARAÇÃO DE COMPENSAÇÃO",
            "PERDCOMP 5.7",
            "CNPJ 12.345.678/0001-95 12345.12345.123456.1.3.04-1234",
            "Nome Empresarial EMPRESA TESTE",
            "COMERCIO LTDA",
            "Data de Criação 10/01/2024",
            "Data de Transmissão 11/01/2024",
            "Tipo de Documento Declaração de Compensação",
            "Tipo de Crédito Pagamento Indevido ou a Maior",
            "Nº do PER/DCOMP Retificado 11111.22222.333333.1.3.04-5555",
            "DADOS DO RESPONSÁVEL DA PESSOA JURÍDICA",
            "Nome MARIA DA SILVA",
            "CPF 123.456.789-09",
            "Nome JOSE SOUZA",
            "CPF 987.654.321-00",
            "ORIGEM DO CRÉDITO",
            "1. Período de Apuração 30/06/2023",
            "Número do Documento de Arrecadação 07201234567890123",
            "CNPJ do Pagamento 12.345.678/0001-95",
            "Código da Receita 0220-01",
            "Data de Arrecadação 20/07/2023",
            "Valor do Principal 1.000,00",
            "Valor Total 1.000,00",
            "2. Período de Apuração 31/07/2023",
            "Número do Documento de Arrecadação 07201234567890999",
            "Valor Total 500,00",
            Nothing,
            "CRÉDITO PAGAMENTO INDEVIDO OU A MAIOR",
            "Selic Acumulada 12,34%",
            "Crédito Atualizado 1.685,10",
            "Saldo do Crédito Original 433,00",
            "001. Débito Compensação",
            "CNPJ do Detentor do Débito 12.345.678/0001-95",
            "Grupo de Tributo Contribuições",
            "Previdenciárias",
            "Código da Receita/Denominação 1082-01 - CP SEGURADOS",
            "Período de Apuração 08/2023",
            "Periodicidade Mensal",
            "Data de Vencimento do Tributo/Quota 20/09/2023",
            "Número do Recibo de Transmissão DCTFWeb 012345678901234",
            "Data de Transmissão DCTFWeb 15/09/2023",
            "Categoria DCTFWeb Geral",
            "Indicativo de organismo estrangeiro DCTFWeb Não",
            "Período Apuração DCTFWeb 08/2023",
            "Principal 1.000,00",
            "Total 1.000,00",
            "002. Débito Compensação",
            "Número do Recibo de Transmissão DCTFWeb",
            "Data de Transmissão DCTFWeb",
            "Categoria DCTFWeb",
            "012345678905678",
            "16/10/2023",
            "09/2023",
            "13º Salário",
            "Sim",
            "Total 200,00",
            "TOTAL 1.200,00")
        Dim d = LeitorPerdcompPdf.Ler(pdf)

        ' The PERDCOMP number follows the CNPJ on the same line, and the layout version is the
        ' text after "PERDCOMP". The company name joins "EMPRESA TESTE" with the next line,
        ' "COMERCIO LTDA".
        Assert.Equal(("12345.12345.123456.1.3.04-1234", "5.7", "12.345.678/0001-95", "EMPRESA TESTE COMERCIO LTDA"),
                     (d.NumeroPerdcomp, d.VersaoLayout, d.CnpjContribuinte, d.NomeEmpresarial))
        Assert.Equal((CType(#1/10/2024#, Date?), CType(#1/11/2024#, Date?), "Declaração de Compensação", "11111.22222.333333.1.3.04-5555"),
                     (d.DataCriacao, d.DataTransmissao, d.TipoDocumento, d.NumeroPerdcompRetificado))
        ' The first Nome/CPF pair after the responsible-persons heading fills the RFB fields, and
        ' the second fills the filler fields.
        Assert.Equal(("MARIA DA SILVA", "123.456.789-09", "JOSE SOUZA", "987.654.321-00"),
                     (d.RespRfbNome, d.RespRfbCpf, d.RespPreenchimentoNome, d.RespPreenchimentoCpf))
        ' "12,34%" parses without its percent sign to 12.34. The closing "TOTAL 1.200,00" line
        ' gives TotalGeralDebitos 1200.
        Assert.Equal({12.34D, 1685.1D, 433D, 1200D},
                     {d.SelicAcumulada.Value, d.CreditoAtualizado.Value, d.SaldoCreditoOriginal.Value, d.TotalGeralDebitos.Value})

        Assert.Equal(2, d.Origens.Count)
        Dim o1 = d.Origens(0), o2 = d.Origens(1)
        ' Origins are numbered by the "1." and "2." prefix of each "Período de Apuração" line. The
        ' origin's own period and dates are parsed as dates.
        Assert.Equal((1, CType(#6/30/2023#, Date?), "07201234567890123", "12.345.678/0001-95", "0220-01", CType(#7/20/2023#, Date?), CType(1000D, Decimal?), CType(1000D, Decimal?)),
                     (o1.Sequencia, o1.PeriodoApuracao, o1.NumeroDocArrecadacao, o1.CnpjPagamento, o1.CodigoReceita, o1.DataArrecadacao, o1.ValorPrincipal, o1.ValorTotal))
        ' Cada origem lê só o seu recorte.
        Assert.Equal((2, "07201234567890999", "", CType(500D, Decimal?)), (o2.Sequencia, o2.NumeroDocArrecadacao, o2.CodigoReceita, o2.ValorTotal))

        Assert.Equal(2, d.Debitos.Count)
        Dim d1 = d.Debitos(0), d2 = d.Debitos(1)
        ' "Grupo de Tributo Contribuições" continues on the next line and is joined with a space.
        ' The group after the "001." debit number is "Compensação", and debit periods stay as
        ' MM/yyyy text.
        Assert.Equal((1, "Compensação", "Contribuições Previdenciárias", "1082-01 - CP SEGURADOS", "08/2023", "Mensal", CType(#9/20/2023#, Date?)),
                     (d1.Sequencia, d1.GrupoDebito, d1.GrupoTributo, d1.CodigoReceitaDenominacao, d1.PeriodoApuracao, d1.Periodicidade, d1.DataVencimento))
        ' Each DCTFWeb value is read from the rest of its label line.
        Assert.Equal(("012345678901234", CType(#9/15/2023#, Date?), "Geral", "Não", "08/2023", CType(1000D, Decimal?), CType(1000D, Decimal?)),
                     (d1.ReciboDctfweb, d1.DataTransmissaoDctfweb, d1.CategoriaDctfweb, d1.IndicativoOrgEstrangeiro, d1.PeriodoApuracaoDctfweb, d1.ValorPrincipal, d1.ValorTotal))
        ' Débito com os valores DCTFWeb em linhas soltas: completados pelo tipo de cada linha.
        Assert.Equal(("012345678905678", CType(#10/16/2023#, Date?), "13º Salário", "Sim", "09/2023", CType(200D, Decimal?)),
                     (d2.ReciboDctfweb, d2.DataTransmissaoDctfweb, d2.CategoriaDctfweb, d2.IndicativoOrgEstrangeiro, d2.PeriodoApuracaoDctfweb, d2.ValorTotal))
    End Sub

    <Fact>
    Public Sub Perdcomp_ValorDaOrigemAcimaDeUmMilhaoNaoCortaAsOrigens()
        ' The first origin's amount has two thousands separators (1.001.500,00), and both origins
        ' must still come out with their own totals.
        Dim pdf = PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "p.pdf"),
            "ORIGEM DO CRÉDITO",
            "1. Período de Apuração 30/06/2023",
            "Valor do Principal 1.001.500,00",
            "Valor Total 1.001.500,00",
            "2. Período de Apuração 31/07/2023",
            "Valor Total 500,00",
            "CRÉDITO PAGAMENTO INDEVIDO OU A MAIOR")
        Dim d = LeitorPerdcompPdf.Ler(pdf)
        ' "1.001.500,00" must parse to 1001500, and the second origin keeps its 500.
        Assert.Equal({1001500D, 500D}, d.Origens.Select(Function(o) o.ValorTotal.Value))
    End Sub

    <Fact>
    Public Sub LeitorAntigo_ItemSeparaCodigoDenominacaoNumRefELeOsQuatroValores()
        ' Older layout: the column labels sit on one line and each value on its own line. "0190 -
        ' DIREITO CREDITORIO.12345" carries code, denomination and reference number, split at " -
        ' " and at the last ".".
        Dim pdf = PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "a.pdf"),
            "Código da Receita Denominação Principal Multa Juros Total",
            "16/08/2023", "31/07/2023", "18/08/2023", "000601", "0190 - DIREITO CREDITORIO.12345",
            "1.000,00", "10,00", "2,00", "1.012,00", "Total", "TOTAL GERAL ARRECADADO 1.012,00")
        ' O módulo é Friend: chamado pelo nome.
        Dim ler = GetType(DadosComprovante).Assembly.GetType("SeldaRen.LeitorComprovante").GetMethod("Ler")
        ' Ler is invoked with Nothing as the target because it is a shared module member. The
        ' single argument is the PDF path.
        Dim r = DirectCast(ler.Invoke(Nothing, {pdf}), DadosComprovante)
        Dim i = Assert.Single(r.Itens)
        ' Leading zeros are dropped from the addressing code: "000601" becomes "601".
        Assert.Equal(("601", "0190", "DIREITO CREDITORIO", "12345"), (i.Enderecamento, i.CodigoReceita, i.Denominacao, i.NumeroReferencia))
        ' The four amounts after the item are taken in column order: principal, fine, interest,
        ' total.
        Assert.Equal({1000D, 10D, 2D, 1012D}, {i.ValorPrincipal.Value, i.ValorMulta.Value, i.ValorJurosEncar.Value, i.ValorTotal.Value})
    End Sub

    <Fact>
    Public Sub LeitorAntigo_RotulosComValorAbaixoEItemSemDataSoComPrincipalETotal()
        ' Here each label line is followed by its value on the next line. The item has no date
        ' lines and only two amounts.
        Dim pdf = PdfTeste.Gravar(Path.Combine(PdfTeste.PastaNova(), "b.pdf"),
            "Número do Documento", "07201234567890123", "Nome Empresarial/Pessoa Física", "EMPRESA TESTE LTDA",
            "Data da Arrecadação/Transferência", "16/08/2023", "Código da Receita Denominação Principal Multa Juros Total",
            "00056", "1082 - CP SEGURADOS", "1.000,00", "1.000,00", "total", "TOTAL GERAL ARRECADADO", "1.000,00")
        Dim ler = GetType(DadosComprovante).Assembly.GetType("SeldaRen.LeitorComprovante").GetMethod("Ler")
        Dim r = DirectCast(ler.Invoke(Nothing, {pdf}), DadosComprovante)
        ' The value of each label is read from the line below it, including "TOTAL GERAL
        ' ARRECADADO", whose value 1.000,00 is on the following line.
        Assert.Equal(("07201234567890123", "EMPRESA TESTE LTDA", CType(#8/16/2023#, Date?), CType(1000D, Decimal?)),
                     (r.NumeroDocumento, r.Nome, r.DataArrecadacao, r.TotalGeral))
        Dim i = Assert.Single(r.Itens)
        ' "00056" becomes "56". With no date line before the item, DataVencimento is Nothing.
        Assert.Equal(("56", "1082", CType(Nothing, Date?)), (i.Enderecamento, i.CodigoReceita, i.DataVencimento))
        ' With only two amounts, they fill principal and total, and fine and interest become 0
        ' rather than Nothing.
        Assert.Equal({1000D, 0D, 0D, 1000D}, {i.ValorPrincipal.Value, i.ValorMulta.Value, i.ValorJurosEncar.Value, i.ValorTotal.Value})
    End Sub

End Class
