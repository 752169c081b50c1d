' Local test certificate for the portal stand-in: a CA of this machine and a server certificate for the
' portal host names (and the SMTP stand-in's host), made with openssl on first use. The start script trusts the CA (cert-sync).
Imports System.Diagnostics

Public Module Certificado

    Public ReadOnly Hosts As String() = {
        "www.esocial.gov.br", "login.esocial.gov.br", "dctfweb.cav.receita.fazenda.gov.br",
        "www3.cav.receita.fazenda.gov.br", "fap-mps.dataprev.gov.br", "email-ssl.com.br"}

    ''' <summary>Devolve o caminho do server.pfx na pasta, gerando CA e certificado se faltarem.</summary>
    Public Function Garantir(pasta As String) As String
        Directory.CreateDirectory(pasta)
        Dim pfx = Path.Combine(pasta, "server.pfx")
        If File.Exists(pfx) Then Return pfx
        File.WriteAllText(Path.Combine(pasta, "san.ext"),
            "subjectAltName=" & String.Join(",", Hosts.Select(Function(h) "DNS:" & h)) & ",IP:127.0.0.1" & vbLf &
            "extendedKeyUsage=serverAuth" & vbLf)
        OpenSsl(pasta, "req -x509 -newkey rsa:2048 -nodes -days 3650 -subj /CN=Portal-Local-CA -keyout ca.key -out ca.crt")
        OpenSsl(pasta, "req -newkey rsa:2048 -nodes -subj /CN=portal-local -keyout server.key -out server.csr")
        OpenSsl(pasta, "x509 -req -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -days 3650 -extfile san.ext -out server.crt")
        OpenSsl(pasta, "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey server.key -in server.crt -certfile ca.crt -out server.pfx")
        Return pfx
    End Function

    Private Sub OpenSsl(pasta As String, argumentos As String)
        Dim psi As New ProcessStartInfo("openssl", argumentos) With {
            .WorkingDirectory = pasta, .UseShellExecute = False, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            Dim err = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & argumentos & ": " & err)
        End Using
    End Sub

End Module
