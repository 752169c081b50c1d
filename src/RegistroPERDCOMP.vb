''' Uma linha do "Demonstrativo de PERDCOMP Declarados" (Tipo E ou R).
Public Class RegistroPERDCOMP
    ''' <summary>
    ''' Tipo is "E" or "R". Dates are kept as text in the format shown.
    ''' </summary>
    Public Tipo As String = ""             ' "E" = enviado hoje, "R" = recuperado do histórico
    Public DataEntrega As String = ""     ' "03/04/2026"
    Public NumeroPERDCOMP As String = ""   ' "12345.67890.251235.1.2.04-1456"
    Public TipoCredito As String = ""      ' "CRÉDITO POR SALDO NEGATIVO DE IRPJ"
    Public PeriodoApuracao As String = "" ' "31/03/2026"
    Public OrigRetif As String = ""        ' "Original" ou retificação
    ''' <summary>
    ''' ArquivoRecibo is filled only after the recibo is saved.
    ''' </summary>
    Public ReciboDownloaded As Boolean = False
    Public ArquivoRecibo As String = ""   ' caminho completo do PDF salvo
End Class
