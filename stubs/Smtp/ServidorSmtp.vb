' Stand-in for the SMTP server (Config.SmtpHost, port 587): a small SMTP server on this machine with STARTTLS
' (the local test certificate) and AUTH LOGIN/PLAIN (any account). Each message it receives is written as a
' .eml file to a folder, so the mail (e.g. the login code) can be read there.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Public Class ServidorSmtp
    Private ReadOnly _cert As X509Certificate2
    Private _listener As TcpListener
    Public ReadOnly Property Porta As Integer
    Public ReadOnly Property Pasta As String

    Public Sub New(porta As Integer, pfx As String, pasta As String)
        Me.Porta = porta
        Me.Pasta = pasta
        _cert = New X509Certificate2(pfx, "", X509KeyStorageFlags.Exportable)
        Directory.CreateDirectory(pasta)
    End Sub

    Public Sub Iniciar()
        _listener = Portal.Servidor.Escutar(Porta, AddressOf Atender)
    End Sub

    Public Sub Parar()
        _listener?.Stop()
    End Sub

    Private Sub Atender(cli As TcpClient)
        Using cli
            Try
                Sessao(cli.GetStream())
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException
            End Try
        End Using
    End Sub

    Private Sub Sessao(fluxo As Stream)
        Dim leitor As New StreamReader(fluxo, Encoding.UTF8)
        Dim escritor As New StreamWriter(fluxo, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
        Dim tls = False, usuario = "", remetente = "", destinatarios As New List(Of String)
        escritor.WriteLine("220 localhost ESMTP")
        Do
            Dim linha = leitor.ReadLine()
            If linha Is Nothing Then Return
            Dim verbo = linha.Split(" "c)(0).ToUpperInvariant()
            Dim resto = If(linha.Length > verbo.Length, linha.Substring(verbo.Length + 1).Trim(), "")
            Select Case verbo
                Case "EHLO", "HELO"
                    escritor.WriteLine("250-localhost")
                    If Not tls Then escritor.WriteLine("250-STARTTLS")
                    escritor.WriteLine("250-AUTH LOGIN PLAIN")
                    escritor.WriteLine("250 8BITMIME")
                Case "STARTTLS"
                    escritor.WriteLine("220 2.0.0 Ready to start TLS")
                    Dim ssl As New SslStream(fluxo, False)
                    ssl.AuthenticateAsServer(_cert, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                    fluxo = ssl : tls = True
                    leitor = New StreamReader(ssl, Encoding.UTF8)
                    escritor = New StreamWriter(ssl, New UTF8Encoding(False)) With {.NewLine = vbCrLf, .AutoFlush = True}
                Case "AUTH"
                    Dim partes = resto.Split(" "c)
                    If partes(0).ToUpperInvariant() = "PLAIN" Then
                        Dim dados = If(partes.Length > 1, partes(1), Nothing)
                        If dados Is Nothing Then escritor.WriteLine("334 ") : dados = leitor.ReadLine()
                        usuario = Encoding.UTF8.GetString(Convert.FromBase64String(dados)).Split(ChrW(0))(1)
                    Else
                        ' AUTH LOGIN ignores an initial response on the command line and never
                        ' checks the password, so any account gets 235, where a real server
                        ' answers 535 to bad credentials.
                        escritor.WriteLine("334 VXNlcm5hbWU6")
                        usuario = Encoding.UTF8.GetString(Convert.FromBase64String(leitor.ReadLine()))
                        escritor.WriteLine("334 UGFzc3dvcmQ6")
                        leitor.ReadLine()
                    End If
                    escritor.WriteLine("235 2.7.0 Authentication successful")
                Case "MAIL"
                    remetente = resto.Substring(resto.IndexOf(":"c) + 1).Trim()
                    destinatarios.Clear()
                    escritor.WriteLine("250 2.1.0 Ok")
                Case "RCPT"
                    destinatarios.Add(resto.Substring(resto.IndexOf(":"c) + 1).Trim())
                    escritor.WriteLine("250 2.1.5 Ok")
                ' DATA is taken even with no MAIL, RCPT or AUTH before it; a real server replies
                ' 503 to a command out of sequence.
                Case "DATA"
                    escritor.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                    Dim msg As New StringBuilder()
                    msg.Append($"X-Auth-User: {usuario}{vbCrLf}X-Mail-From: {remetente}{vbCrLf}X-Rcpt-To: {String.Join(", ", destinatarios)}{vbCrLf}")
                    Do
                        Dim l = leitor.ReadLine()
                        If l Is Nothing OrElse l = "." Then Exit Do
                        msg.Append(If(l.StartsWith("."), l.Substring(1), l)).Append(vbCrLf)
                    Loop
                    Dim nome = Path.Combine(Pasta, $"{Date.Now:yyyyMMdd-HHmmss-fff}-{Guid.NewGuid().ToString("N").Substring(0, 6)}.eml")
                    File.WriteAllText(nome, msg.ToString())
                    escritor.WriteLine("250 2.0.0 Ok: queued")
                Case "RSET"
                    remetente = "" : destinatarios.Clear()
                    escritor.WriteLine("250 2.0.0 Ok")
                Case "NOOP"
                    escritor.WriteLine("250 2.0.0 Ok")
                Case "QUIT"
                    escritor.WriteLine("221 2.0.0 Bye")
                    Return
                Case Else
                    escritor.WriteLine("502 5.5.2 Command not recognized")
            End Select
        Loop
    End Sub

End Class
