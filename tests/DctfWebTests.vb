Imports System.IO.Compression
Imports ClosedXML.Excel
Imports Portal

Public Class DctfWebTests
    Inherits BancoTeste

    Private Const Cnpj As String = "12345678000195"
    Private Const _conn As String = "Data Source=.\sqlexpress;Initial Catalog=eSOCIAL;User ID=sa;Password=x;"

    Public Sub New()
        MyBase.New("sql")
    End Sub

    <Fact>
    Public Sub Prosseguir_grava_so_o_cnpj_solicitado_com_recibos_e_xmls()
        Dim portal As PortalDctf = Nothing
        ' portal is assigned inside the registration callback so that, after the run, the test can
        ' compare what the fake portal served with what was stored.
        Using pc As New PortalChromium(Sub(srv) portal = PortalDctf.Registrar(srv, New Dictionary(Of String, String) From {{"cnpj", Cnpj}}))
            Dim pasta = Path.Combine(pc.Pasta, "dctf")
            Dim contagem As Integer() = Nothing
            Dim r As New RaspagemDCTFWeb With {.Porta = pc.PortaDebug, .ConnString = _conn, .Cnpj = Cnpj, .PastaDestino = pasta,
                .FiltrarPorCnpj = True, .IncluirFiliais = False, .BaixarRecibo = True, .BaixarXml = True,
                .FinalizadoCallback = Sub(g, rec, x, p) contagem = {g, rec, x, p}}
            r.Executar()

            Dim minhas = portal.Declaracoes.Where(Function(d) d.Ni = Cnpj).ToList()
            ' Precondition: the portal holds more than one page of declarations, and some belong
            ' to other CNPJs. This exercises both paging and the CNPJ filter, so the equalities
            ' below can't pass by chance.
            Assert.True(portal.Declaracoes.Count > portal.PorPagina AndAlso portal.Declaracoes.Count > minhas.Count)
            Assert.Equal({minhas.Count, minhas.Count, minhas.Count, 2}, contagem)
            Assert.Equal(minhas.Count, New RepositorioDCTFWeb(_conn).Contar(Cnpj))
            ' With FiltrarPorCnpj on and IncluirFiliais off, no row with another number may reach
            ' the table.
            Assert.Equal(0, CInt(Escalar(_conn, $"SELECT COUNT(1) FROM dbo.DctfWebDeclaracoes WHERE NumeroIdentificacao <> '{Cnpj}'")))
            ' Número do recibo lido do PDF baixado.
            Assert.Equal(1, CInt(Escalar(_conn, $"SELECT COUNT(1) FROM dbo.DctfWebDeclaracoes WHERE NumeroRecibo = '{minhas(0).Recibo}'")))
            ' BaixarRecibo and BaixarXml each give one file per stored declaration.
            Assert.Equal(minhas.Count, Directory.GetFiles(pasta, "*.pdf").Length)
            Assert.Equal(minhas.Count, Directory.GetFiles(pasta, "*.xml").Length)
        End Using
    End Sub

    ''' <summary>
    ''' Every declaration built here has two credits: one whose CtValor and SaldoAPagar are valor,
    ''' and a fixed 10.00 one with nothing to pay, so each imported declaration adds two credit
    ''' rows.
    ''' </summary>
    Private Shared Function XmlDeclaracao(insc As String, per As String, recibo As String, valor As String) As String
        Return $"<DctfWeb><Declaracao><InscContrib>{insc}</InscContrib><NomeContribuinte>EMPRESA TESTE</NomeContribuinte>" &
               $"<PerApuracao>{per}</PerApuracao><NumRecibo>{recibo}</NumRecibo><Creditos>" &
               $"<Credito><CodReceita>1082</CodReceita><CtDescricaoTributo>CP SEGURADOS</CtDescricaoTributo><CtValor>{valor}</CtValor><SaldoAPagar>{valor}</SaldoAPagar></Credito>" &
               "<Credito><CodReceita>1138</CodReceita><CtDescricaoTributo>CP PATRONAL</CtDescricaoTributo><CtValor>10.00</CtValor><SaldoAPagar>0.00</SaldoAPagar></Credito>" &
               "</Creditos></Declaracao></DctfWeb>"
    End Function

    <Fact>
    Public Sub Gerar_planilha_importa_xml_e_zip_uma_vez_e_gera_excel()
        File.WriteAllText(Path.Combine(_pasta, "a.xml"), XmlDeclaracao(Cnpj, "2024-03", "111", "1234.56"))
        File.WriteAllText(Path.Combine(_pasta, "outro.xml"), XmlDeclaracao("99888777000166", "2024-03", "222", "5.00"))
        Using zip = ZipFile.Open(Path.Combine(_pasta, "lote.zip"), ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("b.xml").Open())
                ' b.xml, inside the ZIP, uses the compact period form and a comma decimal, unlike
                ' a.xml.
                w.Write(XmlDeclaracao(Cnpj, "202402", "333", "1.000,00"))
            End Using
        End Using
        Dim imp As New ImportadorXmlDctfWeb With {.ConnString = _conn, .PastaOrigem = _pasta, .MoverProcessados = True}
        imp.Executar()
        Assert.Empty(Directory.GetFiles(_pasta))
        ' O mesmo XML de novo não duplica.
        File.Copy(Path.Combine(_pasta, "Processados", "a.xml"), Path.Combine(_pasta, "a.xml"))
        imp.Executar()
        Assert.Equal(3, CInt(Escalar(_conn, "SELECT COUNT(1) FROM dbo.DctfWebXmlDeclaracoes")))
        ' 3 declarations (a.xml, outro.xml and b.xml from the ZIP) times 2 credits gives 6, so
        ' re-importing a.xml added nothing.
        Assert.Equal(6, CInt(Escalar(_conn, "SELECT COUNT(1) FROM dbo.DctfWebXmlCreditos")))
        Assert.Equal("022024", CStr(Escalar(_conn, "SELECT PerApuracao FROM dbo.DctfWebXmlDeclaracoes WHERE NumRecibo = '333'")))

        Dim xlsx = Path.Combine(_pasta, "rel.xlsx")
        Assert.Equal(xlsx, New ExportadorExcelDctfWeb With {.ConnString = _conn, .CaminhoArquivo = xlsx, .FiltroCnpj = Cnpj}.Executar())
        Using wb As New XLWorkbook(xlsx)
            Dim decl = wb.Worksheet("Declaracoes")
            ' A header plus the two declarations of Cnpj; outro.xml is left out by FiltroCnpj.
            Assert.Equal(3, decl.LastRowUsed().RowNumber())
            Assert.Equal("03/2024", decl.Cell(2, 3).GetString())
            ' 1234.56 + 10.00, the two credits of a.xml.
            Assert.Equal(1244.56, decl.Cell(2, 5).GetDouble(), 2)
            ' A header plus two credits for each of the two declarations.
            Assert.Equal(5, wb.Worksheet("Creditos").LastRowUsed().RowNumber())
        End Using
    End Sub

    <Fact>
    Public Sub Gerar_planilha_sem_dados_devolve_vazio()
        Dim xlsx = Path.Combine(_pasta, "rel.xlsx")
        ' With an empty folder nothing is imported, so the exporter returns an empty string and
        ' writes no file.
        Call New ImportadorXmlDctfWeb With {.ConnString = _conn, .PastaOrigem = _pasta, .MoverProcessados = True}.Executar()
        Assert.Equal("", New ExportadorExcelDctfWeb With {.ConnString = _conn, .CaminhoArquivo = xlsx, .FiltroCnpj = Cnpj}.Executar())
        Assert.False(File.Exists(xlsx))
    End Sub

End Class
