<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AxPERDComp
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
        Button1 = New Button()
        Button2 = New Button()
        Button3 = New Button()
        Button4 = New Button()
        Button6 = New Button()
        TabPage2 = New TabPage()
        lstLog = New ListBox()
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
        TabPage1.Controls.Add(Button1)
        TabPage1.Controls.Add(Button2)
        TabPage1.Controls.Add(Button3)
        TabPage1.Controls.Add(Button4)
        TabPage1.Controls.Add(Button6)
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
        ' Button1
        ' 
        Button1.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        Button1.FlatStyle = FlatStyle.Flat
        Button1.ForeColor = Color.White
        Button1.Location = New Point(20, 110)
        Button1.Name = "Button1"
        Button1.Size = New Size(169, 44)
        Button1.TabIndex = 1
        Button1.Text = "Passo 1"
        Button1.UseVisualStyleBackColor = False
        ' 
        ' Button2
        ' 
        Button2.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        Button2.FlatStyle = FlatStyle.Flat
        Button2.ForeColor = Color.White
        Button2.Location = New Point(20, 170)
        Button2.Name = "Button2"
        Button2.Size = New Size(169, 44)
        Button2.TabIndex = 2
        Button2.Text = "Prosseguir"
        Button2.UseVisualStyleBackColor = False
        ' 
        ' Button3
        ' 
        Button3.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        Button3.FlatStyle = FlatStyle.Flat
        Button3.ForeColor = Color.White
        Button3.Location = New Point(20, 230)
        Button3.Name = "Button3"
        Button3.Size = New Size(169, 44)
        Button3.TabIndex = 3
        Button3.Text = "Cancelar"
        Button3.UseVisualStyleBackColor = False
        ' 
        ' Button4
        ' 
        Button4.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        Button4.FlatStyle = FlatStyle.Flat
        Button4.ForeColor = Color.White
        Button4.Location = New Point(20, 290)
        Button4.Name = "Button4"
        Button4.Size = New Size(169, 44)
        Button4.TabIndex = 4
        Button4.Text = "Importar PDFs"
        Button4.UseVisualStyleBackColor = False
        ' 
        ' Button6
        ' 
        Button6.BackColor = Color.FromArgb(CByte(31), CByte(78), CByte(121))
        Button6.FlatStyle = FlatStyle.Flat
        Button6.ForeColor = Color.White
        Button6.Location = New Point(20, 350)
        Button6.Name = "Button6"
        Button6.Size = New Size(169, 44)
        Button6.TabIndex = 5
        Button6.Text = "Gerar Excel"
        Button6.UseVisualStyleBackColor = False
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
        ' AxPERDComp
        ' 
        AutoScaleDimensions = New SizeF(8F, 20F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Black
        ClientSize = New Size(1217, 768)
        Controls.Add(TabControl1)
        MaximizeBox = False
        Name = "AxPERDComp"
        Text = "AxPERDComp"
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
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
End Class
