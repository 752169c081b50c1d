Imports ClosedXML.Excel
Imports Microsoft.Data.SqlClient

' The SQL stand-in takes its folder from a process-wide environment variable, so test classes that
' use the database must not run at the same time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The program's own SQL through the SQL Server stand-in, each test in a new folder.</summary>
Public Class SqlStandInTests
    Inherits BancoTeste

    Private ReadOnly _centralOriginal As String = WorkspaceManager.ConnStringCentral

    Public Overrides Sub Dispose()
        WorkspaceManager.ConnStringCentral = _centralOriginal
        MyBase.Dispose()
    End Sub

    ' Data Source and password are never contacted by the stand-in.
    Private Shared Function Conn(catalogo As String) As String
        Return $"Data Source=203.0.113.10\sqlexpress,1433;Initial Catalog={catalogo};User ID=sa;Password=x;"
    End Function

    <Fact>
    Public Sub DctfWeb_SalvarDuasVezesAMesmaChaveAtualizaALinha()
        Dim repo As New RepositorioDCTFWeb(Conn("eSOCIAL"))
        repo.GarantirTabela()
        repo.GarantirTabela()
        Assert.Equal(1, repo.Salvar("111", "CNPJ", "11222333", "01/2024", "10/02/2024", "Geral", "eSocial", "Original", "Ativa", "10,00", "10,00", "C1", "REC1", "recibo.pdf"))
        Assert.Equal(1, repo.Salvar("222", "CNPJ", "11222333", "01/2024", "11/02/2024", "Geral", "eSocial", "Original", "Ativa", "20,00", "20,00", "C1", "REC1", "", "decl.xml"))
        Assert.Equal(0, repo.Contar("111"))
        Assert.Equal(1, repo.Contar("222"))
        ' An empty receipt path keeps the stored one.
        Assert.Equal("recibo.pdf", Escalar(Conn("esocial"), "SELECT CaminhoRecibo FROM DctfWebDeclaracoes"))
        Assert.Equal("decl.xml", Escalar(Conn("esocial"), "SELECT CaminhoXml FROM DctfWebDeclaracoes"))
    End Sub

    Private Shared Function Comprovante(numero As String, ParamArray codigos As String()) As ComprovanteArrecadacao
        Dim c As New ComprovanteArrecadacao With {.NumeroDocumento = numero, .TipoGuia = "DARF", .Cnpj = "11.222.333/0001-44",
            .DataArrecadacao = New Date(2024, 3, 15), .PeriodoApuracao = New Date(2024, 2, 1), .TotalGeral = 150.25D}
        For i = 0 To codigos.Length - 1
            c.Itens.Add(New ComprovanteItem With {.Sequencia = i + 1, .CodigoReceita = codigos(i), .Descricao = "Receita " & codigos(i), .ValorTotal = 10D * (i + 1)})
        Next
        Return c
    End Function

    <Fact>
    Public Sub Comprovantes_SalvarLigaOsItensAoNovoIdEExportaPlanilha()
        Dim repo As New RepositorioComprovantes(Conn("Pagamentos"))
        repo.GarantirTabelas()
        repo.GarantirTabelas()
        repo.Salvar(Comprovante("0001", "1082", "1099"))
        repo.Salvar(Comprovante("0001", "2089", "2372", "5952"))
        repo.Salvar(Comprovante("0002", "1708"))

        Dim xlsx = Path.Combine(_pasta, "comprovantes.xlsx")
        Dim exp As New ExportadorExcelComprovantes With {.ConnString = Conn("pagamentos")}
        exp.Executar(xlsx, "11222333000144")
        Using wb As New XLWorkbook(xlsx)
            Dim itens = wb.Worksheet("Itens")
            Assert.Equal("Descrição", itens.Cell(1, 7).GetString())
            ' The first save's items went with its row (ON DELETE CASCADE); the new ones follow the new Id.
            Assert.Equal({"2089", "2372", "5952", "1708"}, Enumerable.Range(2, 4).Select(Function(l) itens.Cell(l, 6).GetString()).ToArray())
            Dim comp = wb.Worksheet("Comprovantes")
            Assert.Equal("Data Arrecadação", comp.Cell(1, 7).GetString())
            Assert.Equal(New Date(2024, 3, 15), comp.Cell(2, 7).GetDateTime())
            Assert.Equal(150.25, comp.Cell(2, 15).GetDouble())
        End Using
    End Sub

    <Fact>
    Public Sub Conciliador_ValorNaoNumericoSomaZeroEReparoInsereUmaVez()
        AplicarSchema(Conn("Pagamentos"))
        Dim repo As New RepositorioComprovantes(Conn("Pagamentos"))
        repo.GarantirTabelas()
        repo.Salvar(Comprovante("0001", "1082", "1099"))
        Escalar(Conn("Pagamentos"), "INSERT INTO ReceitaPagamentos (CNPJ, NumeroDocumento, ValorTotal, CaminhoArquivo) VALUES " &
              "('11222333000144', '0007', '1.234,56', 'a.pdf'), ('11222333000144', '0008', 'n/d', 'b.pdf')")
        Dim logs As New List(Of String)()
        Dim conc As New ConciliadorPagamentosComprovantes With {.ConnString = Conn("Pagamentos"), .RepararFaltantes = True, .LogCallback = AddressOf logs.Add}
        Dim r = conc.Executar("11.222.333/0001-44")
        ' TRY_CONVERT turns "n/d" into NULL, so that row counts but adds 0.
        Assert.Equal(2, r.QtdArquivosPagamentos)
        Assert.Equal(1234.56D, r.SomaValorPagamentos)
        ' The repair rebuilt 0001 from the receipt: the first item's code and the total in pt-BR text.
        Assert.Equal(New Object() {"1082", "150,25"}, New Object() {
            Escalar(Conn("Pagamentos"), "SELECT CodigoReceita FROM ReceitaPagamentos WHERE NumeroDocumento = '0001'"),
            Escalar(Conn("Pagamentos"), "SELECT ValorTotal FROM ReceitaPagamentos WHERE NumeroDocumento = '0001'")})
        Assert.Contains(logs, Function(l) l.Contains("[REPARO] 1 linha(s)"))
        conc.Executar("11222333000144")
        ' The second repair finds the row (WHERE NOT EXISTS) and adds none.
        Assert.Equal(3L, Escalar(Conn("Pagamentos"), "SELECT COUNT(*) FROM ReceitaPagamentos"))
    End Sub

    <Fact>
    Public Sub PeriodoImplementacao_TryCastIgnoraAnoInvalidoETrataMesNaoNumericoComoAnual()
        AplicarSchema(Conn("ABC_DB"))
        For Each am In {"2024|01", "2024|06", "2025|01", "2024|xx", "abcd|03", "2024|13", "2024|"}
            Dim p = am.Split("|"c)
            Escalar(Conn("ABC_DB"), $"INSERT INTO ESOCIAL_FolhaSituacao (CNPJ, Ano, Mes) VALUES ('11222333000144', '{p(0)}', '{p(1)}')")
        Next
        Dim logs As New List(Of String)()
        Dim rpa As New RpaEngine(0, "11222333000144", AddressOf logs.Add, Nothing, Nothing, Nothing, Nothing) With {.ConnString = Conn("abc_db")}
        rpa.GarantirEstruturaTotalizador()
        rpa.GarantirEstruturaTotalizador()
        ' 01 and 06 of 2024, plus the annual rows of 2024 (13, blank and the non-numeric "xx").
        Assert.Equal(5, rpa.DefinirPeriodoImplementacao(2024, 1, 2024, 12))
        Assert.DoesNotContain(logs, Function(l) l.StartsWith("[BD]"))
        Assert.Equal(5L, Escalar(Conn("abc_db"), "SELECT COUNT(*) FROM ESOCIAL_FolhaSituacao WHERE FlagImplementacao = 1"))
    End Sub

    <Fact>
    Public Sub Workspace_EncontraPeloCnpjMascaradoEAcusaTabelaAusenteComoErroDeBanco()
        WorkspaceManager.ConnStringCentral = Conn("BancoVazio")
        Dim semTabela = WorkspaceManager.BuscarWorkspace("11222333000144")
        Assert.False(semTabela.Encontrado)
        ' Only a SqlException reaches this message; any other exception gives "Erro inesperado".
        Assert.StartsWith("Erro ao consultar banco central: Invalid object name", semTabela.MensagemErro)

        WorkspaceManager.ConnStringCentral = Conn("BancoCentral")
        AplicarSchema(Conn("BancoCentral"))
        Escalar(Conn("BancoCentral"), "INSERT INTO ESOCIAL_WORKSPACE (CNPJ, RAZAO_SOCIAL, SIGLA) VALUES ('11222333000144', N'Empresa Ação ', 'ABC')")
        Dim ws = WorkspaceManager.BuscarWorkspace("11.222.333/0001-44")
        Assert.True(ws.Encontrado, ws.MensagemErro)
        Assert.Equal("Empresa Ação", ws.RazaoSocial)
        Assert.Equal("ABC_DB", New SqlConnectionStringBuilder(ws.ConnStringCliente).InitialCatalog)
    End Sub

End Class
