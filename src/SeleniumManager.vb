' Starts Chrome with remote debugging on a fixed local port, or reuses whatever already answers
' there, then attaches a single ChromeDriver session to that browser. The call order is
' AbrirChrome, or any process already on the port, then ObterDriver, which throws if nothing
' answers. EncerrarTudo tears down the driver, then stray chromedriver processes, then Chrome. All
' of these share the driver, service and PID fields, and the public entry points serialize on
' _lock.
Imports OpenQA.Selenium
Imports OpenQA.Selenium.Chrome

Public Module SeleniumManager

    ''' <summary>
    ''' One port serves three uses: the liveness probe, Chrome's launch argument and the driver's
    ''' DebuggerAddress.
    ''' </summary>
    Public Const PORTA_DEBUG As Integer = 9222
    Public Const HOST_DEBUG As String = "127.0.0.1"

    ''' <summary>
    ''' Passed as --user-data-dir and created before launch, so it must be set before AbrirChrome to
    ''' take effect.
    ''' </summary>
    Public Property PerfilChrome As String = "C:\Selenium\ChromeProfile"

    ''' <summary>
    ''' Checked in order, and the first path that exists is launched.
    ''' </summary>
    Private ReadOnly _caminhosChrome As String() = {
        "C:\Program Files\Google\Chrome\Application\chrome.exe",
        "C:\Program Files (x86)\Google\Chrome\Application\chrome.exe",
        "/usr/bin/chromium"
    }

    Private _driver As ChromeDriver = Nothing
    Private _service As ChromeDriverService = Nothing

    ''' <summary>
    ''' Nonzero only when AbrirChrome started Chrome itself, so FecharChrome never kills a browser
    ''' it found already running.
    ''' </summary>
    Private _pidChrome As Integer = 0
    ''' <summary>
    ''' PIDs of chromedriver processes that appeared while ObterDriver built the driver, and which
    ''' EncerrarDriverInterno later kills.
    ''' </summary>
    Private ReadOnly _pidsDriver As New List(Of Integer)
    ''' <summary>
    ''' DriverVivo, ChromeAtivo and the Driver property do not take this lock.
    ''' </summary>
    Private ReadOnly _lock As New Object

    Public Property Logger As Action(Of String) = Nothing

    ''' <summary>
    ''' Logger exceptions are swallowed so a broken log callback cannot abort shutdown or startup.
    ''' </summary>
    Private Sub L(msg As String)
        Try
            If Logger IsNot Nothing Then Logger.Invoke(msg)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Plain TCP connect probe: any listener on the port counts as active, and a timeout, refusal
    ''' or exception returns False.
    ''' </summary>
    Public Function ChromeAtivo(Optional timeoutMs As Integer = 800) As Boolean
        Try
            Using tcp As New System.Net.Sockets.TcpClient()
                Dim ar = tcp.BeginConnect(HOST_DEBUG, PORTA_DEBUG, Nothing, Nothing)
                ' WaitOne can succeed on a refused connection, so Connected is checked before
                ' EndConnect.
                If ar.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(timeoutMs)) AndAlso tcp.Connected Then
                    tcp.EndConnect(ar)
                    Return True
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    Public Function AbrirChrome(Optional timeoutMs As Integer = 15000) As Boolean
        SyncLock _lock
            If ChromeAtivo(800) Then
                L("[INFO] Chrome ja esta aberto na porta " & PORTA_DEBUG & " — reutilizando.")
                Return True
            End If

            ' FirstOrDefault yields Nothing when no candidate exists, which turns into the
            ' exception below.
            Dim caminho = _caminhosChrome.FirstOrDefault(Function(c) IO.File.Exists(c))
            If caminho Is Nothing Then
                Throw New IO.FileNotFoundException(
                    "chrome.exe nao encontrado nos caminhos padrao. " &
                    "Instale o Chrome ou ajuste SeleniumManager._caminhosChrome.")
            End If

            IO.Directory.CreateDirectory(PerfilChrome)

            Dim proc = Process.Start(New ProcessStartInfo With {
                .FileName = caminho,
                .Arguments = $"--remote-debugging-port={PORTA_DEBUG} " &
                             $"--user-data-dir=""{PerfilChrome}"" " &
                             "--no-first-run --no-default-browser-check",
                .UseShellExecute = True
            })

            ' If Process.Start returns Nothing, _pidChrome stays 0 and FecharChrome will later
            ' refuse to close this browser.
            If proc IsNot Nothing Then
                _pidChrome = proc.Id
                L($"[OK] Chrome iniciado (PID {_pidChrome}).")
            End If

            ' Elapsed time is checked only before each probe, so the wait can overshoot timeoutMs
            ' by up to about 1050 ms (800 ms probe plus 250 ms sleep).
            Dim sw = Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < timeoutMs
                If ChromeAtivo(800) Then Return True
                Threading.Thread.Sleep(250)
            Loop

            ' Chrome stays running and _pidChrome stays set, so FecharChrome can still kill it.
            L("[AVISO] Chrome aberto, mas a porta de depuracao nao respondeu a tempo.")
            Return False
        End SyncLock
    End Function

    Public Sub FecharChrome()
        SyncLock _lock
            If _pidChrome = 0 Then
                L("[INFO] Chrome nao foi aberto por este app — nao sera fechado.")
                Return
            End If
            MatarArvore(_pidChrome, "chrome")
            ' Reset even when the kill failed, so a second call does nothing.
            _pidChrome = 0
        End SyncLock
    End Sub

    Public Function ObterDriver(pastaDownload As String) As ChromeDriver
        SyncLock _lock
            ' An existing session is reused if it still answers; otherwise it is fully torn down
            ' before a new one is created.
            If _driver IsNot Nothing Then
                If DriverVivo() Then Return _driver
                L("[AVISO] Sessao anterior morta — recriando o driver.")
                EncerrarDriverInterno()
            End If

            If Not ChromeAtivo(800) Then
                Throw New InvalidOperationException(
                    "O Chrome com depuracao remota nao esta aberto. Clique no Passo 1 antes.")
            End If

            ' If the folder cannot be created, that failure is ignored here.
            Try : IO.Directory.CreateDirectory(pastaDownload) : Catch : End Try

            Dim options As New ChromeOptions()
            options.DebuggerAddress = $"{HOST_DEBUG}:{PORTA_DEBUG}"
            options.AddUserProfilePreference("download.default_directory", pastaDownload)
            options.AddUserProfilePreference("download.prompt_for_download", False)
            options.AddUserProfilePreference("download.directory_upgrade", True)
            options.AddUserProfilePreference("plugins.always_open_pdf_externally", True)

            ' Snapshot before creating the service, so only PIDs that appear afterwards are
            ' tracked. A chromedriver started concurrently by anything else would be tracked too.
            Dim antes = PidsChromedriver()

            _service = ChromeDriverService.CreateDefaultService()
            _service.HideCommandPromptWindow = True

            ' The 120-second value is the command timeout for every WebDriver call on this
            ' session.
            _driver = New ChromeDriver(_service, options, TimeSpan.FromSeconds(120))

            For Each pid In PidsChromedriver()
                If Not antes.Contains(pid) AndAlso Not _pidsDriver.Contains(pid) Then
                    _pidsDriver.Add(pid)
                End If
            Next

            L($"[OK] ChromeDriver conectado (processos rastreados: {_pidsDriver.Count}).")
            Return _driver
        End SyncLock
    End Function

    Public ReadOnly Property Driver As ChromeDriver
        Get
            ' Returned without the lock or a liveness check, so it may be Nothing or a dead
            ' session.
            Return _driver
        End Get
    End Property

    Public Function DriverVivo() As Boolean
        If _driver Is Nothing Then Return False
        Try
            ' Reading the handle needs a round trip to the driver, so any failure is treated as a
            ' dead session.
            Return Not String.IsNullOrEmpty(_driver.CurrentWindowHandle)
        Catch
            Return False
        End Try
    End Function

    Public Sub EncerrarDriver()
        SyncLock _lock
            EncerrarDriverInterno()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Caller must hold _lock. Each step has its own Try so one failure does not skip later
    ''' cleanup, and the fields are cleared in Finally blocks.
    ''' </summary>
    Private Sub EncerrarDriverInterno()
        Try
            If _driver IsNot Nothing Then
                Try
                    Dim principal = _driver.WindowHandles.FirstOrDefault()
                    ' ToList snapshots the handles because closing windows changes the live
                    ' collection, and Skip(1) leaves the first window open.
                    For Each h In _driver.WindowHandles.Skip(1).ToList()
                        Try : _driver.SwitchTo().Window(h) : _driver.Close() : Catch : End Try
                    Next
                    If principal IsNot Nothing Then _driver.SwitchTo().Window(principal)
                Catch
                End Try
                Try : _driver.Quit() : Catch : End Try
                Try : _driver.Dispose() : Catch : End Try
            End If
        Catch
        Finally
            _driver = Nothing
        End Try

        Try
            _service?.Dispose()
        Catch
        Finally
            _service = Nothing
        End Try

        ' Iterates over a copy, then clears the list so the PIDs are not killed twice.
        For Each pid In _pidsDriver.ToList()
            MatarArvore(pid, "chromedriver")
        Next
        _pidsDriver.Clear()
        L("[OK] Sessao Selenium encerrada.")
    End Sub

    Public Sub EncerrarTudo(Optional encerrarChrome As Boolean = True,
                                Optional encerrarOrfaos As Boolean = True)
        SyncLock _lock
            EncerrarDriverInterno()
            ' Runs after the session teardown so the orphan sweep also catches processes the
            ' tracked PID list missed.
            If encerrarOrfaos Then MatarChromedriversOrfaos()
            If encerrarChrome Then FecharChrome()
        End SyncLock
    End Sub

    Public Function MatarChromedriversOrfaos() As Integer
        Dim mortos As Integer = 0
        ' Kills every process named chromedriver, including ones this module did not start, and
        ' counts only successful kills.
        For Each p In Process.GetProcessesByName("chromedriver")
            Try
                p.Kill()
                p.WaitForExit(3000)
                mortos += 1
            Catch
            End Try
        Next
        If mortos > 0 Then L($"[OK] {mortos} chromedriver.exe orfao(s) encerrado(s).")
        Return mortos
    End Function

    Public Function ChromedriversVivos() As Integer
        Return Process.GetProcessesByName("chromedriver").Length
    End Function

    Private Function PidsChromedriver() As HashSet(Of Integer)
        Dim s As New HashSet(Of Integer)
        Try
            ' If enumeration fails partway, the set holds whatever was collected before the
            ' failure.
            For Each p In Process.GetProcessesByName("chromedriver")
                s.Add(p.Id)
            Next
        Catch
        End Try
        Return s
    End Function

    Private Sub MatarArvore(pid As Integer, nome As String)
        If pid <= 0 Then Return
        Try
            Dim p = Process.GetProcessById(pid)
            p.Kill()
            p.WaitForExit(5000)
            L($"[OK] {nome}.exe (PID {pid}) encerrado.")
        Catch ex As ArgumentException
            Return
        Catch ex As Exception
            Try
                ' Fallback when Kill fails: taskkill /T /F force-kills the whole process tree, and
                ' no log line is written on this path.
                Dim psi As New ProcessStartInfo("taskkill") With {
                    .Arguments = $"/PID {pid} /T /F",
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                }
                Process.Start(psi).WaitForExit(5000)
            Catch
            End Try
        End Try
    End Sub
End Module
