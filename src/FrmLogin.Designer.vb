<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmLogin
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    Friend WithEvents lblMsg As Label
    Friend WithEvents pnlEmail As Panel
    Friend WithEvents lblEmailCap As Label
    Friend WithEvents txtEmail As TextBox
    Friend WithEvents btnEnviarCodigo As Button
    Friend WithEvents pnlCodigo As Panel
    Friend WithEvents txtCodigo As TextBox
    Friend WithEvents btnEntrar As Button
    Friend WithEvents btnReenviar As Button
    Friend WithEvents btnVoltar As Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(FrmLogin))
        lblMsg = New Label()
        pnlEmail = New Panel()
        lblEmailCap = New Label()
        txtEmail = New TextBox()
        btnEnviarCodigo = New Button()
        pnlCodigo = New Panel()
        Label1 = New Label()
        txtCodigo = New TextBox()
        btnEntrar = New Button()
        btnReenviar = New Button()
        btnVoltar = New Button()
        lblEnviado = New Label()
        PictureBox1 = New PictureBox()
        Button1 = New Button()
        pnlEmail.SuspendLayout()
        pnlCodigo.SuspendLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblMsg
        ' 
        lblMsg.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        lblMsg.Dock = DockStyle.Bottom
        lblMsg.Font = New Font("Segoe UI", 9.5F)
        lblMsg.Location = New Point(0, 449)
        lblMsg.Name = "lblMsg"
        lblMsg.Padding = New Padding(12, 4, 12, 4)
        lblMsg.Size = New Size(1011, 43)
        lblMsg.TabIndex = 2
        ' 
        ' pnlEmail
        ' 
        pnlEmail.BackColor = Color.Black
        pnlEmail.BackgroundImageLayout = ImageLayout.None
        pnlEmail.Controls.Add(lblEmailCap)
        pnlEmail.Controls.Add(txtEmail)
        pnlEmail.Controls.Add(btnEnviarCodigo)
        pnlEmail.Location = New Point(85, 137)
        pnlEmail.Name = "pnlEmail"
        pnlEmail.Size = New Size(454, 200)
        pnlEmail.TabIndex = 0
        ' 
        ' lblEmailCap
        ' 
        lblEmailCap.AutoSize = True
        lblEmailCap.BackColor = Color.Black
        lblEmailCap.Font = New Font("Segoe UI", 9.5F)
        lblEmailCap.ForeColor = Color.Silver
        lblEmailCap.Location = New Point(20, 43)
        lblEmailCap.Name = "lblEmailCap"
        lblEmailCap.Size = New Size(224, 21)
        lblEmailCap.TabIndex = 0
        lblEmailCap.Text = "Informe seu e-mail cadastrado:"
        ' 
        ' txtEmail
        ' 
        txtEmail.Font = New Font("Segoe UI", 9.5F)
        txtEmail.Location = New Point(20, 70)
        txtEmail.Name = "txtEmail"
        txtEmail.Size = New Size(380, 29)
        txtEmail.TabIndex = 1
        ' 
        ' btnEnviarCodigo
        ' 
        btnEnviarCodigo.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        btnEnviarCodigo.FlatStyle = FlatStyle.Flat
        btnEnviarCodigo.Font = New Font("Segoe UI", 9.5F)
        btnEnviarCodigo.ForeColor = Color.White
        btnEnviarCodigo.Location = New Point(20, 116)
        btnEnviarCodigo.Name = "btnEnviarCodigo"
        btnEnviarCodigo.Size = New Size(380, 34)
        btnEnviarCodigo.TabIndex = 2
        btnEnviarCodigo.Text = "Enviar codigo de acesso"
        btnEnviarCodigo.UseVisualStyleBackColor = False
        ' 
        ' pnlCodigo
        ' 
        pnlCodigo.BackColor = Color.Black
        pnlCodigo.Controls.Add(Label1)
        pnlCodigo.Controls.Add(txtCodigo)
        pnlCodigo.Controls.Add(btnEntrar)
        pnlCodigo.Controls.Add(btnReenviar)
        pnlCodigo.Controls.Add(btnVoltar)
        pnlCodigo.Location = New Point(82, 150)
        pnlCodigo.Name = "pnlCodigo"
        pnlCodigo.Size = New Size(472, 241)
        pnlCodigo.TabIndex = 1
        pnlCodigo.Visible = False
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.BackColor = Color.Black
        Label1.Font = New Font("Segoe UI", 9.5F)
        Label1.ForeColor = Color.Silver
        Label1.Location = New Point(153, 30)
        Label1.Name = "Label1"
        Label1.Size = New Size(180, 21)
        Label1.TabIndex = 5
        Label1.Text = "Informe código recebido"
        ' 
        ' txtCodigo
        ' 
        txtCodigo.Font = New Font("Consolas", 22F, FontStyle.Bold)
        txtCodigo.Location = New Point(153, 57)
        txtCodigo.MaxLength = 6
        txtCodigo.Name = "txtCodigo"
        txtCodigo.Size = New Size(200, 50)
        txtCodigo.TabIndex = 1
        txtCodigo.TextAlign = HorizontalAlignment.Center
        ' 
        ' btnEntrar
        ' 
        btnEntrar.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        btnEntrar.FlatStyle = FlatStyle.Flat
        btnEntrar.Font = New Font("Segoe UI", 9.5F)
        btnEntrar.ForeColor = Color.White
        btnEntrar.Location = New Point(69, 130)
        btnEntrar.Name = "btnEntrar"
        btnEntrar.Size = New Size(380, 34)
        btnEntrar.TabIndex = 2
        btnEntrar.Text = "Entrar"
        btnEntrar.UseVisualStyleBackColor = False
        ' 
        ' btnReenviar
        ' 
        btnReenviar.Font = New Font("Segoe UI", 9.5F)
        btnReenviar.Location = New Point(69, 193)
        btnReenviar.Name = "btnReenviar"
        btnReenviar.Size = New Size(185, 35)
        btnReenviar.TabIndex = 3
        btnReenviar.Text = "Reenviar código"
        btnReenviar.UseVisualStyleBackColor = True
        ' 
        ' btnVoltar
        ' 
        btnVoltar.Font = New Font("Segoe UI", 9.5F)
        btnVoltar.Location = New Point(264, 193)
        btnVoltar.Name = "btnVoltar"
        btnVoltar.Size = New Size(185, 35)
        btnVoltar.TabIndex = 4
        btnVoltar.Text = "Trocar e-mail"
        btnVoltar.UseVisualStyleBackColor = True
        ' 
        ' lblEnviado
        ' 
        lblEnviado.Font = New Font("Segoe UI", 9.5F)
        lblEnviado.Location = New Point(58, 449)
        lblEnviado.Name = "lblEnviado"
        lblEnviado.Size = New Size(380, 36)
        lblEnviado.TabIndex = 0
        ' 
        ' PictureBox1
        ' 
        PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), Image)
        PictureBox1.BackgroundImageLayout = ImageLayout.Stretch
        PictureBox1.Location = New Point(0, 43)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(1008, 403)
        PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBox1.TabIndex = 7
        PictureBox1.TabStop = False
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(896, 456)
        Button1.Name = "Button1"
        Button1.Size = New Size(94, 29)
        Button1.TabIndex = 8
        Button1.Text = "ByPass"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' FrmLogin
        ' 
        AcceptButton = btnEnviarCodigo
        AutoScaleDimensions = New SizeF(9F, 21F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(1011, 492)
        Controls.Add(Button1)
        Controls.Add(pnlCodigo)
        Controls.Add(pnlEmail)
        Controls.Add(lblMsg)
        Controls.Add(lblEnviado)
        Controls.Add(PictureBox1)
        Font = New Font("Segoe UI", 9.5F)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "FrmLogin"
        ShowIcon = False
        StartPosition = FormStartPosition.CenterScreen
        Text = "Autorização de acesso"
        pnlEmail.ResumeLayout(False)
        pnlEmail.PerformLayout()
        pnlCodigo.ResumeLayout(False)
        pnlCodigo.PerformLayout()
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents lblEnviado As Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Button1 As Button
End Class
