Public Class AxSocial

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    ' Banco do cliente (ESOCIAL_WORKSPACE) e porta DevTools do Chrome desta sessão RPA.
    Private _ws As WorkspaceManager.WorkspaceInfo
    Private _porta As Integer
    ' Um trabalho por vez (como no AxDCTFWeb).
    Private _processando As Boolean = False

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

#Region "FAP"

    Private _fap As FapScraper

    ''' <summary>Coleta o FAP da raiz do CNPJ no Chrome desta sessão RPA (porta _porta) para ESOCIAL_FAP_COLETA.</summary>
    Private Sub btnFap_Click(sender As Object, e As EventArgs) Handles btnFap.Click
        If _processando Then
            MessageBox.Show("Já está processando. Aguarde.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim cnpj = CnpjDigitos()
        _fap = New FapScraper With {.Porta = _porta, .ConnString = _ws.ConnStringCliente, .LogCallback = AddressOf Log}
        _processando = True
        btnFap.Enabled = False
        Task.Run(Sub()
                     Try
                         Dim qtd = _fap.ColetarFap(cnpj)
                         Log($"FAP: {qtd} registro(s) gravado(s) em ESOCIAL_FAP_COLETA.")
                         Invoke(Sub() MessageBox.Show($"FAP concluído: {qtd} registro(s) gravado(s).", "FAP", MessageBoxButtons.OK, MessageBoxIcon.Information))
                     Catch ex As Exception
                         Log("ERRO: " & ex.Message)
                     Finally
                         Try
                             Invoke(Sub()
                                        _processando = False
                                        btnFap.Enabled = True
                                    End Sub)
                         Catch
                         End Try
                     End Try
                 End Sub)
    End Sub

    Private Sub btnCancelarFap_Click(sender As Object, e As EventArgs) Handles btnCancelarFap.Click
        If _fap Is Nothing OrElse Not _processando Then Return
        _fap.Cancelar()
        Log("FAP: cancelamento solicitado.")
    End Sub

#End Region

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
