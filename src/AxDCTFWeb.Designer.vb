<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AxDCTFWeb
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

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AxDCTFWeb))
        TabControl1 = New TabControl()
        TabPage1 = New TabPage()
        Label1 = New Label()
        Button5 = New Button()
        Panel1 = New Panel()
        Button3 = New Button()
        Button2 = New Button()
        Button6 = New Button()
        prgBarra = New ProgressBar()
        Button1 = New Button()
        TabPage2 = New TabPage()
        lstLog = New ListBox()
        TabControl1.SuspendLayout()
        TabPage1.SuspendLayout()
        Panel1.SuspendLayout()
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
        TabPage1.Controls.Add(Button5)
        TabPage1.Controls.Add(Panel1)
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
        Label1.BackColor = Color.Transparent
        Label1.Font = New Font("Segoe UI", 12F, FontStyle.Bold, GraphicsUnit.Point, CByte(0))
        Label1.ForeColor = Color.Gold
        Label1.Location = New Point(645, 666)
        Label1.Name = "Label1"
        Label1.Size = New Size(0, 28)
        Label1.TabIndex = 16
        Label1.Visible = False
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
        ' Panel1
        ' 
        Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), Image)
        Panel1.BackgroundImageLayout = ImageLayout.Stretch
        Panel1.Controls.Add(Button3)
        Panel1.Controls.Add(Button2)
        Panel1.Controls.Add(Button6)
        Panel1.Controls.Add(prgBarra)
        Panel1.Controls.Add(Button1)
        Panel1.Location = New Point(0, 6)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(1237, 688)
        Panel1.TabIndex = 1
        ' 
        ' Button3
        ' 
        Button3.Location = New Point(971, 91)
        Button3.Name = "Button3"
        Button3.Size = New Size(176, 29)
        Button3.TabIndex = 2
        Button3.Text = "Gerar Planilha CSV"
        Button3.UseVisualStyleBackColor = True
        Button3.Visible = False
        ' 
        ' Button2
        ' 
        Button2.Location = New Point(754, 520)
        Button2.Name = "Button2"
        Button2.Size = New Size(115, 29)
        Button2.TabIndex = 1
        Button2.Text = "Prosseguir"
        Button2.UseVisualStyleBackColor = True
        ' 
        ' Button6
        ' 
        Button6.BackColor = Color.Firebrick
        Button6.FlatStyle = FlatStyle.Popup
        Button6.ForeColor = Color.White
        Button6.Location = New Point(754, 614)
        Button6.Name = "Button6"
        Button6.Size = New Size(115, 38)
        Button6.TabIndex = 15
        Button6.Text = "Gerar planilha"
        Button6.UseVisualStyleBackColor = False
        ' 
        ' prgBarra
        ' 
        prgBarra.Location = New Point(971, 40)
        prgBarra.Name = "prgBarra"
        prgBarra.Size = New Size(190, 30)
        prgBarra.TabIndex = 13
        prgBarra.Visible = False
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(341, 365)
        Button1.Name = "Button1"
        Button1.Size = New Size(94, 29)
        Button1.TabIndex = 0
        Button1.Text = "Acessar"
        Button1.UseVisualStyleBackColor = True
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
        lstLog.Font = New Font("Roboto Bk", 10.8F)
        lstLog.ForeColor = Color.White
        lstLog.HorizontalScrollbar = True
        lstLog.Location = New Point(6, 6)
        lstLog.Name = "lstLog"
        lstLog.ScrollAlwaysVisible = True
        lstLog.Size = New Size(1171, 682)
        lstLog.TabIndex = 11
        ' 
        ' AxDCTFWeb
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(1217, 768)
        Controls.Add(TabControl1)
        MaximizeBox = False
        Name = "AxDCTFWeb"
        Text = "AxDCTFWeb"
        TabControl1.ResumeLayout(False)
        TabPage1.ResumeLayout(False)
        TabPage1.PerformLayout()
        Panel1.ResumeLayout(False)
        TabPage2.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents Panel1 As Panel
    Friend WithEvents prgBarra As ProgressBar
    Friend WithEvents Button1 As Button
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents lstLog As ListBox
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents CheckBox1 As CheckBox
End Class
