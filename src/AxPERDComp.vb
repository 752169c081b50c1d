Public Class AxPERDComp

    ' Label1 traz o CNPJ e Label2 a razão social, preenchidos pelo FrmPrincipal antes do Show.

    ''' <summary>Thread-safe.</summary>
    Private Sub Log(msg As String)
        If lstLog.InvokeRequired Then
            lstLog.Invoke(New Action(Of String)(AddressOf Log), msg)
            Return
        End If
        lstLog.Items.Add($"[{Date.Now:HH:mm:ss}] {msg}")
        lstLog.TopIndex = lstLog.Items.Count - 1
    End Sub

#Region "Voltar"

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        FrmPrincipal.Show()
        Me.Close()
    End Sub

#End Region

End Class
