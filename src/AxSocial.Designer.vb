<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AxSocial
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        TabControl1 = New TabControl()
        TabPage1 = New TabPage()
        Label1 = New Label()
        Label2 = New Label()
        Button5 = New Button()
        TabPage2 = New TabPage()
        lstLog = New ListBox()
        btnAbrirEsocial = New Button()
        btnSelecionarEmpresa = New Button()
        btnMapearFolha = New Button()
        btnSolicitarXml = New Button()
        btnCapturarNumeros = New Button()
        btnBaixarXml = New Button()
        dtpInicio = New DateTimePicker()
        dtpFim = New DateTimePicker()
        cboFase = New ComboBox()
        btnTotalizadores = New Button()
        btnCancelar = New Button()
        pbProgresso = New ProgressBar()
        lblStatus = New Label()
        TabControl1.SuspendLayout()
        TabPage1.SuspendLayout()
        TabPage2.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabControl1
        ' 
        TabControl1.Controls.Add(TabPage1)
        TabControl1.Controls.Add(TabPage2)
        TabControl1.Location = New Point(12, 12)
        TabControl1.Name = "TabControl1"
        TabControl1.SelectedIndex = 0
        TabControl1.Size = New Size(1188, 744)
        TabControl1.TabIndex = 11
        ' 
        ' TabPage1
        ' 
        TabPage1.BackColor = Color.Black
        TabPage1.Controls.Add(Label1)
        TabPage1.Controls.Add(Label2)
        TabPage1.Controls.Add(Button5)
        TabPage1.Controls.Add(btnAbrirEsocial)
        TabPage1.Controls.Add(btnSelecionarEmpresa)
        TabPage1.Controls.Add(btnMapearFolha)
        TabPage1.Controls.Add(btnSolicitarXml)
        TabPage1.Controls.Add(btnCapturarNumeros)
        TabPage1.Controls.Add(btnBaixarXml)
        TabPage1.Controls.Add(dtpInicio)
        TabPage1.Controls.Add(dtpFim)
        TabPage1.Controls.Add(cboFase)
        TabPage1.Controls.Add(btnTotalizadores)
        TabPage1.Controls.Add(btnCancelar)
        TabPage1.Controls.Add(pbProgresso)
        TabPage1.Controls.Add(lblStatus)
        TabPage1.Location = New Point(4, 29)
        TabPage1.Name = "TabPage1"
        TabPage1.Padding = New Padding(3)
        TabPage1.Size = New Size(1180, 711)
        TabPage1.TabIndex = 0
        TabPage1.Text = "RPA"
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        Label1.ForeColor = Color.Gold
        Label1.Location = New Point(20, 20)
        Label1.Name = "Label1"
        Label1.TabIndex = 16
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Font = New Font("Segoe UI", 12F, FontStyle.Bold)
        Label2.ForeColor = Color.White
        Label2.Location = New Point(20, 55)
        Label2.Name = "Label2"
        Label2.TabIndex = 17
        ' 
        ' Button5
        ' 
        Button5.BackColor = Color.Firebrick
        Button5.FlatStyle = FlatStyle.Popup
        Button5.ForeColor = Color.White
        Button5.Location = New Point(992, 661)
        Button5.Name = "Button5"
        Button5.Size = New Size(169, 44)
        Button5.TabIndex = 14
        Button5.Text = "Voltar"
        Button5.UseVisualStyleBackColor = False
        ' 
        ' btnAbrirEsocial
        ' 
        btnAbrirEsocial.BackColor = Color.DarkSlateGray
        btnAbrirEsocial.FlatStyle = FlatStyle.Popup
        btnAbrirEsocial.ForeColor = Color.White
        btnAbrirEsocial.Location = New Point(20, 110)
        btnAbrirEsocial.Name = "btnAbrirEsocial"
        btnAbrirEsocial.Size = New Size(220, 44)
        btnAbrirEsocial.TabIndex = 20
        btnAbrirEsocial.Text = "Abrir eSocial"
        btnAbrirEsocial.UseVisualStyleBackColor = False
        ' 
        ' btnSelecionarEmpresa
        ' 
        btnSelecionarEmpresa.BackColor = Color.DarkSlateGray
        btnSelecionarEmpresa.FlatStyle = FlatStyle.Popup
        btnSelecionarEmpresa.ForeColor = Color.White
        btnSelecionarEmpresa.Location = New Point(250, 110)
        btnSelecionarEmpresa.Name = "btnSelecionarEmpresa"
        btnSelecionarEmpresa.Size = New Size(220, 44)
        btnSelecionarEmpresa.TabIndex = 21
        btnSelecionarEmpresa.Text = "Selecionar empresa"
        btnSelecionarEmpresa.UseVisualStyleBackColor = False
        ' 
        ' btnMapearFolha
        ' 
        btnMapearFolha.BackColor = Color.DarkSlateGray
        btnMapearFolha.FlatStyle = FlatStyle.Popup
        btnMapearFolha.ForeColor = Color.White
        btnMapearFolha.Location = New Point(20, 170)
        btnMapearFolha.Name = "btnMapearFolha"
        btnMapearFolha.Size = New Size(220, 44)
        btnMapearFolha.TabIndex = 22
        btnMapearFolha.Text = "Mapear situação da folha"
        btnMapearFolha.UseVisualStyleBackColor = False
        ' 
        ' btnSolicitarXml
        ' 
        btnSolicitarXml.BackColor = Color.DarkSlateGray
        btnSolicitarXml.FlatStyle = FlatStyle.Popup
        btnSolicitarXml.ForeColor = Color.White
        btnSolicitarXml.Location = New Point(20, 230)
        btnSolicitarXml.Name = "btnSolicitarXml"
        btnSolicitarXml.Size = New Size(220, 44)
        btnSolicitarXml.TabIndex = 23
        btnSolicitarXml.Text = "Solicitar XML"
        btnSolicitarXml.UseVisualStyleBackColor = False
        ' 
        ' btnCapturarNumeros
        ' 
        btnCapturarNumeros.BackColor = Color.DarkSlateGray
        btnCapturarNumeros.FlatStyle = FlatStyle.Popup
        btnCapturarNumeros.ForeColor = Color.White
        btnCapturarNumeros.Location = New Point(250, 230)
        btnCapturarNumeros.Name = "btnCapturarNumeros"
        btnCapturarNumeros.Size = New Size(220, 44)
        btnCapturarNumeros.TabIndex = 24
        btnCapturarNumeros.Text = "Capturar números"
        btnCapturarNumeros.UseVisualStyleBackColor = False
        ' 
        ' btnBaixarXml
        ' 
        btnBaixarXml.BackColor = Color.DarkSlateGray
        btnBaixarXml.FlatStyle = FlatStyle.Popup
        btnBaixarXml.ForeColor = Color.White
        btnBaixarXml.Location = New Point(480, 230)
        btnBaixarXml.Name = "btnBaixarXml"
        btnBaixarXml.Size = New Size(220, 44)
        btnBaixarXml.TabIndex = 25
        btnBaixarXml.Text = "Baixar XML"
        btnBaixarXml.UseVisualStyleBackColor = False
        ' 
        ' dtpInicio
        ' 
        dtpInicio.CustomFormat = "MM/yyyy"
        dtpInicio.Format = DateTimePickerFormat.Custom
        dtpInicio.Location = New Point(20, 300)
        dtpInicio.Name = "dtpInicio"
        dtpInicio.ShowUpDown = True
        dtpInicio.Size = New Size(110, 27)
        dtpInicio.TabIndex = 26
        ' 
        ' dtpFim
        ' 
        dtpFim.CustomFormat = "MM/yyyy"
        dtpFim.Format = DateTimePickerFormat.Custom
        dtpFim.Location = New Point(140, 300)
        dtpFim.Name = "dtpFim"
        dtpFim.ShowUpDown = True
        dtpFim.Size = New Size(110, 27)
        dtpFim.TabIndex = 27
        ' 
        ' cboFase
        ' 
        cboFase.DropDownStyle = ComboBoxStyle.DropDownList
        cboFase.Items.AddRange(New Object() {"ANTES", "DEPOIS"})
        cboFase.Location = New Point(260, 300)
        cboFase.Name = "cboFase"
        cboFase.Size = New Size(110, 28)
        cboFase.TabIndex = 28
        ' 
        ' btnTotalizadores
        ' 
        btnTotalizadores.BackColor = Color.DarkSlateGray
        btnTotalizadores.FlatStyle = FlatStyle.Popup
        btnTotalizadores.ForeColor = Color.White
        btnTotalizadores.Location = New Point(380, 292)
        btnTotalizadores.Name = "btnTotalizadores"
        btnTotalizadores.Size = New Size(220, 44)
        btnTotalizadores.TabIndex = 29
        btnTotalizadores.Text = "Capturar totalizadores"
        btnTotalizadores.UseVisualStyleBackColor = False
        ' 
        ' btnCancelar
        ' 
        btnCancelar.BackColor = Color.DarkOrange
        btnCancelar.FlatStyle = FlatStyle.Popup
        btnCancelar.ForeColor = Color.White
        btnCancelar.Location = New Point(20, 370)
        btnCancelar.Name = "btnCancelar"
        btnCancelar.Size = New Size(220, 44)
        btnCancelar.TabIndex = 30
        btnCancelar.Text = "Cancelar"
        btnCancelar.UseVisualStyleBackColor = False
        ' 
        ' pbProgresso
        ' 
        pbProgresso.Location = New Point(20, 620)
        pbProgresso.Name = "pbProgresso"
        pbProgresso.Size = New Size(950, 24)
        pbProgresso.TabIndex = 31
        ' 
        ' lblStatus
        ' 
        lblStatus.AutoSize = True
        lblStatus.ForeColor = Color.White
        lblStatus.Location = New Point(20, 661)
        lblStatus.Name = "lblStatus"
        lblStatus.TabIndex = 32
        ' 
        ' btnVigencias, btnParticoes, btnDashboard, btnDashboardNavegador
        ' 
        btnVigencias = New Button() With {.Name = "btnVigencias", .Text = "Vigências", .Location = New Point(992, 461), .Size = New Size(169, 44), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Popup}
        btnParticoes = New Button() With {.Name = "btnParticoes", .Text = "Partições", .Location = New Point(992, 511), .Size = New Size(169, 44), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Popup}
        btnDashboard = New Button() With {.Name = "btnDashboard", .Text = "Dashboard", .Location = New Point(992, 561), .Size = New Size(169, 44), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Popup}
        btnDashboardNavegador = New Button() With {.Name = "btnDashboardNavegador", .Text = "Dashboard (web)", .Location = New Point(992, 611), .Size = New Size(169, 44), .BackColor = Color.DimGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Popup}
        TabPage1.Controls.AddRange({btnVigencias, btnParticoes, btnDashboard, btnDashboardNavegador})
        ' btnFap (cancelado pelo btnCancelar)
        ' 
        btnFap = New Button() With {.Name = "btnFap", .Text = "FAP", .Location = New Point(250, 170), .Size = New Size(220, 44), .BackColor = Color.DarkSlateGray, .ForeColor = Color.White, .FlatStyle = FlatStyle.Popup}
        TabPage1.Controls.Add(btnFap)
        ' 
        ' TabPage2
        ' 
        TabPage2.BackColor = Color.Black
        TabPage2.Controls.Add(lstLog)
        TabPage2.Location = New Point(4, 29)
        TabPage2.Name = "TabPage2"
        TabPage2.Padding = New Padding(3)
        TabPage2.Size = New Size(1180, 711)
        TabPage2.TabIndex = 1
        TabPage2.Text = "LOG"
        ' 
        ' lstLog
        ' 
        lstLog.BackColor = Color.Black
        lstLog.BorderStyle = BorderStyle.None
        lstLog.ForeColor = Color.White
        lstLog.HorizontalScrollbar = True
        lstLog.Location = New Point(6, 6)
        lstLog.Name = "lstLog"
        lstLog.ScrollAlwaysVisible = True
        lstLog.Size = New Size(1171, 682)
        lstLog.TabIndex = 11
        ' 
        ' AxSocial
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(1217, 768)
        Controls.Add(TabControl1)
        MaximizeBox = False
        Name = "AxSocial"
        Text = "AxSocial"
        TabControl1.ResumeLayout(False)
        TabPage1.ResumeLayout(False)
        TabPage1.PerformLayout()
        TabPage2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents lstLog As ListBox
    Friend WithEvents Button5 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents btnAbrirEsocial As Button
    Friend WithEvents btnSelecionarEmpresa As Button
    Friend WithEvents btnMapearFolha As Button
    Friend WithEvents btnSolicitarXml As Button
    Friend WithEvents btnCapturarNumeros As Button
    Friend WithEvents btnBaixarXml As Button
    Friend WithEvents dtpInicio As DateTimePicker
    Friend WithEvents dtpFim As DateTimePicker
    Friend WithEvents cboFase As ComboBox
    Friend WithEvents btnTotalizadores As Button
    Friend WithEvents btnCancelar As Button
    Friend WithEvents pbProgresso As ProgressBar
    Friend WithEvents lblStatus As Label
    Friend WithEvents btnVigencias, btnParticoes, btnDashboard, btnDashboardNavegador As Button
    Friend WithEvents btnFap As Button
End Class
