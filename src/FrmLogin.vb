''' <summary>
''' A login window that authenticates an e-mail address in one of two ways and then opens
''' FrmPrincipal. In the e-mail panel, sending a code runs in the background. If no user exists yet,
''' it registers the address; otherwise it requires the address to be authorized. It then requests a
''' code and flushes pending mail, and on success it switches to the code panel. Entering the code
''' validates it in the background and maps each result to a message. Both successful routes set
''' EmailAutenticado, DialogResult and Program.UsuarioLogado, then show FrmPrincipal and close.
''' </summary>
Public Class FrmLogin

    <System.ComponentModel.Browsable(False)>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Property EmailAutenticado As String = ""

    Public Sub New()
        InitializeComponent()
        ' teclado numérico puro no campo de codigo
        AddHandler txtCodigo.KeyPress, Sub(s, ev)
                                           If Not Char.IsControl(ev.KeyChar) AndAlso
                                              Not Char.IsDigit(ev.KeyChar) Then ev.Handled = True
                                       End Sub
    End Sub

    Private Sub Mensagem(texto As String, Optional erro As Boolean = False)
        ' Errors show in red and other messages in dark green, so a single label serves both.
        lblMsg.ForeColor = If(erro, Color.Firebrick, Color.FromArgb(0, 110, 40))
        lblMsg.Text = texto
    End Sub

    Private Sub btnVoltar_Click(sender As Object, e As EventArgs) Handles btnVoltar.Click
        pnlCodigo.Visible = False
        pnlEmail.Visible = True
        ' Enter is pointed back at sending a code, reversing the switch made when the code panel
        ' was shown.
        Me.AcceptButton = btnEnviarCodigo
        txtEmail.Focus()
        Mensagem("")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        FrmPrincipal.Show()
        Me.Close()
    End Sub

    Private Sub Button1_Click_2(sender As Object, e As EventArgs) Handles Button1.Click
        Dim senha As String = ""


        If Me.txtEmail.Text = "" Then
            MessageBox.Show("Informe um e-mail válido !")
            Exit Sub
        End If

        Using frm As New FrmSenhaDialog("Autenticação", "Informe a senha para continuar:")
            ' Cancelling the dialog exits silently with no message.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            senha = frm.Senha
        End Using

        ' This route needs a non-empty configured password that matches exactly and an authorized
        ' address. When Config.SenhaBypass is empty, this route always fails.
        If Config.SenhaBypass <> "" AndAlso senha = Config.SenhaBypass AndAlso
           AutorizacaoAcesso.UsuarioAutorizado(Me.txtEmail.Text) Then
            Me.EmailAutenticado = Me.txtEmail.Text
            Me.DialogResult = DialogResult.OK
            Program.UsuarioLogado = EmailAutenticado
            FrmPrincipal.Show()
            Me.Close()
        Else
            MessageBox.Show("Senha inválida.", "Acesso negado", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If

    End Sub

    Private Async Sub btnEnviarCodigo_Click(sender As Object, e As EventArgs) Handles btnEnviarCodigo.Click, btnReenviar.Click
        Dim email = txtEmail.Text.Trim()
        If Not email.Contains("@"c) OrElse email.Length < 6 Then
            Mensagem("Informe um e-mail valido.", True) : Exit Sub
        End If
        If Not EmailLocaweb.Configurado Then
            Mensagem("O envio de e-mail nao esta configurado neste aplicativo. Contate o administrador do sistema.", True) : Exit Sub
        End If

        ' Both send buttons are disabled while awaiting so a second click cannot start a parallel
        ' request. Finally re-enables them on every outcome.
        UseWaitCursor = True : btnEnviarCodigo.Enabled = False : btnReenviar.Enabled = False
        Mensagem("Verificando o e-mail no servidor...")
        Try
            ' roda no ThreadPool (Task.Run) e aguarda sem travar a tela
            Await Task.Run(Sub()
                               ' With an empty user base, the first address to request a code is
                               ' registered, which bootstraps the first user.
                               If Not AutorizacaoAcesso.ExisteAlgumUsuario() Then
                                   AutorizacaoAcesso.CadastrarUsuario(email, Nothing)
                               ElseIf Not AutorizacaoAcesso.UsuarioAutorizado(email) Then
                                   ' Exceptions thrown inside Task.Run resurface at the Await and
                                   ' land in the Catch blocks on the UI thread.
                                   Throw New UnauthorizedAccessException(
                                       "E-mail nao cadastrado ou inativo. Peca ao administrador para libera-lo em BX_USUARIOS.")
                               End If
                               AutorizacaoAcesso.Solicitar(email)
                               ' Pending messages are sent right away. An Ok count of zero is
                               ' treated as a failed send, showing UltimoErro or a placeholder.
                               Dim r = Mensageria.ProcessarPendentes(Nothing)
                               If r.Ok = 0 Then
                                   Throw New InvalidOperationException($"Falha no envio do e-mail: {If(String.IsNullOrEmpty(r.UltimoErro), "(sem detalhe)", r.UltimoErro)}" & vbCrLf & "Tente 'Reenviar codigo' em instantes.")
                               End If
                           End Sub)

            ' Reached only when the background work finished without throwing, so the panel switch
            ' never happens on failure.
            lblEnviado.Text = "Enviamos um codigo de 6 digitos para:" & vbCrLf & email
            pnlEmail.Visible = False : pnlCodigo.Visible = True
            txtCodigo.Clear() : txtCodigo.Focus()
            ' Enter now submits the code instead of resending it.
            Me.AcceptButton = btnEntrar
            Mensagem("Codigo enviado. Ele vale por 10 minutos.")
        Catch ex As UnauthorizedAccessException
            Mensagem(ex.Message, True)
        Catch ex As Microsoft.Data.SqlClient.SqlException
            Mensagem("Sem conexao com o servidor de banco de dados: " & ex.Message & vbCrLf & "Confira rede/VPN e se a porta 1433 esta liberada.", True)
        Catch ex As Exception
            Mensagem(ex.Message, True)
        Finally
            UseWaitCursor = False : btnEnviarCodigo.Enabled = True : btnReenviar.Enabled = True
        End Try
    End Sub

    Private Async Sub btnEntrar_Click(sender As Object, e As EventArgs) Handles btnEntrar.Click
        ' The code's length is not checked here; Validar decides whether it is correct.
        Dim email = txtEmail.Text.Trim(), cod = txtCodigo.Text.Trim()
        UseWaitCursor = True : btnEntrar.Enabled = False
        Try
            Dim r = Await Task.Run(Function() AutorizacaoAcesso.Validar(email, cod))
            Select Case r
                Case ResultadoValidacao.Ok
                    Me.EmailAutenticado = email.ToLowerInvariant()
                    Me.DialogResult = DialogResult.OK
                    Program.UsuarioLogado = Me.EmailAutenticado
                    FrmPrincipal.Show()
                    Me.Close()
                Case ResultadoValidacao.Expirado
                    Mensagem("Codigo expirado. Clique em 'Reenviar codigo'.", True)
                Case ResultadoValidacao.SemCodigoPendente
                    Mensagem("Nenhum codigo pendente. Clique em 'Reenviar codigo'.", True)
                Case ResultadoValidacao.TentativasEsgotadas
                    Mensagem("Tentativas esgotadas. Clique em 'Reenviar codigo' para gerar outro.", True)
                ' Any result not listed above, including a wrong code, falls through to the
                ' generic message.
                Case Else
                    Mensagem("Codigo incorreto. Confira e tente de novo.", True)
            End Select
        Catch ex As Microsoft.Data.SqlClient.SqlException
            Mensagem("Sem conexao com o servidor de banco de dados: " & ex.Message, True)
        Catch ex As Exception
            Mensagem(ex.Message, True)
        Finally
            UseWaitCursor = False : btnEntrar.Enabled = True
        End Try
    End Sub

End Class
