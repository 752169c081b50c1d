Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets
Imports Portal

''' <summary>
''' Portal stand-in on a free port plus a headless Chromium with DevTools on another free port, the portal
''' hosts mapped to the stand-in. The code under test attaches to <see cref="PortaDebug"/>.
''' </summary>
Public NotInheritable Class PortalChromium
    Implements IDisposable

    Public ReadOnly Servidor As Servidor
    Public ReadOnly PortaDebug As Integer
    ''' <summary>
    ''' Unique per instance; holds the Chromium profile and whatever the code under test downloads.
    ''' </summary>
    Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "portal-teste-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _chrome As Process

    ''' <param name="registrar">Registers the portal parts the test needs on the server.</param>
    Public Sub New(registrar As Action(Of Servidor), Optional urlInicial As String = "about:blank")
        Directory.CreateDirectory(Pasta)
        Servidor = New Servidor(PortaLivre(), Certificado.Garantir(Path.Combine(Path.GetTempPath(), "portal-teste-cert")))
        ' Routes are registered before the server starts and before the browser loads urlInicial.
        registrar(Servidor)
        Servidor.Iniciar()
        ' Port 0 lets the OS choose a free port; the listener releases it at once so Chromium can
        ' bind it.
        PortaDebug = PortaLivre()
        ' Maps each portal host to the local server, so real host names in URLs reach it;
        ' --ignore-certificate-errors accepts its certificate.
        Dim regras = String.Join(",", Certificado.Hosts.Select(Function(h) $"MAP {h} 127.0.0.1:{Servidor.Porta}"))
        _chrome = Process.Start(New ProcessStartInfo("chromium",
            $"--headless=new --no-sandbox --disable-gpu --disable-background-networking --disable-component-update " &
            $"--disable-sync --no-first-run --ignore-certificate-errors --host-resolver-rules=""{regras}"" " &
            $"--remote-debugging-port={PortaDebug} --user-data-dir=""{Path.Combine(Pasta, "perfil")}"" {urlInicial}") With {
            .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        ' Reading both redirected streams asynchronously keeps them drained so Chromium never
        ' blocks on a full pipe.
        _chrome.BeginErrorReadLine() : _chrome.BeginOutputReadLine()
        Dim limite = Date.Now.AddSeconds(30)
        Using http As New WebClient()
            Do
                Try
                    http.DownloadString($"http://127.0.0.1:{PortaDebug}/json/version")
                    Exit Do
                Catch When Date.Now < limite
                    Threading.Thread.Sleep(300)
                End Try
            Loop
        End Using
    End Sub

    Public Shared Function PortaLivre() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Any failure while killing Chromium is ignored, so the server is still stopped.
        Try
            _chrome.Kill()
            _chrome.WaitForExit(5000)
        Catch
        End Try
        Servidor.Parar()
    End Sub
End Class
