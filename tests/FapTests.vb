Imports System.Globalization
Imports Microsoft.Data.SqlClient
Imports Portal

Public Class FapTests
    Inherits BancoTeste

    ''' <summary>
    ''' A and B share the first eight digits, so both are establishments of root "12345678", which
    ''' every row read back must carry; ColetarFap is given A only.
    ''' </summary>
    Private Const A As String = "12345678000195", B As String = "12345678000276"
    Private Const _conn As String = "Data Source=.\sqlexpress;Initial Catalog=TST_DB;User ID=sa;Password=x;"

    Public Sub New()
        MyBase.New("sql")
    End Sub

    <Fact>
    Public Sub ColetarFap_grava_cada_vigencia_e_estabelecimento_do_portal()
        ' Dois anos, dois estabelecimentos; B sem FAP no ano corrente (mensagem "inexistente"), de modo que o card de A
        ' desse ano segue na tela quando A é consultado no ano anterior.
        Dim rnd As New Random(), ano = Date.Today.Year
        ' Each data line is CNPJ;year;name;value;five counts. The value is 0.5 plus a random step
        ' of 1/10000, so it ranges from 0.5000 to 1.4999: Next returning 7321 gives 1.2321. B's
        ' current-year line written below carries only CNPJ and year.
        Dim linha = Function(c As String, y As Integer) $"{c};{y};EMPRESA {c.Substring(8, 4)};{0.5 + rnd.Next(15000) / 10000.0:0.0000};" &
                                                          String.Join(";", Enumerable.Range(0, 5).Select(Function(i) rnd.Next(20)))
        Dim dados = Path.Combine(_pasta, "fap.txt")
        File.WriteAllLines(dados, {linha(A, ano), $"{B};{ano}", linha(A, ano - 1), linha(B, ano - 1)})
        Dim portal As PortalFap = Nothing
        ' The portal reads its records from the file passed under "fap-dados"; the callback keeps
        ' the registered portal so its parsed Dados can build the expected rows.
        Using pc As New PortalChromium(Sub(srv) portal = PortalFap.Registrar(srv, New Dictionary(Of String, String) From {{"fap-dados", dados}}))
            Dim antes = Process.GetProcessesByName("chromedriver").Length
            Dim fap As New FapScraper With {.Porta = pc.PortaDebug, .ConnString = _conn}
            Dim qtd = fap.ColetarFap(A)
            ' O chromedriver da coleta anexada termina com ela.
            Assert.Equal(antes, Process.GetProcessesByName("chromedriver").Length)

            ' Only existing records are expected, newest year first and then by CNPJ, matching the
            ' rows read back in ID order. Of the four lines written, three exist (A current, A and
            ' B previous), hence qtd 3. The formatted CNPJ appears twice because each row stores
            ' both ESTABELECIMENTO and CNPJ_CARD.
            Dim esperado = portal.Dados.Where(Function(d) d.Existe).OrderByDescending(Function(d) d.Ano).ThenBy(Function(d) d.Cnpj).
                Select(Function(d) String.Join("|", d.Ano, PortalFap.Formatar(d.Cnpj), PortalFap.Formatar(d.Cnpj), d.Responsavel,
                                               d.Valor.ToString("0.0000", CultureInfo.InvariantCulture), d.Cat, d.B91, d.B92, d.B93, d.B94)).ToList()
            Dim gravado As New List(Of String)
            Using cn As New SqlConnection(_conn)
                cn.Open()
                Using rd = New SqlCommand("SELECT CNPJ_RAIZ, ANO_VIGENCIA, ESTABELECIMENTO, CNPJ_CARD, RESPONSAVEL, VALOR_FAP, QTD_CAT, QTD_B91, QTD_B92, QTD_B93, QTD_B94 FROM ESOCIAL_FAP_COLETA ORDER BY ID", cn).ExecuteReader()
                    While rd.Read()
                        Assert.Equal("12345678", rd.GetString(0))
                        ' VALOR_FAP is reformatted with the invariant culture and four decimals,
                        ' so the comparison depends neither on the column's scale nor on the
                        ' machine's locale.
                        gravado.Add(String.Join("|", rd(1), rd(2), rd(3), rd(4), CDec(rd(5)).ToString("0.0000", CultureInfo.InvariantCulture), rd(6), rd(7), rd(8), rd(9), rd(10)))
                    End While
                End Using
            End Using
            Assert.Equal(3, qtd)
            Assert.Equal(esperado, gravado)
        End Using
    End Sub

    <Fact>
    Public Sub Falha_do_banco_aparece_antes_de_qualquer_navegador()
        ' A pasta dos bancos fica sob um arquivo: o banco não abre. Nenhum Chrome escuta na porta.
        File.WriteAllText(Path.Combine(_pasta, "arquivo"), "")
        ' The folder path passes through a plain file, so it can never be created and the database
        ' cannot open.
        Environment.SetEnvironmentVariable("SELDAREN_SQL_DIR", Path.Combine(_pasta, "arquivo", "sql"))
        Dim log As New List(Of String)
        ' PortaLivre gives a port with no browser listening. The empty log after the throw shows
        ' the SqlException comes before any browser step logs.
        Dim fap As New FapScraper With {.Porta = PortalChromium.PortaLivre(), .ConnString = _conn, .LogCallback = AddressOf log.Add}
        Assert.Throws(Of SqlException)(Function() fap.ColetarFap(A))
        Assert.Empty(log)
    End Sub

End Class
