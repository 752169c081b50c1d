' ============================================================
'  MODELO PERDCOMP — arquivo "Declaração de Compensação.txt"
' Estrutura em UTF-16 LE (BOM), delimitado por ";", aspas ignoradas.
' As linhas com conteúdo são identificadas pelo PRIMEIRO CAMPO
' (código), o resto é posicional conforme o layout oficial.
' ============================================================

''' <summary>
''' DADOS DO DOCUMENTO — um arquivo PERDCOMP contém SEMPRE um único
''' documento. Os outros documentos são arquivos diferentes.
''' </summary>
Public Class PerdcompDocumento

    ' "020" (linha 1) - Informações Gerais
    Public NumeroPerdcomp As String = ""
    Public CnpjContribuinte As String = ""
    Public VersaoLayout As String = ""
    Public NomeEmpresarial As String = ""
    ''' <summary>
    ''' Dates and amounts are Nullable, so a value never set stays Nothing and is not confused
    ''' with zero. String fields start as empty text instead, so unset and blank read the same.
    ''' </summary>
    Public DataCriacao As Date? = Nothing               ' DD/MM/YYYY
    Public DataTransmissao As Date? = Nothing            ' DD/MM/YYYY
    Public TipoDocumento As String = ""                  ' Ori | Ret | Sub
    Public TipoCredito As String = ""
    Public Retificador As String = ""                    ' branco = Ori | S = Ret
    Public NumeroPerdcompRetificado As String = ""
    Public CreditoAcaoJudicial As String = ""              ' Segmentado | Ação Judicial
    Public QualificacaoContribuinte As String = ""
    Public PjExtintaLiquidacao As String = ""            ' branco | S | N
    Public RespRfbNome As String = ""
    Public RespRfbCpf As String = ""
    Public RespPreenchimentoNome As String = ""
    Public RespPreenchimentoCpf As String = ""
    Public InformadoProcAdmAnterior As String = ""
    Public InformadoOutroPerdcomp As String = ""
    Public NumeroPerdcompInicial As String = ""
    Public SituacaoEspecialTitular As String = ""
    Public CreditoSucedida As String = ""                  ' Sucedida | Anterior à Sucessão | Demais Casos

    ' "020" — campos do final da linha (métricas)
    Public SelicAcumulada As Decimal? = Nothing
    ''' <summary>
    ''' Each metric stays Nothing until set, so a sum over them has to skip or default the unset
    ''' ones.
    ''' </summary>
    Public ValorOriginalCreditoInicial As Decimal? = Nothing ' 1º crédito original
    Public CreditoOriginalDataEntrega As Decimal? = Nothing  ' 2º crédito original
    Public CreditoAtualizado As Decimal? = Nothing
    Public TotalDebitosDocumento As Decimal? = Nothing
    Public TotalCreditoOrigUtilizado As Decimal? = Nothing ' somatório das origens
    Public SaldoCreditoOriginal As Decimal? = Nothing
    Public TotalGeralDebitos As Decimal? = Nothing
    Public ArquivoPdf As String = ""

    ''' <summary>
    ''' Both lists exist from construction, so callers can add to them or loop over them without
    ''' a null check. They stay empty until entries are added.
    ''' </summary>
    Public Origens As New List(Of PerdcompOrigem)
    Public Debitos As New List(Of PerdcompDebito)

End Class

''' <summary>
''' CRÉDITOS ORIGINÁRIOS UTILIZADOS NO DOCUMENTO — linha 012 de um PERDCOMP.
''' </summary>
Public Class PerdcompOrigem
    ''' <summary>
    ''' This field has no initializer, so an origin added without setting it keeps 0.
    ''' </summary>
    Public Sequencia As Integer                          ' crescente, reiniciando para cada documento
    Public PeriodoApuracao As Date? = Nothing            ' DD/MM/YYYY
    Public NumeroDocArrecadacao As String = ""           ' "Número do Documento Pagamento/Transferência"
    Public CnpjPagamento As String = ""                  ' "CNPJ dos Documentos de Pagamento/Transferência"
    Public CodigoReceita As String = ""                  ' "Código de Receita do Crédito"
    Public DataArrecadacao As Date? = Nothing            ' "Data da Arrecadação/Transferência" — DD/MM/YYYY
    Public ValorPrincipal As Decimal? = Nothing          ' "Valor do Principal"
    Public ValorMulta As Decimal? = Nothing              ' idem
    Public ValorJuros As Decimal? = Nothing              ' idem
    Public ValorTotal As Decimal? = Nothing              ' "Valor Total do Crédito Original Utilizado"
End Class

''' <summary>
''' DÉBITOS INFORMADOS — linha 028 de um PERDCOMP. Resumo (029) sem valor total.
''' </summary>
Public Class PerdcompDebito
    ''' <summary>
    ''' As with origins, this stays 0 unless set.
    ''' </summary>
    Public Sequencia As Integer
    Public GrupoDebito As String = ""                    ' "009" = compensação | "" = resumo (029)
    Public CnpjDetentor As String = ""
    Public DebitoSucedida As String = ""
    Public GrupoTributo As String = ""
    Public CodigoReceitaDenominacao As String = ""
    Public DebitoControladoProcesso As String = ""       ' S | N
    ''' <summary>
    ''' Kept as text, not Date, so the month-only form needs no invented day and the full-date
    ''' form from the 029 line fits in the same field.
    ''' </summary>
    Public PeriodoApuracao As String = ""               ' "01/1970" (ou DD/MM/YYYY na 029)
    Public Periodicidade As String = ""                  ' "0" | "M" | "T" | "S" | "A"
    Public DataVencimento As Date? = Nothing             ' DD/MM/YYYY
    Public ReciboDctfweb As String = ""
    Public DataTransmissaoDctfweb As Date? = Nothing
    Public CategoriaDctfweb As String = ""
    Public IndicativoOrgEstrangeiro As String = ""
    Public PeriodicidadeDctfweb As String = ""
    ''' <summary>
    ''' Also text, for the same month/year form.
    ''' </summary>
    Public PeriodoApuracaoDctfweb As String = ""       ' mm/yyyy
    Public ValorPrincipal As Decimal? = Nothing
    Public ValorMulta As Decimal? = Nothing
    Public ValorJuros As Decimal? = Nothing
    Public ValorTotal As Decimal? = Nothing
End Class
