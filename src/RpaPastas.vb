Imports System.IO
Imports System.Text

''' <summary>
''' Utilitário central de pastas do trabalho RPA (Update 08).
''' Centraliza tudo que envolve salvar arquivos baixados no disco:
'''
'''   <raiz> / <SIGLA>_<CNPJ> / <ANO>-<MES| SEM-COMPETENCIA>
'''
''' O root configurável (<see cref="RaizDownloads"/>) vem da tela de Config
''' (campo Global.BauDownload gravado na tabela ConfigConnection via Backstage).
''' Quando vazio, usa ~/Downloads/eSocial como padrão.
''' Sem dependências externas — só System.IO.
''' </summary>
Public Module RpaPastas

    ''' <summary>
    ''' Root configurável dos downloads. Se vazio, usa pasta padrão interna
    ''' (~/Downloads/eSocial). Setada pela tela de Config antes de iniciar o
    ''' processamento RPA (a partir do conteúdo de Global.BauDownload).
    ''' </summary>
    Public Property RaizDownloads As String = ""

    ' Subpasta padrão de staging quando o banco não tem o caminho configurado.
    Private Const SUBPASTA_RAIZ As String = "eSocial"

    ''' <summary>Mantém só dígitos da string (útil para o CNPJ).</summary>
    Public Function SomenteDigitos(valor As String) As String
        ' Null or empty input gives "", so callers can test Length without checking for Nothing.
        If String.IsNullOrEmpty(valor) Then Return ""
        Dim sb As New StringBuilder(valor.Length)
        For Each ch In valor
            If Char.IsDigit(ch) Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Formata CNPJ (14 dígitos) como 12.345.678/0001-90. Se
    ''' receber algo que não tenha 14 dígitos, devolve só os dígitos
    ''' encontrados (com fallback para a string bruta).</summary>
    Public Function FormatarCnpj(cnpj As String) As String
        Dim d = SomenteDigitos(cnpj)
        ' Anything other than exactly 14 digits comes back as bare digits; with no digits at all
        ' the raw input is returned, or "" for Nothing.
        If d.Length <> 14 Then Return If(d.Length > 0, d, If(cnpj, ""))
        ' Slices the 14 digits as 2-3-3-4-2, e.g. 12345678000190 becomes 12.345.678/0001-90.
        Return $"{d.Substring(0, 2)}.{d.Substring(2, 3)}.{d.Substring(5, 3)}/" &
               $"{d.Substring(8, 4)}-{d.Substring(12, 2)}"
    End Function

    ''' <summary>
    ''' Remove caracteres inválidos do nome de pasta no Windows e apara
    ''' espaços e underscores nas extremidades.
    ''' </summary>
    Public Function Sanitizar(nome As String) As String
        If String.IsNullOrWhiteSpace(nome) Then Return ""
        Dim s = nome.Trim()
        ' Characters are replaced, not removed, so "A/B" becomes "A_B". The character set comes
        ' from the running platform.
        For Each ch In Path.GetInvalidFileNameChars()
            s = s.Replace(ch, "_"c)
        Next
        ' Aparar espaços e underscores nas extremidades
        Return s.Trim("_ ".ToCharArray())
    End Function

    ' --------------------------------------------------------------------
    ' Nome da pasta do Cliente
    ' --------------------------------------------------------------------
    ' Padrão: "<SIGLA>_<CNPJ>". Se não houver sigla, usa só o CNPJ.

    Private Function SiglaUtil(sigla As String, digitosCnpj As String) As String
        Dim limpa = Sanitizar(sigla)
        If limpa.Length = 0 Then Return ""
        ' Sigla que parece documento ou que repete o CNPJ vira "" (descarta)
        If SomenteDigitos(limpa).Length >= 14 Then Return ""
        ' When the CNPJ had no digits this is "SEM_CNPJ", so a sigla containing that text is
        ' discarded as well.
        If digitosCnpj.Length > 0 AndAlso limpa.IndexOf(digitosCnpj, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return ""
        End If
        ' Limita o tamanho da sigla pra evitar pastas absurdas
        If limpa.Length > 20 Then limpa = limpa.Substring(0, 20)
        ' Upper-casing makes "acme" and "ACME" map to the same client folder.
        Return limpa.ToUpperInvariant()
    End Function

    ''' <summary>"<SIGLA>_<CNPJ>" (CNPJ só dígitos). Se sigla vazia, só o CNPJ.</summary>
    Public Function NomePastaCliente(cnpj As String, sigla As String) As String
        Dim d = SomenteDigitos(cnpj)
        ' Placeholder keeps the folder name non-empty, so the path never collapses to the root
        ' itself.
        If d.Length = 0 Then d = "SEM_CNPJ"
        Dim s = SiglaUtil(sigla, d)
        If s.Length = 0 Then Return d
        ' E.g. sigla "acme" with CNPJ "12.345.678/0001-90" gives "ACME_12345678000190".
        Return $"{s}_{d}"
    End Function

    ' --------------------------------------------------------------------
    ' Pasta raiz configurável pelo usuário (Global.BauDownload)
    ' --------------------------------------------------------------------

    ''' <summary>
    ''' Resolve a pasta raiz dos downloads. Usa <see cref="RaizDownloads"/> se
    ''' estiver setada (a partir de Global.BauDownload via Backstage). Caso
    ''' contrário, cai no padrão interno ~/Downloads/eSocial.
    ''' </summary>
    Public Function PastaRaiz() As String
        ' The configured root is only trimmed; it is neither checked nor created here.
        If Not String.IsNullOrWhiteSpace(RaizDownloads) Then Return RaizDownloads.Trim()

        Dim user = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim downloads = Path.Combine(user, "Downloads")
        ' Without a Downloads folder the subfolder goes straight under the user profile.
        If Not Directory.Exists(downloads) Then downloads = user
        Return Path.Combine(downloads, SUBPASTA_RAIZ)
    End Function

    ' --------------------------------------------------------------------
    ' Estrutura principal — retorna o caminho final do cliente e cria
    ' --------------------------------------------------------------------

    ''' <summary>Caminho "raiz\<SIGLA>_<CNPJ>" (sem criar). Use
    ''' <see cref="PastaDestinoCNPJ"/> se quiser garantir a existência.</summary>
    Public Function CaminhoDestinoCNPJ(cnpj As String, sigla As String) As String
        Return Path.Combine(PastaRaiz(), NomePastaCliente(cnpj, sigla))
    End Function

    ''' <summary>
    ''' Cria recursivamente e retorna o caminho de destino dos downloads
    ''' daquele CNPJ. Silencioso quando já existe.
    ''' </summary>
    Public Function PastaDestinoCNPJ(cnpj As String, sigla As String) As String
        Dim caminho = CaminhoDestinoCNPJ(cnpj, sigla)
        Try
            ' CreateDirectory also creates every missing parent, including the root.
            If Not Directory.Exists(caminho) Then Directory.CreateDirectory(caminho)
        Catch
            ' Se falhar por permissão, devolve o caminho mesmo assim
            ' (próximo passo vai tentar de novo e o erro real aparece lá).
        End Try
        ' The path is returned even when creation failed, so callers cannot assume it exists.
        Return caminho
    End Function

    ''' <summary>
    ''' Cria/garante a subpasta da competência: "<raiz>\<pastaCliente>\AAAA-MM"
    ''' ou "AAAA-13" para documentos anuais. Sem competência: "SEM-COMPETENCIA".
    ''' </summary>
    Public Function PastaCompetencia(pastaCliente As String, ano As Integer, mes As Integer) As String
        Dim nome As String
        ' A missing year wins over the month; the month is then ignored.
        If ano <= 0 Then
            nome = "SEM-COMPETENCIA"
        ElseIf mes < 1 OrElse mes > 12 Then
            nome = $"{ano}-13"      ' mês 13 = anual
        Else
            ' Zero padding keeps folders in chronological order: 2024-03 sorts before 2024-10.
            nome = $"{ano}-{mes:00}"
        End If
        Dim caminho = Path.Combine(pastaCliente, nome)
        Try
            If Not Directory.Exists(caminho) Then Directory.CreateDirectory(caminho)
        Catch
        End Try
        Return caminho
    End Function

    ' --------------------------------------------------------------------
    ' Util
    ' --------------------------------------------------------------------

    ''' <summary>Abre uma pasta no Windows Explorer (apenas Windows).
    ''' Se a pasta não existir, cria antes de abrir.</summary>
    Public Sub AbrirNoExplorer(pasta As String)
        Try
            If String.IsNullOrWhiteSpace(pasta) Then Return
            If Not Directory.Exists(pasta) Then Directory.CreateDirectory(pasta)
            ' Quotes keep a path with spaces as a single argument to Explorer.
            Process.Start("explorer.exe", $"""{pasta}""")
        Catch
            ' Silenciar — botão "Abrir" é best-effort.
        End Try
    End Sub

    ''' <summary>Espaço livre (MB) no drive do alvo. Retorna -1 se não conseguir.</summary>
    Public Function EspacoLivreMB(pasta As String) As Long
        Try
            ' A relative path resolves against the current directory; an empty or invalid path
            ' throws and ends in -1.
            Dim info As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(pasta)))
            ' Integer division rounds down: 1,572,864 bytes gives 1 MB.
            Return info.AvailableFreeSpace \ (1024 * 1024)
        Catch
            ' -1 tells a failed check apart from a full drive, which gives 0.
            Return -1
        End Try
    End Function

End Module
