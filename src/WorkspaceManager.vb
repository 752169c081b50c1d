Imports Microsoft.Data.SqlClient

''' <summary>
''' Maps a client CNPJ to that client's own database on the central server.
''' </summary>
Public Module WorkspaceManager
    '------------------------------------------------------------------------------------------
    ' String de conexão do banco central
    '------------------------------------------------------------------------------------------
    ' E o mesmo banco central de Config (robo.config.json), onde tambem fica Ax_Acesso.
    Public Property ConnStringCentral As String
        Get
            Return Config.ConnStringCentral
        End Get
        Set(value As String)
            Config.ConnStringCentral = value
        End Set
    End Property
    ' Resultado da busca de workspace
    Public Class WorkspaceInfo
        Public Property Encontrado As Boolean = False
        Public Property CNPJ As String = ""
        Public Property RazaoSocial As String = ""
        Public Property Sigla As String = "" ' Usada para montar o nome do banco (SIGLA + "_DB")
        Public Property NomeBancoDados As String = "" ' SIGLA + "_DB"
        Public Property ConnStringCliente As String = ""  ' String completa apontando pro banco do cliente
        Public Property MensagemErro As String = ""  ' Preenchido se Encontrado = False
    End Class

    '------------------------------------------------------------------------------------------
    ' BuscarWorkspace
    '   Recebe o CNPJ informado pelo usuário.
    '   Consulta ESOCIAL_WORKSPACE no banco central.
    '   Se encontrado: monta o "NomeBancoDados" como SIGLA + "_DB" e retorna a ConnString
    '   do banco do cliente.
    '   Se não encontrado: retorna Encontrado=False com mensagem de erro.
    '------------------------------------------------------------------------------------------
    Public Function BuscarWorkspace(cnpj As String) As WorkspaceInfo
        ' Never throws. Every failure is reported through Encontrado = False and MensagemErro.
        Dim info As New WorkspaceInfo With {.CNPJ = cnpj}

        Try
            Using connCentral As New SqlConnection(ConnStringCentral)
                connCentral.Open()

                ' Dots, slashes and dashes are stripped on both sides, so "11.222.333/0001-44"
                ' matches a stored "11222333000144". TOP 1 without ORDER BY picks an arbitrary row
                ' if the CNPJ is stored more than once.
                Using cmd As New SqlCommand(
                "SELECT TOP 1 [CNPJ],[RAZAO_SOCIAL],[SIGLA]
               FROM [dbo].[ESOCIAL_WORKSPACE]
              WHERE REPLACE(REPLACE(REPLACE([CNPJ],'.',''),'/',''),'-','') =
                    REPLACE(REPLACE(REPLACE(@CNPJ,'.',''),'/',''),'-','') ", connCentral)

                    cmd.Parameters.AddWithValue("@CNPJ", cnpj)

                    Using dr As SqlDataReader = cmd.ExecuteReader()
                        If dr.Read() Then
                            info.Encontrado = True
                            info.RazaoSocial = dr("RAZAO_SOCIAL").ToString().Trim()
                            info.Sigla = dr("SIGLA").ToString().Trim()
                            ' For example, SIGLA "ABC" gives the database "ABC_DB".
                            info.NomeBancoDados = info.Sigla & "_DB"

                            ' Monta a connection string do banco do CLIENTE reaproveitando
                            ' o mesmo servidor/credenciais do banco central.
                            Dim csb As New SqlConnectionStringBuilder(ConnStringCentral)
                            ' Only the catalog and the encryption settings differ from the central
                            ' connection string.
                            csb.InitialCatalog = info.NomeBancoDados
                            csb.TrustServerCertificate = False
                            csb.Encrypt = True
                            info.ConnStringCliente = csb.ConnectionString
                        Else
                            info.MensagemErro = "CNPJ inexistente, contate o administrador!"
                        End If
                    End Using
                End Using
            End Using

        Catch ex As SqlException
            ' The exception text is passed on to the caller in MensagemErro.
            info.MensagemErro = $"Erro ao consultar banco central: {ex.Message}"
        Catch ex As Exception
            info.MensagemErro = $"Erro inesperado: {ex.Message}"
        End Try

        Return info
    End Function

End Module
