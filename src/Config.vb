' Holds the robot's global settings as shared properties seeded with built-in defaults, and
' persists the editable subset as JSON in robo.config.json. Carregar finds the program folder and
' takes its parent as the root folder. It then overlays the values stored in the file. Salvar
' copies the current shared values into a ConfiguracaoSalva and writes them back to the same file.
' The derived folder properties need Carregar to have set PastaPrograma and PastaRaiz first.
Imports System.IO
Imports System.Text.Json

''' <summary>Modelo JSON para persistir configuracoes editadas na UI.</summary>
Public Class ConfiguracaoSalva
    ''' <summary>
    ''' The empty-string defaults mean a key missing from the file reads as empty, which Carregar
    ''' treats as "keep the current value" for most fields.
    ''' </summary>
    Public Property PastaRaiz As String = ""
    Public Property EndpointWs As String = ""
    Public Property UrlStatus As String = ""
    Public Property NomeServico As String = ""
    Public Property CfgServico As String = ""
    Public Property PastaDownloads As String = ""
    Public Property PastaOrganizados As String = ""
    Public Property ConnStringCentral As String = ""
    Public Property PastaGoogleDrive As String = ""
    Public Property SenhaBypass As String = ""
    ''' <summary>
    ''' A value of zero or less is ignored on load, so the shared timeout keeps its current value.
    ''' </summary>
    Public Property TimeoutSegundos As Integer = 60
End Class

''' <summary>Configuracoes globais do robo.</summary>
Public NotInheritable Class Config

    Public Const NOME_SERVICO_PADRAO As String = "ReceitanetBX"
    Public Const ENDPOINT_PADRAO As String = "http://127.0.0.1:2443/services/ReceitanetBX"
    Public Const WSDL_PADRAO As String = "http://127.0.0.1:2443/services/ReceitanetBX?wsdl"
    Public Const URL_STATUS_PADRAO As String = "http://localhost:2444"
    Public Const CFG_SERVICO_PADRAO As String = "C:\Program Files (x86)\Programas RFB\Receitanet Bx Servico\recnetbx-service.properties"
    Public Const CONN_CENTRAL_PADRAO As String = "Data Source=203.0.113.10\sqlexpress,1433;Initial Catalog=eSocial;Integrated Security=True;TrustServerCertificate=True;Encrypt=False;"

    ''' <summary>
    ''' A private constructor means the class is only used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Both stay Nothing until Carregar runs.
    ''' </summary>
    Public Shared Property PastaPrograma As String
    Public Shared Property PastaRaiz As String

    Public Shared Property EndpointWs As String = ENDPOINT_PADRAO
    Public Shared Property UrlStatus As String = URL_STATUS_PADRAO
    Public Shared Property NomeServico As String = NOME_SERVICO_PADRAO
    Public Shared Property CfgServico As String = CFG_SERVICO_PADRAO
    Public Shared Property TimeoutSegundos As Integer = 60

    Public Shared Property ConnStringCentral As String = CONN_CENTRAL_PADRAO
    Public Shared Property PastaGoogleDrive As String = ""
    ''' <summary>Senha do acesso sem codigo (robo.config.json); vazia desliga esse acesso.</summary>
    Public Shared Property SenhaBypass As String = ""

    Public Const SMTP_HOST As String = "email-ssl.com.br"
    Public Const SMTP_PORTA As Integer = 587
    Public Const SMTP_USUARIO As String = "mensageiro@empresa.example"
    Public Const SMTP_SENHA As String = "YOUR_SMTP_PASSWORD"
    Public Const SMTP_REMETENTE_NOME As String = "Robo.Mensageiro"

    Public Shared Property SmtpHost As String = SMTP_HOST
    Public Shared Property SmtpPorta As Integer = SMTP_PORTA
    Public Shared ReadOnly Property SmtpUsuario As String
        Get
            Return SMTP_USUARIO
        End Get
    End Property
    Public Shared ReadOnly Property SmtpSenha As String
        Get
            Return SMTP_SENHA
        End Get
    End Property
    Public Shared ReadOnly Property SmtpRemetenteNome As String
        Get
            Return SMTP_REMETENTE_NOME
        End Get
    End Property
    ''' <summary>
    ''' Unlike most loaded fields, these two, PastaGoogleDrive and SenhaBypass are copied even when
    ''' empty, so an empty value in the file clears them.
    ''' </summary>
    Public Shared Property PastaDownloadsManual As String = ""
    Public Shared Property PastaOrganizadosManual As String = ""

    ''' <summary>
    ''' With PastaRaiz still Nothing, Path.Combine throws, so read this only after Carregar.
    ''' </summary>
    Public Shared ReadOnly Property PastaPlanilhas As String
        Get
            Return Path.Combine(PastaRaiz, "Planilhas")
        End Get
    End Property

    Public Shared ReadOnly Property PastaPerfis As String
        Get
            Return Path.Combine(PastaPrograma, "perfis_certificado")
        End Get
    End Property

    Private Shared ReadOnly Property ArquivoConfig As String
        Get
            Return Path.Combine(PastaPrograma, "robo.config.json")
        End Get
    End Property
    Public Shared Sub Carregar()
        PastaPrograma = LocalizarPastaPrograma()

        ' A program folder of C:\Robo\App gives a root of C:\Robo. At a drive root GetParent
        ' returns Nothing, so the root falls back to the program folder itself.
        Dim paiDaPasta = Directory.GetParent(PastaPrograma)
        PastaRaiz = If(paiDaPasta IsNot Nothing, paiDaPasta.FullName, PastaPrograma)

        ' Any read or parse failure is swallowed. That leaves the defaults, plus any fields
        ' already assigned before the failure.
        Try
            If File.Exists(ArquivoConfig) Then
                Dim cfg = JsonSerializer.Deserialize(Of ConfiguracaoSalva)(
                    File.ReadAllText(ArquivoConfig))
                If cfg IsNot Nothing Then
                    ' Blank or whitespace-only values are skipped, so they never replace a
                    ' default.
                    If Not String.IsNullOrWhiteSpace(cfg.PastaRaiz) Then PastaRaiz = cfg.PastaRaiz
                    If Not String.IsNullOrWhiteSpace(cfg.EndpointWs) Then EndpointWs = cfg.EndpointWs
                    If Not String.IsNullOrWhiteSpace(cfg.UrlStatus) Then UrlStatus = cfg.UrlStatus
                    If Not String.IsNullOrWhiteSpace(cfg.NomeServico) Then NomeServico = cfg.NomeServico
                    If Not String.IsNullOrWhiteSpace(cfg.CfgServico) Then CfgServico = cfg.CfgServico
                    ' If(x, "") turns an explicit JSON null into an empty string.
                    PastaDownloadsManual = If(cfg.PastaDownloads, "")
                    PastaOrganizadosManual = If(cfg.PastaOrganizados, "")
                    If Not String.IsNullOrWhiteSpace(cfg.ConnStringCentral) Then ConnStringCentral = cfg.ConnStringCentral
                    PastaGoogleDrive = If(cfg.PastaGoogleDrive, "")
                    SenhaBypass = If(cfg.SenhaBypass, "")
                    If cfg.TimeoutSegundos > 0 Then TimeoutSegundos = cfg.TimeoutSegundos
                End If
            End If
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Walks up from the executable folder through at most six levels (i from 0 to 5). It returns
    ''' the first folder that holds perfis_certificado or robo.config.json, and otherwise returns
    ''' the executable folder.
    ''' </summary>
    Private Shared Function LocalizarPastaPrograma() As String
        ' Removing the trailing separator makes GetParent move to the real parent rather than
        ' return the same folder.
        Dim baseDir = AppContext.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

        Dim dir = baseDir
        For i = 0 To 5
            If Directory.Exists(Path.Combine(dir, "perfis_certificado")) OrElse
               File.Exists(Path.Combine(dir, "robo.config.json")) Then
                Return dir
            End If

            Dim pai = Directory.GetParent(dir)
            If pai Is Nothing Then
                Exit For
            End If
            dir = pai.FullName
        Next

        Return baseDir
    End Function

    Public Shared Sub Salvar()
        ' Running Carregar here also applies the file's values, replacing in-memory values of the
        ' fields it reads before they are written back.
        If String.IsNullOrWhiteSpace(PastaPrograma) Then
            Carregar()
        End If

        Try
            Dim cfg = New ConfiguracaoSalva With {
                .PastaRaiz = PastaRaiz,
                .EndpointWs = EndpointWs,
                .UrlStatus = UrlStatus,
                .NomeServico = NomeServico,
                .CfgServico = CfgServico,
                .PastaDownloads = PastaDownloadsManual,
                .PastaOrganizados = PastaOrganizadosManual,
                .ConnStringCentral = ConnStringCentral,
                .PastaGoogleDrive = PastaGoogleDrive,
                .SenhaBypass = SenhaBypass,
                .TimeoutSegundos = TimeoutSegundos
            }
            ' Indented output keeps the file readable for manual editing.
            Dim opcoes = New JsonSerializerOptions With {.WriteIndented = True}
            File.WriteAllText(ArquivoConfig, JsonSerializer.Serialize(cfg, opcoes))
        Catch ex As Exception
            ' Every failure surfaces as an IOException with the original as InnerException, so
            ' callers can catch one type.
            Throw New IOException("Nao foi possivel gravar as configuracoes: " & ex.Message, ex)
        End Try
    End Sub

End Class
