Imports Microsoft.Data.SqlClient
Imports SeldaRen.WorkspaceManager

''' <summary>
''' Empresas que o usuário logado pode acessar, lidas de Ax_Acesso no banco central
''' (Config.ConnStringCentral).
''' </summary>
Public Module EmpresasAutorizadas

    ''' <summary>Preenche o combo com as empresas do e-mail e devolve quantas são.</summary>
    Public Function PopularCombo(combo As ComboBox, email As String) As Integer
        Dim lista As New List(Of WorkspaceInfo)
        Using conn As New SqlConnection(Config.ConnStringCentral)
            conn.Open()
            Using cmd As New SqlCommand(
                "SELECT [CNPJ],[RAZAO_SOCIAL] FROM [dbo].[Ax_Acesso] " &
                "WHERE LOWER([EMAIL]) = LOWER(@EMAIL) ORDER BY [RAZAO_SOCIAL]", conn)
                cmd.Parameters.AddWithValue("@EMAIL", If(email, "").Trim())
                Using dr = cmd.ExecuteReader()
                    Do While dr.Read()
                        lista.Add(New WorkspaceInfo With {
                            .Encontrado = True,
                            .CNPJ = dr("CNPJ").ToString().Trim(),
                            .RazaoSocial = dr("RAZAO_SOCIAL").ToString().Trim()})
                    Loop
                End Using
            End Using
        End Using
        combo.DisplayMember = "RazaoSocial"
        combo.DataSource = lista
        Return lista.Count
    End Function

    ''' <summary>A empresa escolhida no combo, ou Nothing.</summary>
    Public Function Selecionada(combo As ComboBox) As WorkspaceInfo
        Return TryCast(combo.SelectedItem, WorkspaceInfo)
    End Function

End Module
