' Entry point of the SMTP stand-in: `mono Smtp.exe [--porta 587] [--pasta mail-dir] [--cert cert-dir]`.
' The certificate folder is the portal stand-in's (same local CA); its host list holds the SMTP host name.
Module Program

    Sub Main(args As String())
        Dim op As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 2 Step 2
            op(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim valor = Function(nome As String, padrao As String) If(op.ContainsKey(nome), op(nome), padrao)
        Dim srv As New ServidorSmtp(CInt(valor("porta", "587")),
                                    Portal.Certificado.Garantir(valor("cert", Path.Combine(Path.GetTempPath(), "portal-local"))),
                                    valor("pasta", Path.Combine(Path.GetTempPath(), "smtp-local")))
        srv.Iniciar()
        Console.WriteLine($"SMTP stand-in on 127.0.0.1:{srv.Porta}, messages in {srv.Pasta}")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
