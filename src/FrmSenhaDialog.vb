' Builds a fixed-size, dark password prompt entirely in code. The caller shows it with ShowDialog,
' checks for DialogResult.OK and then reads Senha, which returns the masked text box's contents
' directly.
Imports System.Windows.Forms
Imports System.Drawing

Public Class FrmSenhaDialog
    Inherits Form

    ''' <summary>
    ''' Kept as a field so the Senha property can still read it after the dialog returns.
    ''' </summary>
    Private ReadOnly txtSenha As New TextBox

    Public ReadOnly Property Senha As String
        Get
            Return txtSenha.Text
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are optional, so New FrmSenhaDialog() gives the default title and prompt.
    ''' </summary>
    Public Sub New(Optional titulo As String = "Autenticação", Optional mensagem As String = "Informe a senha:")

        Me.Text = titulo
        Me.Size = New Size(360, 175)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = Color.FromArgb(20, 20, 20)

        Dim lblMsg As New Label() With {
            .Text = mensagem,
            .Location = New Point(20, 15),
            .AutoSize = True,
            .ForeColor = Color.Gainsboro
        }
        Me.Controls.Add(lblMsg)

        txtSenha.Location = New Point(20, 45)
        txtSenha.Size = New Size(300, 26)
        txtSenha.UseSystemPasswordChar = True
        txtSenha.BackColor = Color.FromArgb(45, 45, 45)
        txtSenha.ForeColor = Color.White
        txtSenha.BorderStyle = BorderStyle.FixedSingle
        Me.Controls.Add(txtSenha)

        ' Each button carries a DialogResult, so under ShowDialog a click sets the result and
        ' closes the form without a Click handler.
        Dim btnOK As New Button() With {
            .Text = "OK",
            .Location = New Point(130, 90),
            .Size = New Size(90, 32),
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Color.Firebrick,
            .ForeColor = Color.White,
            .DialogResult = DialogResult.OK
        }

        Dim btnCancel As New Button() With {
            .Text = "Cancelar",
            .Location = New Point(230, 90),
            .Size = New Size(90, 32),
            .FlatStyle = FlatStyle.Flat,
            .ForeColor = Color.Gainsboro,
            .DialogResult = DialogResult.Cancel
        }

        Me.Controls.Add(btnOK)
        Me.Controls.Add(btnCancel)
        ' Enter triggers OK and Escape triggers Cancel through these two assignments.
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
    End Sub

End Class
