''' <summary>
''' Loads configuration and shows the login dialog; only when it returns OK is the authenticated
''' email stored in UsuarioLogado and the main form run, otherwise Main ends.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Stays empty until login succeeds, then holds the email set in Main.
    ''' </summary>
    Public Property UsuarioLogado As String = ""

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Captura qualquer exceção fatal do WinForms e exibe mensagem clara
        AddHandler Application.ThreadException,
            Sub(s, e)
                MessageBox.Show(
                    "Erro inesperado:" & Environment.NewLine & Environment.NewLine & e.Exception.Message,
                    "Robo ReceitanetBX",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End Sub

        Config.Carregar()

        Using frm As New FrmLogin()
            If frm.ShowDialog() <> DialogResult.OK Then
                Return
            End If

            UsuarioLogado = frm.EmailAutenticado
        End Using

        ' Reached only after a successful login, so UsuarioLogado is already filled.
        Application.Run(FrmPrincipal)
    End Sub

End Module
