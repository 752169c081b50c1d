<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrmParticaoSolicitacao
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        lblEmpresa = New Label()
        lblCompetencias = New Label()
        grdCompetencias = New DataGridView()
        colId = New DataGridViewTextBoxColumn()
        colAno = New DataGridViewTextBoxColumn()
        colMes = New DataGridViewTextBoxColumn()
        colParticoes = New DataGridViewTextBoxColumn()
        chkParticionar = New CheckBox()
        lblDias = New Label()
        nudDias = New NumericUpDown()
        lblDias2 = New Label()
        lblPrevia = New Label()
        grdPrevia = New DataGridView()
        colIni = New DataGridViewTextBoxColumn()
        colFim = New DataGridViewTextBoxColumn()
        btnSalvar = New Button()
        btnRemover = New Button()
        btnFechar = New Button()
        CType(grdCompetencias, ComponentModel.ISupportInitialize).BeginInit()
        CType(nudDias, ComponentModel.ISupportInitialize).BeginInit()
        CType(grdPrevia, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblEmpresa
        ' 
        lblEmpresa.Font = New Font("Roboto Bk", 10.8F)
        lblEmpresa.ForeColor = Color.White
        lblEmpresa.Location = New Point(17, 16)
        lblEmpresa.Name = "lblEmpresa"
        lblEmpresa.Size = New Size(937, 32)
        lblEmpresa.TabIndex = 0
        lblEmpresa.Text = "CNPJ — Razão Social"
        ' 
        ' lblCompetencias
        ' 
        lblCompetencias.ForeColor = Color.White
        lblCompetencias.Location = New Point(17, 56)
        lblCompetencias.Name = "lblCompetencias"
        lblCompetencias.Size = New Size(571, 27)
        lblCompetencias.TabIndex = 1
        lblCompetencias.Text = "Competências do mapeamento da folha (pendentes de solicitação):"
        ' 
        ' grdCompetencias
        ' 
        grdCompetencias.AllowUserToAddRows = False
        grdCompetencias.AllowUserToDeleteRows = False
        grdCompetencias.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdCompetencias.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdCompetencias.Columns.AddRange(New DataGridViewColumn() {colId, colAno, colMes, colParticoes})
        grdCompetencias.Location = New Point(17, 87)
        grdCompetencias.Margin = New Padding(3, 4, 3, 4)
        grdCompetencias.Name = "grdCompetencias"
        grdCompetencias.ReadOnly = True
        grdCompetencias.RowHeadersVisible = False
        grdCompetencias.RowHeadersWidth = 51
        grdCompetencias.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        grdCompetencias.Size = New Size(457, 501)
        grdCompetencias.TabIndex = 2
        ' 
        ' colId
        ' 
        colId.HeaderText = "Id"
        colId.MinimumWidth = 6
        colId.Name = "colId"
        colId.ReadOnly = True
        colId.Visible = False
        ' 
        ' colAno
        ' 
        colAno.HeaderText = "Ano"
        colAno.MinimumWidth = 6
        colAno.Name = "colAno"
        colAno.ReadOnly = True
        ' 
        ' colMes
        ' 
        colMes.HeaderText = "Mês"
        colMes.MinimumWidth = 6
        colMes.Name = "colMes"
        colMes.ReadOnly = True
        ' 
        ' colParticoes
        ' 
        colParticoes.HeaderText = "Partições"
        colParticoes.MinimumWidth = 6
        colParticoes.Name = "colParticoes"
        colParticoes.ReadOnly = True
        ' 
        ' chkParticionar
        ' 
        chkParticionar.Checked = True
        chkParticionar.CheckState = CheckState.Checked
        chkParticionar.ForeColor = Color.White
        chkParticionar.Location = New Point(497, 87)
        chkParticionar.Margin = New Padding(3, 4, 3, 4)
        chkParticionar.Name = "chkParticionar"
        chkParticionar.Size = New Size(457, 32)
        chkParticionar.TabIndex = 3
        chkParticionar.Text = "Solicitação particionada (intervalo de dias dentro do mês)"
        ' 
        ' lblDias
        ' 
        lblDias.ForeColor = Color.White
        lblDias.Location = New Point(497, 131)
        lblDias.Name = "lblDias"
        lblDias.Size = New Size(171, 27)
        lblDias.TabIndex = 4
        lblDias.Text = "Gerar solicitação a cada"
        ' 
        ' nudDias
        ' 
        nudDias.Location = New Point(669, 127)
        nudDias.Margin = New Padding(3, 4, 3, 4)
        nudDias.Maximum = New Decimal(New Integer() {28, 0, 0, 0})
        nudDias.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        nudDias.Name = "nudDias"
        nudDias.Size = New Size(63, 27)
        nudDias.TabIndex = 5
        nudDias.Value = New Decimal(New Integer() {10, 0, 0, 0})
        ' 
        ' lblDias2
        ' 
        lblDias2.Location = New Point(737, 131)
        lblDias2.Name = "lblDias2"
        lblDias2.Size = New Size(57, 27)
        lblDias2.TabIndex = 6
        lblDias2.Text = "dia(s)"
        ' 
        ' lblPrevia
        ' 
        lblPrevia.ForeColor = Color.White
        lblPrevia.Location = New Point(497, 173)
        lblPrevia.Name = "lblPrevia"
        lblPrevia.Size = New Size(457, 27)
        lblPrevia.TabIndex = 7
        lblPrevia.Text = "Prévia das partições (competência selecionada):"
        ' 
        ' grdPrevia
        ' 
        grdPrevia.AllowUserToAddRows = False
        grdPrevia.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grdPrevia.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        grdPrevia.Columns.AddRange(New DataGridViewColumn() {colIni, colFim})
        grdPrevia.Location = New Point(497, 203)
        grdPrevia.Margin = New Padding(3, 4, 3, 4)
        grdPrevia.Name = "grdPrevia"
        grdPrevia.ReadOnly = True
        grdPrevia.RowHeadersVisible = False
        grdPrevia.RowHeadersWidth = 51
        grdPrevia.Size = New Size(457, 324)
        grdPrevia.TabIndex = 8
        ' 
        ' colIni
        ' 
        colIni.HeaderText = "Data Início"
        colIni.MinimumWidth = 6
        colIni.Name = "colIni"
        colIni.ReadOnly = True
        ' 
        ' colFim
        ' 
        colFim.HeaderText = "Data Fim"
        colFim.MinimumWidth = 6
        colFim.Name = "colFim"
        colFim.ReadOnly = True
        ' 
        ' btnSalvar
        ' 
        btnSalvar.BackColor = Color.SeaGreen
        btnSalvar.FlatStyle = FlatStyle.Flat
        btnSalvar.ForeColor = Color.White
        btnSalvar.Location = New Point(497, 535)
        btnSalvar.Margin = New Padding(3, 4, 3, 4)
        btnSalvar.Name = "btnSalvar"
        btnSalvar.Size = New Size(147, 53)
        btnSalvar.TabIndex = 10
        btnSalvar.Text = "Salvar Particionamento"
        btnSalvar.UseVisualStyleBackColor = False
        ' 
        ' btnRemover
        ' 
        btnRemover.BackColor = Color.Firebrick
        btnRemover.FlatStyle = FlatStyle.Flat
        btnRemover.ForeColor = Color.White
        btnRemover.Location = New Point(650, 535)
        btnRemover.Margin = New Padding(3, 4, 3, 4)
        btnRemover.Name = "btnRemover"
        btnRemover.Size = New Size(157, 53)
        btnRemover.TabIndex = 11
        btnRemover.Text = "Remover Particionamento"
        btnRemover.UseVisualStyleBackColor = False
        ' 
        ' btnFechar
        ' 
        btnFechar.FlatStyle = FlatStyle.Flat
        btnFechar.ForeColor = Color.White
        btnFechar.Location = New Point(813, 535)
        btnFechar.Margin = New Padding(3, 4, 3, 4)
        btnFechar.Name = "btnFechar"
        btnFechar.Size = New Size(140, 53)
        btnFechar.TabIndex = 12
        btnFechar.Text = "Fechar"
        btnFechar.UseVisualStyleBackColor = True
        ' 
        ' FrmParticaoSolicitacao
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(965, 608)
        Controls.Add(lblEmpresa)
        Controls.Add(lblCompetencias)
        Controls.Add(grdCompetencias)
        Controls.Add(chkParticionar)
        Controls.Add(lblDias)
        Controls.Add(nudDias)
        Controls.Add(lblDias2)
        Controls.Add(lblPrevia)
        Controls.Add(grdPrevia)
        Controls.Add(btnSalvar)
        Controls.Add(btnRemover)
        Controls.Add(btnFechar)
        FormBorderStyle = FormBorderStyle.FixedDialog
        Margin = New Padding(3, 4, 3, 4)
        MaximizeBox = False
        Name = "FrmParticaoSolicitacao"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Solicitação de Download Particionada"
        CType(grdCompetencias, ComponentModel.ISupportInitialize).EndInit()
        CType(nudDias, ComponentModel.ISupportInitialize).EndInit()
        CType(grdPrevia, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

    Friend WithEvents lblEmpresa As Label
    Friend WithEvents lblCompetencias As Label
    Friend WithEvents grdCompetencias As DataGridView
    Friend WithEvents colId As DataGridViewTextBoxColumn
    Friend WithEvents colAno As DataGridViewTextBoxColumn
    Friend WithEvents colMes As DataGridViewTextBoxColumn
    Friend WithEvents colParticoes As DataGridViewTextBoxColumn
    Friend WithEvents chkParticionar As CheckBox
    Friend WithEvents lblDias As Label
    Friend WithEvents nudDias As NumericUpDown
    Friend WithEvents lblDias2 As Label
    Friend WithEvents lblPrevia As Label
    Friend WithEvents grdPrevia As DataGridView
    Friend WithEvents colIni As DataGridViewTextBoxColumn
    Friend WithEvents colFim As DataGridViewTextBoxColumn
    Friend WithEvents btnSalvar As Button
    Friend WithEvents btnRemover As Button
    Friend WithEvents btnFechar As Button
End Class
