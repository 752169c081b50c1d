''' <summary>
''' Windows Forms dialog for splitting one company's pending payroll competences (year and month)
''' into date ranges, each of which becomes its own e-Social request. On load it makes sure the
''' partition table exists, then lists the company's unrequested competences with how many
''' partitions each already has. Selecting a row, toggling the checkbox or changing the day count
''' redraws a preview built by the shared GerarParticoes, the same routine Save uses to write rows.
''' Save replaces a competence's unrequested partitions and skips any competence with a requested
''' one. Remove deletes unrequested partitions. Both reload the list afterwards.
''' </summary>
Public Class FrmParticaoSolicitacao

    ''' <summary>
    ''' Each database method opens its own connection from this string, so no connection is held
    ''' between calls.
    ''' </summary>
    Private ReadOnly _connString As String
    ''' <summary>
    ''' Filters the listed competences and is written into every inserted partition row;
    ''' _razaoSocial is only shown in the label.
    ''' </summary>
    Private ReadOnly _cnpj As String
    Private ReadOnly _razaoSocial As String

    Public Sub New(connString As String, cnpj As String, razaoSocial As String)
        InitializeComponent()
        _connString = connString
        _cnpj = cnpj
        _razaoSocial = razaoSocial
    End Sub

    Private Sub FrmParticaoSolicitacao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblEmpresa.Text = $"{_cnpj}  —  {_razaoSocial}"
        ' Order matters: the table must exist before CarregarCompetencias, whose subquery counts
        ' rows in it. If creation fails, the error is shown and loading continues, so the listing
        ' query then reports its own error.
        GarantirTabelaParticao()
        CarregarCompetencias()
    End Sub

    ' =========================================================================
    '  Cria a tabela de partições (idempotente — segura re-executar)
    ' =========================================================================
    Private Sub GarantirTabelaParticao()
        Try
            Using cn As New Microsoft.Data.SqlClient.SqlConnection(_connString)
                cn.Open()
                ' The foreign key needs dbo.ESOCIAL_FolhaSituacao to exist already for the CREATE
                ' to succeed, and ON DELETE CASCADE removes a competence's partitions when the
                ' competence row is deleted.
                Using cmd As New Microsoft.Data.SqlClient.SqlCommand(
                    "IF OBJECT_ID('dbo.ESOCIAL_FolhaParticao','U') IS NULL
             BEGIN
                 CREATE TABLE dbo.ESOCIAL_FolhaParticao (
                     Id               INT IDENTITY(1,1) PRIMARY KEY,
                     FolhaSituacaoId  INT          NOT NULL,
                     CNPJ             VARCHAR(20)  NOT NULL,
                     Ano              VARCHAR(4)   NOT NULL,
                     Mes              VARCHAR(2)   NOT NULL,
                     DataInicio       DATE         NOT NULL,
                     DataFim          DATE         NOT NULL,
                     NumSolicitacao   VARCHAR(50)  NULL,
                     DataSolicitacao  DATETIME     NULL,
                     DataDownload     DATETIME     NULL,
                     DataCriacao      DATETIME     NOT NULL DEFAULT GETDATE(),
                     CONSTRAINT FK_FolhaParticao_FolhaSituacao
                         FOREIGN KEY (FolhaSituacaoId)
                         REFERENCES dbo.ESOCIAL_FolhaSituacao(Id)
                         ON DELETE CASCADE
                 );
                 CREATE INDEX IX_FolhaParticao_Folha
                     ON dbo.ESOCIAL_FolhaParticao(FolhaSituacaoId);
                 CREATE INDEX IX_FolhaParticao_NumSol
                     ON dbo.ESOCIAL_FolhaParticao(NumSolicitacao);
             END", cn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show($"Erro ao criar tabela de partições:{Environment.NewLine}{ex.Message}",
                            "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' =========================================================================
    '  Lista as competências da empresa ainda não solicitadas
    ' =========================================================================
    Private Sub CarregarCompetencias()
        ' Clearing before the Try leaves the grid empty if the query fails; AtualizarPrevia below
        ' still runs either way.
        grdCompetencias.Rows.Clear()
        Try
            Using cn As New Microsoft.Data.SqlClient.SqlConnection(_connString)
                cn.Open()
                ' TRY_CAST drops rows whose Mes is not a number from 1 to 12, so rows listed here
                ' always carry a month GerarParticoes accepts.
                Using cmd As New Microsoft.Data.SqlClient.SqlCommand(
                    "SELECT f.Id, TRIM(f.Ano) AS Ano, TRIM(f.Mes) AS Mes,
                    (SELECT COUNT(*) FROM ESOCIAL_FolhaParticao p
                      WHERE p.FolhaSituacaoId=f.Id) AS QtdParticoes
               FROM ESOCIAL_FolhaSituacao f
              WHERE f.CNPJ=@CNPJ AND f.DataSolicitacao IS NULL
                AND TRY_CAST(f.Mes AS INT) BETWEEN 1 AND 12
              ORDER BY f.Ano, f.Mes", cn)
                    cmd.Parameters.AddWithValue("@CNPJ", _cnpj)
                    Using dr = cmd.ExecuteReader()
                        While dr.Read()
                            Dim qtd = Convert.ToInt32(dr("QtdParticoes"))
                            ' Cells are later read by the names colId, colAno and colMes, so this
                            ' value order must match the grid's columns. PadLeft turns "3" into
                            ' "03", and a count of 0 shows "Mês inteiro".
                            grdCompetencias.Rows.Add(
                                dr("Id"),
                                dr("Ano").ToString(),
                                dr("Mes").ToString().PadLeft(2, "0"c),
                                If(qtd > 0, $"{qtd} partição(ões)", "Mês inteiro"))
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show($"Erro ao carregar competências:{Environment.NewLine}{ex.Message}",
                            "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        AtualizarPrevia()
    End Sub

    ' =========================================================================
    '  Calcula os intervalos de data. Cada intervalo vira uma solicitação.
    '  Último intervalo com menos de 2×intervalo dias é absorvido por ele
    '  (evita "sobra" de poucos dias).
    ' =========================================================================
    Public Shared Function GerarParticoes(ano As Integer, mes As Integer,
                                           intervaloDias As Integer) _
                                           As List(Of Tuple(Of Date, Date))
        Dim result As New List(Of Tuple(Of Date, Date))
        ' Invalid input yields an empty list, which callers treat as nothing to preview or insert.
        If mes < 1 OrElse mes > 12 OrElse ano < 1900 Then Return result

        Dim ini As New Date(ano, mes, 1)
        Dim fim As New Date(ano, mes, Date.DaysInMonth(ano, mes))

        Dim d As Date = ini
        ' Example, January with 10 days: 01–10 leaves 21 days, 11–20 leaves 11, and 21–30 leaves
        ' 1, which is absorbed. The result is three partitions, the last one 21–31. An interval at
        ' least as long as the month gives a single 01–31 range.
        While d <= fim
            Dim fimParticao = d.AddDays(intervaloDias - 1)
            If fimParticao > fim Then fimParticao = fim
            ' Absorve sobra final: se o que sobrar for MENOR que o próprio
            ' intervalo (menos de 2×intervalo no total), fecha nesta partição.
            If (fim - fimParticao).Days > 0 AndAlso (fim - fimParticao).Days < intervaloDias Then fimParticao = fim
            result.Add(Tuple.Create(d, fimParticao))
            ' The next partition starts the day after this one ends. Once fimParticao reaches fim,
            ' d passes fim and the loop stops.
            d = fimParticao.AddDays(1)
        End While
        Return result
    End Function

    Private Sub AtualizarPrevia()
        grdPrevia.Rows.Clear()
        nudDias.Enabled = chkParticionar.Checked

        ' The preview is drawn only when partitioning is on and a row is selected; otherwise it
        ' stays cleared.
        If Not chkParticionar.Checked OrElse grdCompetencias.SelectedRows.Count = 0 Then Return

        ' Only one selected row is previewed even when several are selected, while Save applies
        ' the same interval to all of them.
        Dim row = grdCompetencias.SelectedRows(0)
        Dim ano As Integer
        Dim mes As Integer
        ' TryParse returns early on empty or non-numeric cells instead of throwing; the padded
        ' "03" parses to 3.
        If Not Integer.TryParse(Convert.ToString(row.Cells("colAno").Value), ano) OrElse
           Not Integer.TryParse(Convert.ToString(row.Cells("colMes").Value), mes) Then Return

        ' This uses the same function and interval as Save, so the preview shows exactly the
        ' ranges that would be written.
        For Each par In GerarParticoes(ano, mes, Convert.ToInt32(nudDias.Value))
            grdPrevia.Rows.Add(par.Item1.ToString("dd/MM/yyyy"), par.Item2.ToString("dd/MM/yyyy"))
        Next
    End Sub

    ''' <summary>
    ''' This handler and the two below all just redraw the preview, keeping it in step with
    ''' selection, checkbox and day count.
    ''' </summary>
    Private Sub grdCompetencias_SelectionChanged(sender As Object, e As EventArgs) _
        Handles grdCompetencias.SelectionChanged
        AtualizarPrevia()
    End Sub

    Private Sub chkParticionar_CheckedChanged(sender As Object, e As EventArgs) _
        Handles chkParticionar.CheckedChanged
        AtualizarPrevia()
    End Sub

    Private Sub nudDias_ValueChanged(sender As Object, e As EventArgs) _
        Handles nudDias.ValueChanged
        AtualizarPrevia()
    End Sub

    ' =========================================================================
    '  Grava o particionamento das competências selecionadas
    '  (substitui particionamentos anteriores ainda não solicitadas)
    ' =========================================================================
    Private Sub btnSalvar_Click(sender As Object, e As EventArgs) Handles btnSalvar.Click
        If grdCompetencias.SelectedRows.Count = 0 Then
            MessageBox.Show("Selecione pelo menos uma competência.", "Atenção",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Unchecking means no split at all, so this delegates to Remover, which repeats the
        ' selection check and shows its own messages.
        If Not chkParticionar.Checked Then
            ' Desmarcado = volta à rotina normal de mês inteiro (remove partição)
            btnRemover_Click(sender, e)
            Return
        End If

        ' A single interval is applied to every selected competence.
        Dim intervalo = Convert.ToInt32(nudDias.Value)
        Dim qtdCompetencias As Integer = 0
        Dim qtdParticoes As Integer = 0

        Try
            Using cn As New Microsoft.Data.SqlClient.SqlConnection(_connString)
                cn.Open()
                ' For each competence, the check, delete and insert run on the shared connection,
                ' and each statement commits on its own. If an exception stops the loop,
                ' competences handled before it keep their changes, and the summary and reload are
                ' skipped.
                For Each row As DataGridViewRow In grdCompetencias.SelectedRows
                    Dim folhaId = Convert.ToInt32(row.Cells("colId").Value)
                    Dim ano = Convert.ToInt32(row.Cells("colAno").Value)
                    Dim mes = Convert.ToInt32(row.Cells("colMes").Value)
                    ' Convert.ToInt32 parses the padded "03". A month out of range is skipped
                    ' without a message and is not counted.
                    If mes < 1 OrElse mes > 12 Then Continue For

                    ' Não re-particiona se já há partição solicitada no e-Social
                    Using cmdChk As New Microsoft.Data.SqlClient.SqlCommand(
                        "SELECT COUNT(*) FROM ESOCIAL_FolhaParticao
                          WHERE FolhaSituacaoId=@Id AND DataSolicitacao IS NOT NULL", cn)
                        cmdChk.Parameters.AddWithValue("@Id", folhaId)
                        ' One requested partition blocks the whole competence, and its rows are
                        ' left untouched. The warning appears per competence and the loop moves on
                        ' to the next.
                        If Convert.ToInt32(cmdChk.ExecuteScalar()) > 0 Then
                            MessageBox.Show($"A competência {mes:00}/{ano} já possui partição(ões) SOLICITADA(s) " &
                                            "no e-Social e não pode ser re-particionada.",
                                            "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Continue For
                        End If
                    End Using

                    ' Remove particionamento anterior ainda não solicitado
                    Using cmdDel As New Microsoft.Data.SqlClient.SqlCommand(
                        "DELETE FROM ESOCIAL_FolhaParticao
                          WHERE FolhaSituacaoId=@Id AND DataSolicitacao IS NULL", cn)
                        cmdDel.Parameters.AddWithValue("@Id", folhaId)
                        ' Clearing unrequested rows first means saving again with another interval
                        ' replaces the split instead of adding to it.
                        cmdDel.ExecuteNonQuery()
                    End Using

                    For Each par In GerarParticoes(ano, mes, intervalo)
                        Using cmdIns As New Microsoft.Data.SqlClient.SqlCommand(
                            "INSERT INTO ESOCIAL_FolhaParticao
                               (FolhaSituacaoId, CNPJ, Ano, Mes, DataInicio, DataFim)
                             VALUES (@FolhaId, @CNPJ, @Ano, @Mes, @Ini, @Fim)", cn)
                            cmdIns.Parameters.AddWithValue("@FolhaId", folhaId)
                            cmdIns.Parameters.AddWithValue("@CNPJ", _cnpj)
                            ' Ano and Mes are stored as text to fit the VARCHAR columns, with
                            ' month 7 becoming "07". NumSolicitacao and the request and download
                            ' dates stay NULL, and DataCriacao takes its default.
                            cmdIns.Parameters.AddWithValue("@Ano", ano.ToString())
                            cmdIns.Parameters.AddWithValue("@Mes", mes.ToString("00"))
                            cmdIns.Parameters.AddWithValue("@Ini", par.Item1)
                            cmdIns.Parameters.AddWithValue("@Fim", par.Item2)
                            cmdIns.ExecuteNonQuery()
                            qtdParticoes += 1
                        End Using
                    Next
                    ' Counted only for competences that reached the insert step; blocked or
                    ' skipped ones are excluded from the summary.
                    qtdCompetencias += 1
                Next
            End Using

            MessageBox.Show(
                $"{qtdCompetencias} competência(s) particionada(s), {qtdParticoes} partição(ões) gravada(s)." & Environment.NewLine &
                "A próxima Solicitação XML gerará um pedido por partição.",
                "Particionamento salvo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The reload refreshes the partition counts in the status column and clears the grid,
            ' so the selection is lost.
            CarregarCompetencias()
        Catch ex As Exception
            MessageBox.Show($"Erro ao salvar particionamento:{Environment.NewLine}{ex.Message}",
                            "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ' =========================================================================
    '  Remove o particionamento das competências selecionadas (após desmarcar),
    '  voltando o processo normal (uma solicitação por mês)
    ' =========================================================================
    Private Sub btnRemover_Click(sender As Object, e As EventArgs) Handles btnRemover.Click
        If grdCompetencias.SelectedRows.Count = 0 Then
            MessageBox.Show("Selecione pelo menos uma competência.", "Atenção",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Sums affected rows across all selected competences. Requested partitions are not deleted
        ' and so are not counted.
        Dim removidas As Integer = 0
        Try
            Using cn As New Microsoft.Data.SqlClient.SqlConnection(_connString)
                cn.Open()
                For Each row As DataGridViewRow In grdCompetencias.SelectedRows
                    Dim folhaId = Convert.ToInt32(row.Cells("colId").Value)
                    Using cmd As New Microsoft.Data.SqlClient.SqlCommand(
                        "DELETE FROM ESOCIAL_FolhaParticao
                          WHERE FolhaSituacaoId=@Id AND DataSolicitacao IS NULL", cn)
                        cmd.Parameters.AddWithValue("@Id", folhaId)
                        removidas += cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using

            MessageBox.Show(
                $"{removidas} partição(ões) removida(s). As competências voltam à rotina normal " &
                "(mês inteiro).",
                "Particionamento removido", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CarregarCompetencias()
        Catch ex As Exception
            MessageBox.Show($"Erro ao remover particionamento:{Environment.NewLine}{ex.Message}",
                            "Erro", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnFechar_Click(sender As Object, e As EventArgs) Handles btnFechar.Click
        Close()
    End Sub

End Class
