''' <summary>
''' Holds everything read from one payment receipt: guide type, taxpayer, period and due dates,
''' paying bank, totals and emission stamp, with the revenue lines kept in Itens;
''' LeitorComprovantePdf.Ler fills it and RepositorioComprovantes.Salvar writes it to a header table
''' and an item table.
''' </summary>
Public Class ComprovanteArrecadacao
    Public NumeroDocumento As String = ""
    Public TipoGuia As String = ""   ' "DAS" / "DARF" (guia de origem)
    Public Cnpj As String = ""
    Public RazaoSocial As String = ""
    Public PeriodoApuracao As Date?
    Public DataVencimento As Date?
    Public DataArrecadacao As Date?       ' data de pagamento efetivo
    Public BancoCodigo As String = ""
    Public BancoNome As String = ""
    Public Agencia As String = ""
    Public Estabelecimento As String = ""
    Public ValorReservado As Decimal?
    Public Referencia As String = ""
    Public TotalPrincipal As Decimal?
    Public TotalMulta As Decimal?
    Public TotalJuros As Decimal?
    Public TotalGeral As Decimal?
    Public EmitidoEm As Date?
    Public CodigoControle As String = ""
    Public ArquivoPdf As String = ""
    Public Itens As New List(Of ComprovanteItem)
End Class

''' <summary>
''' One revenue line of a receipt. Sequencia is its 1-based position in the parent's Itens, and each
''' Valor field stays Nothing where the PDF shows "-" instead of an amount.
''' </summary>
Public Class ComprovanteItem
    Public Sequencia As Integer
    Public CodigoReceita As String = ""
    Public Descricao As String = ""
    Public VariacaoCodigo As String = ""
    Public VariacaoDescricao As String = ""
    Public ValorPrincipal As Decimal?
    Public ValorMulta As Decimal?
    Public ValorJuros As Decimal?
    Public ValorTotal As Decimal?
End Class
