Public Class AxSocial

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    ' Banco do cliente (ESOCIAL_WORKSPACE) e porta DevTools do Chrome desta sessão RPA.
    Private _ws As WorkspaceManager.WorkspaceInfo
    Private _porta As Integer

    ''' <summary>CNPJ do Label1, só dígitos (as consultas comparam CNPJ=@CNPJ).</summary>
    Private Function CnpjDigitos() As String
        Return New String(Label1.Text.Where(AddressOf Char.IsDigit).ToArray())
    End Function

    Private Sub AxSocial_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        _ws = WorkspaceManager.BuscarWorkspace(CnpjDigitos())
        If Not _ws.Encontrado Then
            Log("[ERRO] " & _ws.MensagemErro)
            MessageBox.Show(_ws.MensagemErro, "eSocial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        _porta = RpaPortaManager.ObterPortaLivre()
        Log($"Workspace {_ws.NomeBancoDados} — porta {_porta}.")
    End Sub

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New Action(Of String)(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

#Region "Vigências, partições e dashboard"

    ''' <summary>Banco do cliente encontrado no Load; senão avisa e devolve False.</summary>
    Private Function TemWorkspace() As Boolean
        If _ws.Encontrado Then Return True
        MessageBox.Show(_ws.MensagemErro, "eSocial", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Return False
    End Function

    Private Sub btnVigencias_Click(sender As Object, e As EventArgs) Handles btnVigencias.Click
        If Not TemWorkspace() Then Return
        FrmVigencias.Label2.Text = CnpjDigitos()
        FrmVigencias.Label3.Text = _ws.NomeBancoDados
        FrmVigencias.Show()
    End Sub

    Private Sub btnParticoes_Click(sender As Object, e As EventArgs) Handles btnParticoes.Click
        If Not TemWorkspace() Then Return
        Using f As New FrmParticaoSolicitacao(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
            f.ShowDialog(Me)
        End Using
    End Sub

    Private Sub btnDashboard_Click(sender As Object, e As EventArgs) Handles btnDashboard.Click
        If Not TemWorkspace() Then Return
        DashboardSolicitacoes.AbrirNoSistema(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
    End Sub

    Private Sub btnDashboardNavegador_Click(sender As Object, e As EventArgs) Handles btnDashboardNavegador.Click
        If Not TemWorkspace() Then Return
        DashboardSolicitacoes.Abrir(_ws.ConnStringCliente, CnpjDigitos(), Label2.Text)
    End Sub

#End Region

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
