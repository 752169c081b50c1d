''' <summary>
''' Fills a combo with the companies the logged-in user may access. Each of four buttons opens a
''' module form for the chosen company: it copies the company's CNPJ, and for three of them its
''' corporate name, into that form's labels, then hides this one.
''' </summary>
Public Class FrmPrincipal

    Private Sub FrmPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' PopularCombo returns how many companies it loaded. Zero only shows a notice, and the
        ' form stays open with an empty combo.
        If EmpresasAutorizadas.PopularCombo(cboEmpresa, Program.UsuarioLogado) = 0 Then
            MessageBox.Show("Seu usuario nao tem empresas vinculadas em Ax_Acesso.", "Acesso",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ' When Selecionada returns Nothing the click does nothing, so no module opens without a
        ' CNPJ.
        Dim empresa = EmpresasAutorizadas.Selecionada(cboEmpresa)
        If empresa Is Nothing Then Return

        AxSocial.Label1.Text = empresa.CNPJ
        AxSocial.Label2.Text = empresa.RazaoSocial
        AxSocial.Show()
        ' Hide rather than Close keeps this form and its combo selection alive behind the module.
        Hide()

    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        Dim empresa = EmpresasAutorizadas.Selecionada(cboEmpresa)
        If empresa Is Nothing Then Return

        ' Only the CNPJ is passed here, unlike the other three buttons.
        AxDCTFWeb.Label1.Text = empresa.CNPJ
        AxDCTFWeb.Show()
        Hide()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        Dim empresa = EmpresasAutorizadas.Selecionada(cboEmpresa)
        If empresa Is Nothing Then Return

        AxPERDComp.Label1.Text = empresa.CNPJ
        AxPERDComp.Label2.Text = empresa.RazaoSocial
        AxPERDComp.Show()
        Hide()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click

        Dim empresa = EmpresasAutorizadas.Selecionada(cboEmpresa)
        If empresa Is Nothing Then Return

        AxPagamentos.Label1.Text = empresa.CNPJ
        AxPagamentos.Label2.Text = empresa.RazaoSocial
        AxPagamentos.Show()
        Hide()
    End Sub

End Class
