Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Data.SqlClient

''' <summary>
''' Vigências, partições e dashboard do eSocial num banco de cliente que o teste cria (SQL stand-in).
''' As MessageBox que os formulários abrem são fechadas por um timer e guardadas como "título: texto".
''' </summary>
Public Class ESocialTelasTests
    Inherits BancoTeste

    Private Const Cnpj = "11222333000181"
    Private Const Conn = "Data Source=.;Initial Catalog=TST_DB;"
    Private ReadOnly _mensagens As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks on the UI thread only while messages are pumped. That includes
    ''' the modal loop of a MessageBox opened by a form, so each box is closed while the click that
    ''' opened it is still running.
    ''' </summary>
    Private WithEvents _fechador As New Timer With {.Interval = 100, .Enabled = True}

    Public Sub New()
        AplicarSchema(Conn)
    End Sub

    Public Overrides Sub Dispose()
        _fechador.Dispose()
        MyBase.Dispose()
    End Sub

    Private Sub _fechador_Tick(sender As Object, e As EventArgs) Handles _fechador.Tick
        ' MessageBox forms are recognised by the private type name MessageBoxForm and read through
        ' the private field msgbox_text, both belonging to the Windows Forms implementation in
        ' use. ToList copies the set first, because closing a form changes Application.OpenForms.
        For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
            ' Entries are kept in the order the boxes appear; the tests index _mensagens by that
            ' order.
            _mensagens.Add(f.Text & ": " & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
            f.Close()
        Next
    End Sub

    Private Shared Function Ctl(Of T As Control)(f As Form, nome As String) As T
        ' Searches nested controls too; Single fails the test when the name is missing or
        ' repeated.
        Return DirectCast(f.Controls.Find(nome, True).Single(), T)
    End Function

    <Fact>
    Public Sub Vigencias_ProsseguirIncluiCadaCompetenciaUmaVezSo()
        Dim contagens As New List(Of Integer)
        ' The second round runs on the same database and must find all 17 competências already
        ' there.
        For rodada = 1 To 2
            Dim f As New FrmVigencias()
            Ctl(Of Label)(f, "Label2").Text = Cnpj
            Ctl(Of Label)(f, "Label3").Text = "tst_db"
            Ctl(Of DateTimePicker)(f, "DateTimePicker1").Value = #6/17/2024#
            ' Both ends count as whole months despite days 17 and 5: June to December 2024 is 7
            ' months and January to August 2025 is 8.
            Ctl(Of DateTimePicker)(f, "DateTimePicker2").Value = #8/5/2025#
            ' Show raises the form's Load and makes the button selectable; Button.PerformClick
            ' does nothing on a control that can't be selected.
            f.Show()
            Ctl(Of Button)(f, "Button1").PerformClick()
            contagens.Add(CInt(Escalar(Conn, "SELECT COUNT(*) FROM ESOCIAL_FolhaSituacao WHERE CNPJ=@p0 AND Situacao='ADD'", Cnpj)))
        Next
        ' 06/2024 a 08/2025: 15 meses, mais o 13º de 2024 e o de 2025.
        Assert.Equal({17, 17}, contagens)
        Assert.Equal(1, CInt(Escalar(Conn, "SELECT COUNT(*) FROM ESOCIAL_FolhaSituacao WHERE Ano='2025' AND Mes='13'")))
        Assert.Contains("17 competência(s) incluída(s), 0 já existente(s)", _mensagens(0))
        Assert.Contains("0 competência(s) incluída(s), 17 já existente(s)", _mensagens(1))
    End Sub

    <Fact>
    Public Sub Particoes_GravaOsIntervalosEPulaMesJaSolicitado()
        Escalar(Conn, "INSERT INTO ESOCIAL_FolhaSituacao (CNPJ, Ano, Mes, Situacao) VALUES (@p0,'2024','01','ADD'), (@p0,'2024','02','ADD')", Cnpj)
        Dim f As New FrmParticaoSolicitacao(Conn, Cnpj, "Empresa Teste")
        ' The form is shown before February's partition exists. The grid still lists both months
        ' below, so the already-requested warning must come from a check made on save.
        f.Show()
        ' Fevereiro já tem uma partição solicitada no portal.
        Escalar(Conn, "INSERT INTO ESOCIAL_FolhaParticao (FolhaSituacaoId, CNPJ, Ano, Mes, DataInicio, DataFim, DataSolicitacao) " &
                 "SELECT Id, CNPJ, Ano, Mes, @p0, @p1, @p2 FROM ESOCIAL_FolhaSituacao WHERE Mes='02'", #2/1/2024#, #2/29/2024#, Date.Now)
        Dim grd = Ctl(Of DataGridView)(f, "grdCompetencias")
        Assert.Equal(2, grd.Rows.Count)
        For Each r As DataGridViewRow In grd.Rows
            r.Selected = True
        Next
        Ctl(Of NumericUpDown)(f, "nudDias").Value = 10
        Ctl(Of Button)(f, "btnSalvar").PerformClick()
        f.Close()

        ' 31 dias em intervalos de 10: a sobra de 1 dia é absorvida pela última partição.
        Dim esperadas = FrmParticaoSolicitacao.GerarParticoes(2024, 1, 10)
        Assert.Equal({Tuple.Create(#1/1/2024#, #1/10/2024#), Tuple.Create(#1/11/2024#, #1/20/2024#), Tuple.Create(#1/21/2024#, #1/31/2024#)}, esperadas)
        Dim gravadas As New List(Of String)
        Using cn As New SqlConnection(Conn), cmd As New SqlCommand("SELECT Mes, DataInicio, DataFim FROM ESOCIAL_FolhaParticao ORDER BY Mes, DataInicio", cn)
            cn.Open()
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    gravadas.Add($"{dr("Mes")} {CDate(dr("DataInicio")):dd/MM}-{CDate(dr("DataFim")):dd/MM}")
                End While
            End Using
        End Using
        ' January gets the three ranges above. February keeps only the partition the test inserted
        ' (2024 is a leap year), and none is added for it.
        Assert.Equal({"01 01/01-10/01", "01 11/01-20/01", "01 21/01-31/01", "02 01/02-29/02"}, gravadas)
        ' One warning for February, then the summary, in that order.
        Assert.Equal(2, _mensagens.Count)
        Assert.Contains("02/2024 já possui partição(ões) SOLICITADA(s)", _mensagens(0))
        Assert.Contains("1 competência(s) particionada(s), 3 partição(ões) gravada(s)", _mensagens(1))
    End Sub

    <Fact>
    Public Sub Dashboard_ContaCadaEstadoNosCards()
        Using f As New FrmParticaoSolicitacao(Conn, Cnpj, "")
            f.Show() ' cria ESOCIAL_FolhaParticao
        End Using
        Dim d0 = #3/1/2024#
        Dim ins = "INSERT INTO ESOCIAL_FolhaSituacao (CNPJ, Ano, Mes, Situacao, DataCriacao, DataSolicitacao, DataDownload) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)"
        Escalar(Conn, ins, Cnpj, "2024", "01", "Aberta", d0, DBNull.Value, DBNull.Value)                    ' só mapeada
        Escalar(Conn, ins, Cnpj, "2024", "02", "Fechada", d0, d0.AddHours(2), DBNull.Value)                 ' solicitada
        Escalar(Conn, ins, Cnpj, "2024", "03", "Fechada", d0, d0.AddHours(2), d0.AddHours(6))               ' baixada
        Escalar(Conn, ins, Cnpj, "2024", "04", DBNull.Value, d0, d0, d0)                                     ' datas trocadas pelas partições
        Escalar(Conn, ins, "99888777000166", "2024", "05", "Aberta", d0, d0, d0)                             ' outra empresa
        Dim part = "INSERT INTO ESOCIAL_FolhaParticao (FolhaSituacaoId, CNPJ, Ano, Mes, DataInicio, DataFim, DataSolicitacao, DataDownload) " &
                   "SELECT Id, CNPJ, Ano, Mes, @p0, @p0, @p1, @p2 FROM ESOCIAL_FolhaSituacao WHERE Mes='04'"
        Escalar(Conn, part, #4/1/2024#, d0.AddHours(4), d0.AddHours(8))
        Escalar(Conn, part, #4/2/2024#, d0.AddHours(4), DBNull.Value)
        Escalar(Conn, part, #4/3/2024#, DBNull.Value, DBNull.Value)
        ' Partição com mês não numérico: fica fora, sem derrubar o painel.
        Escalar(Conn, "INSERT INTO ESOCIAL_FolhaParticao (FolhaSituacaoId, CNPJ, Ano, Mes, DataInicio, DataFim) " &
                      "SELECT Id, CNPJ, Ano, 'x', @p0, @p0 FROM ESOCIAL_FolhaSituacao WHERE Mes='01'", d0)

        Dim html = DashboardSolicitacoes.GerarHtmlCompleto(Conn, Cnpj, "Empresa Teste")

        ' Mapeadas, solicitadas, aguardando download, baixadas, conclusão; médias mapeamento→solicitação,
        ' solicitação→download e ciclo completo.
        Dim cards = Regex.Matches(html, "<div class='v'>(.*?)</div>").Cast(Of Match).Select(Function(m) m.Groups(1).Value)
        ' These figures follow when month 04 is counted through its partitions. Requested: 02, 03
        ' and the partitions starting on the 1st and 2nd (4). Awaiting download: 02 and the 2nd
        ' (2). Downloaded: 03 and the 1st (2), so 2 of 4 gives 50%. Mapping to request takes 2h,
        ' 2h, 4h and 4h, mean 3h. Request to download takes 4h and 4h. The full cycle takes 6h and
        ' 8h, mean 7h.
        Assert.Equal({"3", "4", "2", "2", "50%", "3h 00min", "4h 00min", "7h 00min"}, cards)
        ' One Aberta (01) and two Fechada (02, 03); month 04 has no situation, and the other
        ' company's row is excluded.
        Assert.Contains("1 aberta(s) · 2 fechada(s)", html)
    End Sub

End Class
