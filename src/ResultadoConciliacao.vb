Public Class ResultadoConciliacao
    Public QtdArquivosPagamentos As Integer
    Public SomaValorPagamentos As Decimal
    Public QtdComprovantes As Integer
    Public SomaTotalComprovantes As Decimal
    Public ReadOnly Property ContagemConfere As Boolean
        Get
            ' Counts must match exactly.
            Return QtdArquivosPagamentos = QtdComprovantes
        End Get
    End Property
    Public ReadOnly Property SomaConfere As Boolean
        Get
            ' Passes only if the difference is under one cent. A difference of exactly 0.01 fails
            ' here, even though the importer does not warn at that value.
            Return Math.Abs(SomaValorPagamentos - SomaTotalComprovantes) < 0.01D
        End Get
    End Property
    Public DocsSemComprovante As New List(Of String)
    Public ComprovantesSemPagamento As New List(Of String)
End Class
