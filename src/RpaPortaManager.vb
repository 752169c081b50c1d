Imports System.Net.Sockets

''' <summary>
''' Gerenciador thread-safe de portas de depuração remota (CDP) do Chrome
''' atribuídas a instâncias paralelas de browser no pipeline de workers RPA.
'''
''' Cada worker precisa de uma porta única para iniciar seu próprio Chrome com
''' <c>--remote-debugging-port=PORTA</c>. Sem isso, todas as instâncias grudariam
''' na mesma porta e falhariam ao conectar via Selenium.
'''
''' Uso:
'''   Dim porta = RpaPortaManager.ObterPortaLivre()   ' reserva 1 porta
'''   Try
'''       ... usa a porta no ChromeOptions ...
'''   Finally
'''       RpaPortaManager.LiberarPorta(porta)          ' devolve ao pool
'''   End Try
'''
''' O range padrão é 9222 → 9299.
''' </summary>
Public Module RpaPortaManager

    Private Const PORTA_INICIAL As Integer = 9222
    ''' <summary>
    ''' Both bounds are inclusive: 9299 - 9222 + 1 = 78 ports.
    ''' </summary>
    Private Const PORTA_MAXIMA As Integer = 9299   ' pool de 78 portas disponíveis

    Private ReadOnly _lock As New Object()
    ''' <summary>
    ''' Holds only ports lent out by this process; it is read and changed only under _lock.
    ''' </summary>
    Private ReadOnly _portasEmUso As New HashSet(Of Integer)

    ''' <summary>
    ''' Reserva e retorna a próxima porta livre no range configurado.
    ''' Verifica duas condições: (1) porta não está no HashSet interno de
    ''' portas emprestadas; (2) porta não está bindada no SO por outro processo.
    ''' Lança <see cref="InvalidOperationException"/> se o pool esgotar.
    ''' </summary>
    Public Function ObterPortaLivre() As Integer
        ' The whole scan runs under the lock, so two workers never receive the same port.
        SyncLock _lock
            For porta = PORTA_INICIAL To PORTA_MAXIMA
                ' Ports already lent out skip the bind probe.
                If _portasEmUso.Contains(porta) Then Continue For
                ' The probe releases the port right away; nothing keeps it bound at OS level once
                ' it is handed out.
                If PortaDisponivelNoSO(porta) Then
                    _portasEmUso.Add(porta)
                    Return porta
                End If
            Next
            Throw New InvalidOperationException(
                $"Nenhuma porta de depuração disponível entre {PORTA_INICIAL} e {PORTA_MAXIMA}. " &
                "Encerre as sessões do Chrome que ficaram abertas e tente novamente.")
        End SyncLock
    End Function

    ''' <summary>
    ''' Verifica se o SO tem a porta livre tentando bind TCP temporário.
    ''' Idempotente — não mantém nada. Retorna False se outra aplicação
    ''' (Chrome, Edge, Fiddler, etc.) já está ouvindo na porta.
    ''' </summary>
    Private Function PortaDisponivelNoSO(porta As Integer) As Boolean
        Try
            ' The probe binds on loopback only.
            Dim listener As New TcpListener(Net.IPAddress.Loopback, porta)
            listener.Start()
            listener.Stop()
            Return True
        Catch
            ' Any failure to start the listener counts the port as taken.
            Return False
        End Try
    End Function

    ''' <summary>Devolve a porta ao pool. Idempotente (sem efeito se já liberada).</summary>
    Public Sub LiberarPorta(porta As Integer)
        SyncLock _lock
            ' Removing a port that is absent does nothing, so a double release or a never-issued
            ' port is harmless.
            _portasEmUso.Remove(porta)
        End SyncLock
    End Sub

    ''' <summary>Snapshot read-only das portas atualmente em uso (para debug/log).</summary>
    Public Function PortasEmUso() As Integer()
        SyncLock _lock
            ' Returns a copy, so callers can iterate it without holding the lock.
            Return _portasEmUso.ToArray()
        End SyncLock
    End Function

End Module
