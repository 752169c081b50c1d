' Stand-in for the government portals (eSocial, DCTFWeb, e-CAC PER/DCOMP, FAP): a small HTTPS server on this
' machine that answers each request by its Host header. Each portal part registers its handler; the pages
' are built from the state the part keeps. Sign-in is not rebuilt.
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Public Class Requisicao
    Public Metodo As String = "GET"
    Public Host As String = ""
    Public Caminho As String = "/"
    Public Query As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Form As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Corpo As String = ""

    Public Function Valor(nome As String) As String
        Dim v As String = Nothing
        If Form.TryGetValue(nome, v) OrElse Query.TryGetValue(nome, v) Then Return v
        Return ""
    End Function
End Class

Public Class Resposta
    Public Status As Integer = 200
    Public Tipo As String = "text/html; charset=utf-8"
    Public Corpo As Byte() = {}
    Public Cabecalhos As New Dictionary(Of String, String)

    Public Shared Function Html(texto As String) As Resposta
        Return New Resposta With {.Corpo = Encoding.UTF8.GetBytes(texto)}
    End Function

    Public Shared Function Arquivo(dados As Byte(), tipo As String, nome As String) As Resposta
        Dim r As New Resposta With {.Corpo = dados, .Tipo = tipo}
        r.Cabecalhos("Content-Disposition") = $"attachment; filename=""{nome}"""
        Return r
    End Function

    Public Shared Function NaoEncontrado() As Resposta
        Return New Resposta With {.Status = 404, .Corpo = Encoding.UTF8.GetBytes("Not found")}
    End Function
End Class

Public Class Servidor
    Private ReadOnly _partes As New Dictionary(Of String, Func(Of Requisicao, Resposta))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _cert As X509Certificate2
    Private _listener As TcpListener
    Public ReadOnly Property Porta As Integer

    Public Sub New(porta As Integer, pfx As String)
        Me.Porta = porta
        _cert = New X509Certificate2(pfx, "", X509KeyStorageFlags.Exportable)
    End Sub

    ''' <summary>Liga um host (sem porta) ao tratador de uma parte do portal.</summary>
    Public Sub Registrar(host As String, tratador As Func(Of Requisicao, Resposta))
        _partes(host) = tratador
    End Sub

    Public Sub Iniciar()
        _listener = Escutar(Porta, AddressOf Atender)
    End Sub

    ''' <summary>Aceita conexões em 127.0.0.1:porta numa thread de fundo; cada uma é atendida no pool.</summary>
    Public Shared Function Escutar(porta As Integer, atender As Action(Of TcpClient)) As TcpListener
        Dim l As New TcpListener(IPAddress.Loopback, porta)
        l.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim cli As TcpClient
                                    Try
                                        cli = l.AcceptTcpClient()
                                    Catch
                                        Return
                                    End Try
                                    ThreadPool.QueueUserWorkItem(Sub() atender(cli))
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return l
    End Function

    Public Sub Parar()
        _listener?.Stop()
    End Sub

    Private Sub Atender(cli As TcpClient)
        Using cli
            Try
                Using ssl As New SslStream(cli.GetStream(), False)
                    ' Only TLS 1.2 is offered, and each connection carries a single request and
                    ' reply (the reply sends Connection: close), unlike a real web server, which
                    ' keeps connections open for more requests.
                    ssl.AuthenticateAsServer(_cert, False, System.Security.Authentication.SslProtocols.Tls12, False)
                    Dim req = Ler(ssl)
                    If req Is Nothing Then Return
                    Dim tratador As Func(Of Requisicao, Resposta) = Nothing
                    Dim resp As Resposta
                    Try
                        resp = If(_partes.TryGetValue(req.Host, tratador), tratador(req), Resposta.NaoEncontrado())
                    Catch ex As Exception
                        resp = New Resposta With {.Status = 500, .Corpo = Encoding.UTF8.GetBytes(ex.ToString())}
                    End Try
                    Escrever(ssl, resp)
                End Using
            Catch
            End Try
        End Using
    End Sub

    Private Shared Function Ler(s As Stream) As Requisicao
        Dim cab As New MemoryStream()
        Dim fim = 0
        Do
            Dim b = s.ReadByte()
            If b < 0 Then Return Nothing
            cab.WriteByte(CByte(b))
            fim = If((b = 13 OrElse b = 10), fim + 1, 0)
        Loop Until fim = 4
        Dim linhas = Encoding.UTF8.GetString(cab.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim partes = linhas(0).Split(" "c)
        Dim req As New Requisicao With {.Metodo = partes(0)}
        Dim alvo = partes(1)
        Dim q = alvo.IndexOf("?"c)
        req.Caminho = Uri.UnescapeDataString(If(q >= 0, alvo.Substring(0, q), alvo))
        If q >= 0 Then LerPares(alvo.Substring(q + 1), req.Query)
        Dim tamanho = 0
        For Each l In linhas.Skip(1)
            Dim i = l.IndexOf(":"c)
            If i < 0 Then Continue For
            Dim nome = l.Substring(0, i).Trim(), valor = l.Substring(i + 1).Trim()
            If nome.Equals("Host", StringComparison.OrdinalIgnoreCase) Then req.Host = valor.Split(":"c)(0)
            If nome.Equals("Content-Length", StringComparison.OrdinalIgnoreCase) Then tamanho = CInt(valor)
        Next
        ' Only a body announced by Content-Length is read; a chunked request body, which real
        ' servers accept, leaves Corpo empty and Form unfilled here.
        If tamanho > 0 Then
            Dim buf(tamanho - 1) As Byte, lidos = 0
            While lidos < tamanho
                Dim n = s.Read(buf, lidos, tamanho - lidos)
                If n <= 0 Then Exit While
                lidos += n
            End While
            req.Corpo = Encoding.UTF8.GetString(buf, 0, lidos)
            LerPares(req.Corpo, req.Form)
        End If
        Return req
    End Function

    Private Shared Sub LerPares(texto As String, destino As Dictionary(Of String, String))
        For Each par In texto.Split("&"c)
            If par = "" Then Continue For
            Dim i = par.IndexOf("="c)
            Dim k = If(i >= 0, par.Substring(0, i), par), v = If(i >= 0, par.Substring(i + 1), "")
            destino(Uri.UnescapeDataString(k.Replace("+", " "))) = Uri.UnescapeDataString(v.Replace("+", " "))
        Next
    End Sub

    Private Shared Sub Escrever(s As Stream, r As Resposta)
        Dim sb As New StringBuilder()
        ' Every status but 200 gets the reason phrase Erro, where standard servers send Not Found
        ' or Internal Server Error.
        sb.Append($"HTTP/1.1 {r.Status} {If(r.Status = 200, "OK", "Erro")}" & vbCrLf)
        sb.Append($"Content-Type: {r.Tipo}" & vbCrLf)
        sb.Append($"Content-Length: {r.Corpo.Length}" & vbCrLf)
        For Each kv In r.Cabecalhos
            sb.Append($"{kv.Key}: {kv.Value}" & vbCrLf)
        Next
        sb.Append("Connection: close" & vbCrLf & vbCrLf)
        Dim cab = Encoding.ASCII.GetBytes(sb.ToString())
        s.Write(cab, 0, cab.Length)
        s.Write(r.Corpo, 0, r.Corpo.Length)
        s.Flush()
    End Sub
End Class
