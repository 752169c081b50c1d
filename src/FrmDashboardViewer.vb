' Shows HTML from a caller-supplied generator inside an embedded WebView2, with a toolbar to
' regenerate it or open it in the default browser. On Load, the WebView2 runtime is started with
' its own data folder, and only then is the first page rendered. The last generated HTML is kept
' in _htmlAtual and shared by the refresh and browser paths. If startup fails, the user is offered
' the browser and the form closes.
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' Visualizador interno de dashboards HTML, usando WinForms WebView2.
''' Renderiza o HTML dentro do próprio aplicativo SeldaRen.
''' </summary>
Public Class FrmDashboardViewer

    ''' <summary>
    ''' Called again on every refresh, so each click can produce fresh content.
    ''' </summary>
    Private ReadOnly _gerador As Func(Of String)
    ''' <summary>
    ''' Starting empty lets BtnNavegador_Click tell that nothing has been generated yet.
    ''' </summary>
    Private _htmlAtual As String = ""

    Public Sub New(ByVal titulo As String, ByVal gerador As Func(Of String))
        _gerador = gerador
        Me.Text = titulo
        Me.Size = New Size(1320, 860)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(900, 600)

        ' ── Barra superior com ações ──
        _pnlTopo.Dock = DockStyle.Top
        _pnlTopo.Height = 44
        _pnlTopo.BackColor = Color.FromArgb(242, 237, 228)

        _btnAtualizar.Text = "↻  Atualizar"
        _btnAtualizar.Size = New Size(110, 30)
        _btnAtualizar.Location = New Point(10, 7)
        _btnAtualizar.FlatStyle = FlatStyle.Flat
        _btnAtualizar.BackColor = Color.FromArgb(163, 116, 46)
        _btnAtualizar.ForeColor = Color.White
        AddHandler _btnAtualizar.Click, AddressOf BtnAtualizar_Click

        _btnNavegador.Text = "Abrir no navegador"
        _btnNavegador.Size = New Size(150, 30)
        _btnNavegador.Location = New Point(130, 7)
        _btnNavegador.FlatStyle = FlatStyle.Flat
        AddHandler _btnNavegador.Click, AddressOf BtnNavegador_Click

        _pnlTopo.Controls.Add(_btnAtualizar)
        _pnlTopo.Controls.Add(_btnNavegador)

        _wv.Dock = DockStyle.Fill

        Me.Controls.Add(_wv)
        ' The Fill control is added before the Top panel because WinForms docks in reverse order.
        ' The panel takes its 44 pixels first and the WebView fills the rest.
        Me.Controls.Add(_pnlTopo)

        AddHandler Me.Load, AddressOf FrmLoad
    End Sub

    ''' <summary>Recarrega o HTML do gerador dentro do WebView2.</summary>
    Private Sub CarregarHtml()
        ' Needs CoreWebView2 to be ready. Before FrmLoad finishes it is Nothing, and the caller's
        ' Catch reports the error.
        _htmlAtual = _gerador()

        ' NavigateToString tem limite de tamanho; para HTMLs grandes usa arquivo temporário.
        If System.Text.Encoding.UTF8.GetByteCount(_htmlAtual) < 1500000 Then
            _wv.CoreWebView2.NavigateToString(_htmlAtual)
        Else
            Dim tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                $"dash_seldaren_{Date.Now:yyyyMMddHHmmssfff}.html")
            System.IO.File.WriteAllText(tmp, _htmlAtual, System.Text.Encoding.UTF8)
            _wv.CoreWebView2.Navigate(New Uri(tmp).AbsoluteUri)
        End If
    End Sub

    Private Sub BtnAtualizar_Click(sender As Object, e As EventArgs)
        Try
            CarregarHtml()
        Catch ex As Exception
            MessageBox.Show($"Erro ao atualizar:{Environment.NewLine}{ex.Message}", "Dashboard",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub BtnNavegador_Click(sender As Object, e As EventArgs)
        Try
            ' HTML is generated only if nothing was shown yet. Otherwise the browser gets exactly
            ' what is on screen, even if it is stale.
            If String.IsNullOrEmpty(_htmlAtual) Then _htmlAtual = _gerador()
            Dim tmp = System.IO.Path.Combine(System.IO.Path.GetTempPath(),
                $"dash_seldaren_{Date.Now:yyyyMMddHHmmss}.html")
            System.IO.File.WriteAllText(tmp, _htmlAtual, System.Text.Encoding.UTF8)
            ' Mono's shell execute hands no file to xdg-open, so on Linux xdg-open opens it.
            Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("xdg-open", $"""{tmp}"""),
                             New ProcessStartInfo(tmp) With {.UseShellExecute = True}))
        Catch ex As Exception
            MessageBox.Show($"Erro ao abrir no navegador:{Environment.NewLine}{ex.Message}", "Dashboard",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Async Sub FrmLoad(sender As Object, e As EventArgs)
        Try
            ' Pasta de dados própria do WebView2.
            Dim pastaDados = System.IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "SeldaRen", "WebView2")
            ' Passing Nothing uses the installed runtime. The dedicated data folder keeps the
            ' cache and profile out of the program's own folder.
            Dim env = Await Microsoft.Web.WebView2.Core.CoreWebView2Environment.CreateAsync(Nothing, pastaDados)
            Await _wv.EnsureCoreWebView2Async(env)
            CarregarHtml()
        Catch ex As Exception
            ' Fallback: se o WebView2 não estiver disponível, oferece abrir no navegador.
            Dim r = MessageBox.Show(
                "Não foi possível iniciar o visualizador interno (WebView2):" & Environment.NewLine &
                ex.Message & Environment.NewLine & Environment.NewLine &
                "Deseja abrir o dashboard no navegador padrão?",
                "Visualizador interno", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If r = DialogResult.Yes Then
                ' If the failure came before any generation, _htmlAtual is empty and the generator
                ' runs here. Errors are shown by that handler's own message box.
                BtnNavegador_Click(Nothing, EventArgs.Empty)
            End If
            ' The form closes whichever answer was chosen.
            Me.Close()
        End Try
    End Sub
End Class
