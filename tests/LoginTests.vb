Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Windows.Forms

''' <summary>Login por codigo (AutorizacaoAcesso, Mensageria, EmailLocaweb) e menu principal, cada teste numa pasta nova.</summary>
Public Class LoginTests
    Inherits BancoTeste

    ' Catalogos da fila e dos codigos (Mensageria.ConnStr) e das empresas; o stand-in nao contata Data Source.
    Private Const Fila As String = "Data Source=localhost;Initial Catalog=FilaMensagensDb;"
    Private Const Central As String = "Data Source=localhost;Initial Catalog=eSocial;"
    ''' <summary>
    ''' Captured when the instance is built, before the constructor replaces it, so Dispose can put
    ''' back the central connection string.
    ''' </summary>
    Private ReadOnly _centralOriginal As String = Config.ConnStringCentral

    Public Sub New()
        Config.ConnStringCentral = Central
        ' The schema is applied to the central catalog so Ax_Acesso exists for the company tests.
        AplicarSchema(Central)
    End Sub

    ''' <summary>
    ''' Dispose undoes every shared setting these tests change: the central connection string, the
    ''' SMTP host and port, and the certificate callback set in NovoSmtp.
    ''' </summary>
    Public Overrides Sub Dispose()
        Config.ConnStringCentral = _centralOriginal
        Config.SmtpHost = Config.SMTP_HOST : Config.SmtpPorta = Config.SMTP_PORTA
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        MyBase.Dispose()
    End Sub

    Private Shared Function NovoEmail() As String
        ' Ten hex characters of a new GUID keep each address distinct, so codes and users from
        ' other tests never match.
        Return $"u{Guid.NewGuid().ToString("N").Substring(0, 10)}@teste.example"
    End Function

    ''' <summary>SMTP stand-in numa porta livre, com Config apontando para ele (a CA local nao esta no store do Mono).</summary>
    Private Shared Function NovoSmtp() As Smtp.ServidorSmtp
        ' The certificate folder is reused across runs, while each server gets its own mail
        ' folder, so CodigoRecebido sees only that server's messages.
        Dim srv As New Smtp.ServidorSmtp(PortalChromium.PortaLivre(),
            Portal.Certificado.Garantir(Path.Combine(Path.GetTempPath(), "smtp-teste-cert")),
            Path.Combine(Path.GetTempPath(), "smtp-teste-" & Guid.NewGuid().ToString("N")))
        srv.Iniciar()
        ' The callback returns True for every certificate, so the client accepts the local
        ' server's certificate.
        ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, e) True
        Config.SmtpHost = "127.0.0.1" : Config.SmtpPorta = srv.Porta
        Return srv
    End Function

    Private Shared Function CodigoRecebido(pasta As String, email As String) As String
        For Each f In Directory.GetFiles(pasta)
            ' Multiline mode lets ^ and $ match the "To:" header line of this address, then the
            ' pattern takes six digits wrapped in <b> further on. The doubled braces escape the
            ' interpolated string.
            Dim m = Regex.Match(File.ReadAllText(f), $"^To: {Regex.Escape(email)}\r?$[\s\S]*<b>(\d{{6}})</b>", RegexOptions.Multiline)
            If m.Success Then Return m.Groups(1).Value
        Next
        ' Nothing means no matching message yet, and the menu test keeps polling until a code
        ' appears.
        Return Nothing
    End Function

    <Fact>
    Public Sub CodigoEnfileiradoChegaPorSmtpEValeUmaVez()
        Dim srv = NovoSmtp()
        Try
            Dim email = NovoEmail()
            AutorizacaoAcesso.Solicitar(email)
            ' Mail goes out only when the queue is processed. One successful send is expected, and
            ' the last error is shown otherwise.
            Dim r = Mensageria.ProcessarPendentes()
            Assert.True(r.Ok = 1, r.UltimoErro)
            Dim codigo = CodigoRecebido(srv.Pasta, email)
            ' Validation ignores the e-mail's case, and a valid code is used up: the same code a
            ' second time finds nothing pending.
            Assert.Equal(ResultadoValidacao.Ok, AutorizacaoAcesso.Validar(email.ToUpperInvariant(), codigo))
            Assert.Equal(ResultadoValidacao.SemCodigoPendente, AutorizacaoAcesso.Validar(email, codigo))
        Finally
            srv.Parar()
        End Try
    End Sub

    <Fact>
    Public Sub ValidarDaCadaCasoSeuResultado()
        Dim email = NovoEmail()
        Assert.Equal(ResultadoValidacao.SemCodigoPendente, AutorizacaoAcesso.Validar(email, "123456"))
        AutorizacaoAcesso.Solicitar(email)
        Dim certo = Escalar(Fila, "SELECT CODIGO FROM BX_CODIGOS_ACESSO WHERE EMAIL = @p0", email).ToString()
        ' Picks a wrong code that can never equal the real one, whatever it is.
        Dim errado = If(certo = "000000", "000001", "000000")
        ' Four wrong tries each give CodigoIncorreto. The fifth gives TentativasEsgotadas, and
        ' after that even the right code is refused.
        For i = 1 To 4
            Assert.Equal(ResultadoValidacao.CodigoIncorreto, AutorizacaoAcesso.Validar(email, errado))
        Next
        Assert.Equal(ResultadoValidacao.TentativasEsgotadas, AutorizacaoAcesso.Validar(email, errado))
        Assert.Equal(ResultadoValidacao.TentativasEsgotadas, AutorizacaoAcesso.Validar(email, certo))

        ' Um novo pedido substitui o codigo esgotado; vencido, da Expirado.
        AutorizacaoAcesso.Solicitar(email)
        certo = Escalar(Fila, "SELECT CODIGO FROM BX_CODIGOS_ACESSO WHERE EMAIL = @p0", email).ToString()
        ' Moving the expiry one minute into the past makes the fresh code expire without waiting.
        Escalar(Fila, "UPDATE BX_CODIGOS_ACESSO SET DT_EXPIRA = @p1 WHERE EMAIL = @p0", email, Date.Now.AddMinutes(-1))
        Assert.Equal(ResultadoValidacao.Expirado, AutorizacaoAcesso.Validar(email, certo))
    End Sub

    <Fact>
    Public Sub SoUsuarioAtivoEAutorizado()
        Dim email = NovoEmail()
        ' The user table starts empty, so the first registration flips the result.
        Assert.False(AutorizacaoAcesso.ExisteAlgumUsuario())
        AutorizacaoAcesso.CadastrarUsuario(email, Nothing)
        Assert.True(AutorizacaoAcesso.ExisteAlgumUsuario())
        ' Authorization ignores the e-mail's case.
        Assert.True(AutorizacaoAcesso.UsuarioAutorizado(email.ToUpperInvariant()))
        Assert.False(AutorizacaoAcesso.UsuarioAutorizado(NovoEmail()))
        ' Clearing ATIVO directly in the table makes the same user unauthorized.
        Escalar(Fila, "UPDATE BX_USUARIOS SET ATIVO = 0 WHERE EMAIL = @p0", email)
        Assert.False(AutorizacaoAcesso.UsuarioAutorizado(email))
    End Sub

    ''' <summary>Acesso sem codigo (Button1): so com a senha de robo.config.json e para usuario ativo em BX_USUARIOS.</summary>
    <Fact>
    Public Sub AcessoSemCodigoPedeSenhaConfiguradaEUsuarioAtivo()
        Dim ativo = NovoEmail(), digitada = "", entrou As New List(Of Boolean)
        AutorizacaoAcesso.CadastrarUsuario(ativo, Nothing)
        ' While the login form shows its dialogs, the timer types the current password into the
        ' password dialog and closes any message box, so PerformClick can return.
        Using relogio As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler relogio.Tick,
                Sub()
                    For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                        If TypeOf f Is FrmSenhaDialog Then f.Controls.OfType(Of TextBox)().Single().Text = digitada : f.DialogResult = DialogResult.OK
                        If f.GetType().Name = "MessageBoxForm" Then f.Close()
                    Next
                End Sub
            relogio.Start()
            ' Each case is (typed password, configured password, e-mail). A typed password with
            ' none configured fails, the right password for an unregistered user fails, and the
            ' right password for the active user enters.
            For Each caso In {("<SENHA_BYPASS>", "", NovoEmail()), ("s3nha", "s3nha", NovoEmail()), ("s3nha", "s3nha", ativo)}
                digitada = caso.Item1 : Config.SenhaBypass = caso.Item2
                Using login As New FrmLogin()
                    login.Show()
                    Achar(login, "txtEmail").Text = caso.Item3
                    CType(Achar(login, "Button1"), Button).PerformClick()
                    ' The login form's DialogResult tells whether access was granted.
                    entrou.Add(login.DialogResult = DialogResult.OK)
                End Using
            Next
        End Using
        Config.SenhaBypass = ""
        ' A successful entry leaves the main menu open; it is closed here so it does not linger.
        For Each f In Application.OpenForms.OfType(Of FrmPrincipal)().ToList() : f.Close() : Next
        Assert.Equal({False, False, True}, entrou)
    End Sub

    Private Shared Sub Empresas(email As String)
        ' The first row stores the e-mail in upper case and the second as given, and both must
        ' count for this user. The third belongs to another address.
        Escalar(Central, "INSERT INTO Ax_Acesso (EMAIL, CNPJ, RAZAO_SOCIAL) VALUES (@p0, '11222333000181', 'ALFA LTDA')", email.ToUpperInvariant())
        Escalar(Central, "INSERT INTO Ax_Acesso (EMAIL, CNPJ, RAZAO_SOCIAL) VALUES (@p0, '45997418000153', 'BETA SA')", email)
        Escalar(Central, "INSERT INTO Ax_Acesso (EMAIL, CNPJ, RAZAO_SOCIAL) VALUES ('outro@teste.example', '33000167000101', 'GAMA SA')")
    End Sub

    <Fact>
    Public Sub PopularComboSoComAsEmpresasDoUsuario()
        Dim email = NovoEmail()
        Empresas(email)
        Using combo As New ComboBox With {.BindingContext = New BindingContext()}
            ' Both rows are found despite the case difference, and GAMA is left out.
            Assert.Equal(2, EmpresasAutorizadas.PopularCombo(combo, email))
            combo.SelectedIndex = 1
            Assert.Equal("45997418000153", EmpresasAutorizadas.Selecionada(combo).CNPJ)
        End Using
    End Sub

    ''' <summary>
    ''' O WindowsFormsSynchronizationContext do Mono posta por um unico controle, criado na primeira thread do
    ''' processo que usou WinForms; nos testes essa e outra thread, e os Await do FrmLogin nunca voltariam.
    ''' Este posta na thread que roda o programa, como o contexto real faz no programa.
    ''' </summary>
    Private NotInheritable Class ContextoDaThread
        Inherits SynchronizationContext
        ''' <summary>
        ''' The control's window belongs to the thread that builds this context, so posts run on
        ''' that thread's message loop.
        ''' </summary>
        Private ReadOnly _c As New Control()

        Public Sub New()
            ' Reading Handle creates the window at once on the constructing thread, so BeginInvoke
            ' works before any form is shown.
            Dim h = _c.Handle
        End Sub
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' Post queues the callback and returns (BeginInvoke), while Send below blocks until it
            ' has run (Invoke).
            _c.BeginInvoke(d, state)
        End Sub
        Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
            _c.Invoke(d, state)
        End Sub
    End Class

    Private Shared Function Achar(f As Form, nome As String) As Control
        ' Find with True searches nested containers too, and Single fails the test if the name is
        ' missing or repeated.
        Return f.Controls.Find(nome, True).Single()
    End Function

    ''' <summary>
    ''' O programa como o usuario o usa (Program.Main): e-mail, codigo que chega por SMTP, menu com as empresas,
    ''' Acessar abre o modulo sem encerrar o programa, Voltar traz o mesmo menu, fechar o menu encerra.
    ''' </summary>
    <Fact>
    Public Sub MenuContinuaAbertoComOModuloEVoltarTrazOMesmoMenu()
        Dim srv = NovoSmtp()
        Dim email = NovoEmail(), passos As New List(Of String)
        Empresas(email)
        ' The whole program runs on its own STA thread. A timer advances one step per tick,
        ' returning early until the form that step needs is on screen.
        Dim t As New Thread(
            Sub()
                Dim relogio As New System.Windows.Forms.Timer With {.Interval = 200}
                Dim etapa = 0, login As FrmLogin = Nothing, menu As FrmPrincipal = Nothing
                AddHandler relogio.Tick,
                    Sub()
                        ' Only visible forms count, so a hidden menu is not taken as open.
                        Dim abertos = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
                        Select Case etapa
                            Case 0
                                login = abertos.OfType(Of FrmLogin)().FirstOrDefault()
                                If login Is Nothing Then Return
                                Achar(login, "txtEmail").Text = email
                                CType(Achar(login, "btnEnviarCodigo"), Button).PerformClick()
                                etapa = 1
                            Case 1
                                Dim codigo = CodigoRecebido(srv.Pasta, email)
                                ' Waits until the message has arrived and the code panel is shown
                                ' before typing the code.
                                If codigo Is Nothing OrElse Not Achar(login, "pnlCodigo").Visible Then Return
                                Achar(login, "txtCodigo").Text = codigo
                                CType(Achar(login, "btnEntrar"), Button).PerformClick()
                                etapa = 2
                            Case 2
                                menu = abertos.OfType(Of FrmPrincipal)().FirstOrDefault()
                                ' Waits for the menu to appear and for the login form to leave the
                                ' screen.
                                If menu Is Nothing OrElse abertos.Contains(login) Then Return
                                Dim combo = CType(Achar(menu, "cboEmpresa"), ComboBox)
                                passos.Add($"empresas {combo.Items.Count}")
                                combo.SelectedIndex = 0
                                CType(Achar(menu, "Button5"), Button).PerformClick()
                                etapa = 3
                            Case 3
                                Dim modulo = abertos.OfType(Of AxPagamentos)().Single()
                                ' Records the module's labels and whether the menu is still
                                ' visible. The expected False means the menu is hidden, not
                                ' closed, while the module is open.
                                passos.Add($"{Achar(modulo, "Label1").Text} {Achar(modulo, "Label2").Text} menu visivel {menu.Visible}")
                                CType(Achar(modulo, "Button5"), Button).PerformClick()
                                etapa = 4
                            Case 4
                                ' Exactly one menu must be visible, and it must be the same
                                ' instance as before.
                                passos.Add($"menus visiveis {abertos.OfType(Of FrmPrincipal)().Count()} mesmo {abertos.Contains(menu)}")
                                relogio.Stop()
                                ' Closing the menu ends Program.Main, which lets the thread
                                ' finish.
                                menu.Close()
                        End Select
                    End Sub
                ' With AutoInstall off, WinForms does not replace the context set on the next line
                ' when the first control is created.
                WindowsFormsSynchronizationContext.AutoInstall = False
                SynchronizationContext.SetSynchronizationContext(New ContextoDaThread())
                relogio.Start()
                Try
                    ' Any exception from the program is recorded as a step, so the final
                    ' comparison shows its message.
                    Program.Main()
                Catch ex As Exception
                    passos.Add(ex.Message)
                End Try
            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' Join waits up to 90 seconds and returns False if the program never ended.
        Dim terminou = t.Join(90000)
        ' Restored before the assertions, so a failure below still leaves the default behavior in
        ' place.
        WindowsFormsSynchronizationContext.AutoInstall = True
        srv.Parar()
        Assert.Equal({"empresas 2", "11222333000181 ALFA LTDA menu visivel False", "menus visiveis 1 mesmo True"}, passos)
        Assert.True(terminou, "fechar o menu encerra o programa")
    End Sub

End Class
