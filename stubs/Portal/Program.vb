' Entry point of the portal stand-in: `mono Portal.exe [--porta 443] [--pasta dir] [--cnpj digits] ...`.
' Each portal part reads the options it needs and registers its host.
Module Program

    Sub Main(args As String())
        Dim op As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 2 Step 2
            op(args(i).TrimStart("-"c)) = args(i + 1)
        Next
        Dim pasta = If(op.ContainsKey("pasta"), op("pasta"), Path.Combine(Path.GetTempPath(), "portal-local"))
        Dim srv As New Servidor(If(op.ContainsKey("porta"), CInt(op("porta")), 443), Certificado.Garantir(pasta))
        ' Parts of the portal (one line each):
        PortalDctf.Registrar(srv, op)
        PortalPerdcomp.Registrar(srv, op)
        PortalESocial.Registrar(srv, op)
        PortalFap.Registrar(srv, op)
        srv.Iniciar()
        Console.WriteLine($"Portal stand-in on 127.0.0.1:{srv.Porta} ({String.Join(", ", Certificado.Hosts)})")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
