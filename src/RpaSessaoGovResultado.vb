''' <summary>
''' Resultado da operação de troca de contexto para um CNPJ.
''' </summary>
Public Class RPAResultado
    ''' <summary>
    ''' Every result starts as a failure with zero counts, so a step that returns early without
    ''' setting Sucesso reports failure.
    ''' </summary>
    Public Property Sucesso As Boolean = False
    Public Property TotalAnos As Integer = 0
    Public Property TotalMeses As Integer = 0
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so callers can show or concatenate it without
    ''' a null check.
    ''' </summary>
    Public Property MensagemErro As String = ""
End Class

''' <summary>
''' Resultado da operação de solicitar relatório (clicar +Adicionar e preencher
''' o formulário de solicitação do download de XML Emitido).
''' Pode representar uma única solicitação OU um lote (Update 07).
''' </summary>
Public Class RPASolicitarResultado
    ''' <summary>
    ''' Sucesso is kept apart from the counters, so a batch can report how many requests went
    ''' through and how many failed independently of the overall outcome.
    ''' </summary>
    Public Property Sucesso As Boolean = False
    Public Property TotalProcessados As Integer = 0
    Public Property TotalErros As Integer = 0
    Public Property MensagemErro As String = ""
    ''' <summary>True quando a página já tinha uma consulta de período completo
    ''' (todos os meses) com registros — não disparamos uma nova solicitação
    ''' (evita consulta duplicada, Regra de Ouro).</summary>
    Public Property ConsultaJaExecutada As Boolean = False
End Class
''' <summary>
''' Resultado da captura dos protocolos da lista "Relatórios Solicitados".
''' Cada linha solicitada = 1 protocolo (Chave, Período e CNPJ lidos do DOM).
''' </summary>
Public Class RPAConsultaResultado
    ''' <summary>
    ''' Kept apart from the counters, so a run can end with some rows captured and others still
    ''' counted as errors.
    ''' </summary>
    Public Property Sucesso As Boolean = False
    ''' <summary>Linhas com protocolo capturado (Chave + Período gravados).</summary>
    Public Property TotalCapturados As Integer = 0
    ''' <summary>Linhas vistas mas sem protocolo (consulta ainda processando/erro).</summary>
    Public Property TotalErros As Integer = 0
    Public Property TotalPaginas As Integer = 0
    Public Property MensagemErro As String = ""
End Class

''' <summary>
''' Resultado do download em lote dos protocolos já prontos.
''' </summary>
Public Class RPADownloadResultado
    Public Property Sucesso As Boolean = False
    ''' <summary>ZIPs baixados no período.</summary>
    Public Property TotalBaixados As Integer = 0
    Public Property TotalErros As Integer = 0
    Public Property TotalPaginas As Integer = 0
    ''' <summary>Pasta final por CNPJ dos arquivos baixados.</summary>
    Public Property PastaDestino As String = ""
    Public Property MensagemErro As String = ""
End Class
