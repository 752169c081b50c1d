' Creates payroll-status periods for one company in its own database. Label3 names the database
' and Label2 supplies the CNPJ. Each month between the two pickers gets a row, plus a month 13 for
' each year touched, all marked ADD. Existing periods are kept, and the final message counts
' inserted versus kept rows.
Imports Microsoft.Data.SqlClient
Imports System.Windows.Forms

Public Class FrmVigencias

    Private _workspace As WorkspaceManager.WorkspaceInfo

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Close()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim dataInicio As Date = DateTimePicker1.Value
        Dim dataFim As Date = DateTimePicker2.Value

        ' Mesmo servidor/credenciais do banco central (robo.config.json), no banco do cliente.
        Dim strConn = New SqlConnectionStringBuilder(Config.ConnStringCentral) With {.InitialCatalog = Label3.Text, .TrustServerCertificate = False, .Encrypt = True}.ConnectionString
        ' NOT EXISTS skips a CNPJ, year and month that is already stored. TRY_CAST compares year
        ' and month as numbers, so a stored month of 1 matches the padded 01 sent here.
        Dim sqlInsert As String = "INSERT INTO ESOCIAL_FolhaSituacao (cnpj, Ano, Mes, Situacao, DataCriacao, CRIADO_FERRAMENTA) " &
                         "SELECT @CNPJ, @ANO, @MES, @SITUACAO, GETDATE(), @FERRAMENTA " &
                         "WHERE NOT EXISTS (SELECT 1 FROM ESOCIAL_FolhaSituacao  " &
                         "                  WHERE cnpj = @CNPJ  " &
                         "                    AND TRY_CAST(Ano AS INT) = TRY_CAST(@ANO AS INT)  " &
                         "                    AND TRY_CAST(Mes AS INT) = TRY_CAST(@MES AS INT))"

        ' Starting on day 1 includes the end month whenever dataFim falls anywhere inside it.
        Dim dataAtual As New Date(dataInicio.Year, dataInicio.Month, 1)
        Dim contadorInserido As Integer = 0
        Dim contadorDescartado As Integer = 0

        Using conn As New SqlConnection(strConn)
            conn.Open()

            ' Each call builds a fresh command on the one open connection. ExecuteNonQuery returns
            ' 1 when the row was inserted and 0 when the guard filtered it out, which drives the
            ' counters.
            Dim inserirPeriodo = Sub(ano As String, mes As String)
                                     Using cmd As New SqlCommand(sqlInsert, conn)
                                         cmd.Parameters.Add("@CNPJ", SqlDbType.VarChar, 14).Value = Label2.Text
                                         cmd.Parameters.Add("@ANO", SqlDbType.VarChar, 4).Value = ano
                                         cmd.Parameters.Add("@MES", SqlDbType.VarChar, 2).Value = mes
                                         cmd.Parameters.Add("@SITUACAO", SqlDbType.VarChar, 50).Value = "ADD"
                                         cmd.Parameters.Add("@FERRAMENTA", SqlDbType.VarChar, 1).Value = "S"

                                         Dim linhas As Integer = cmd.ExecuteNonQuery()
                                         If linhas > 0 Then
                                             contadorInserido += 1
                                         Else
                                             contadorDescartado += 1
                                         End If
                                     End Using
                                 End Sub


            ' For example, mid-November of one year to the 10th of February of the next gives
            ' months 11, 12, 01 and 02. The loop below then adds month 13 for both years, six
            ' calls in all.
            While dataAtual <= dataFim
                inserirPeriodo(dataAtual.Year.ToString(), dataAtual.Month.ToString("D2"))
                dataAtual = dataAtual.AddMonths(1)
            End While

            ' Runs once per year in the range. If the start is after the end within one year, no
            ' monthly rows are made, but month 13 is still attempted.
            For ano As Integer = dataInicio.Year To dataFim.Year
                inserirPeriodo(ano.ToString(), "13")
            Next
        End Using

        MessageBox.Show("Período gerado com sucesso!" & vbCrLf &
                        $"{contadorInserido} competência(s) incluída(s), " &
                        $"{contadorDescartado} já existente(s) (mantidas).",
                        "Sucesso", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Close()

    End Sub

End Class
