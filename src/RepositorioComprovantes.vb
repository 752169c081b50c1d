' Stores ComprovanteArrecadacao objects in two SQL Server tables: a header with a unique
' NumeroDocumento, and its items linked through ComprovanteId with cascade delete. GarantirTabelas
' has to run before Salvar on a new database. It creates the tables and indexes when they are
' absent and adds TipoGuia to older header tables. Salvar replaces any stored receipt with the
' same document number inside one transaction. Every parameter goes through P, which trims text,
' cuts it to the column size and sends empty values as NULL.
Imports Microsoft.Data.SqlClient

''' <summary>Persiste comprovantes de arrecadação (DAS/DARF) em SQL Server.</summary>
Public Class RepositorioComprovantes

    ''' <summary>
    ''' Only the connection string is kept; each method opens and disposes its own connection.
    ''' </summary>
    Private ReadOnly _conn As String
    Public Sub New(connString As String)
        _conn = connString
    End Sub

    ''' <summary>
    ''' Runs as a single batch. Each IF block creates its table and indexes only when the table is
    ''' missing, and the last statement adds TipoGuia only when the column is absent, so calling it
    ''' again changes nothing.
    ''' </summary>
    Public Sub GarantirTabelas()
        ' inclui a migração da coluna TipoGuia em bases criadas antes desta versão
        Dim sql As String =
            "IF OBJECT_ID('dbo.ReceitaComprovantes') IS NULL BEGIN CREATE TABLE dbo.ReceitaComprovantes ( " &
            "Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_ReceitaComprovantes PRIMARY KEY, " &
            "NumeroDocumento VARCHAR(20) NOT NULL, TipoGuia VARCHAR(10) NULL, CNPJ VARCHAR(18) NULL, RazaoSocial VARCHAR(200) NULL, " &
            "PeriodoApuracao DATE NULL, DataVencimento DATE NULL, DataArrecadacao DATE NULL, " &
            "BancoCodigo VARCHAR(5) NULL, BancoNome VARCHAR(150) NULL, Agencia VARCHAR(10) NULL, Estabelecimento VARCHAR(10) NULL, " &
            "ValorReservado DECIMAL(18,2) NULL, Referencia VARCHAR(60) NULL, " &
            "TotalPrincipal DECIMAL(18,2) NULL, TotalMulta DECIMAL(18,2) NULL, TotalJuros DECIMAL(18,2) NULL, TotalGeral DECIMAL(18,2) NULL, " &
            "EmitidoEm DATETIME NULL, CodigoControle VARCHAR(50) NULL, ArquivoPdf VARCHAR(260) NULL, " &
            "DataImportacao DATETIME NOT NULL CONSTRAINT DF_RecComp_DataImp DEFAULT (GETDATE()));" &
            "CREATE UNIQUE INDEX UX_RecComp_NumDoc ON dbo.ReceitaComprovantes (NumeroDocumento);" &
            "CREATE INDEX IX_RecComp_CNPJ ON dbo.ReceitaComprovantes (CNPJ);" &
            "CREATE INDEX IX_RecComp_DataArrec ON dbo.ReceitaComprovantes (DataArrecadacao); END;" &
            "IF OBJECT_ID('dbo.ReceitaComprovanteItens') IS NULL BEGIN CREATE TABLE dbo.ReceitaComprovanteItens ( " &
            "Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_RecCompItens PRIMARY KEY, " &
            "ComprovanteId INT NOT NULL CONSTRAINT FK_RecCompItens_Comp  REFERENCES dbo.ReceitaComprovantes (Id) ON DELETE CASCADE, " &
            "Sequencia INT NOT NULL, CodigoReceita VARCHAR(10) NULL, Descricao VARCHAR(200) NULL, " &
            "VariacaoCodigo VARCHAR(5) NULL, VariacaoDescricao VARCHAR(200) NULL, " &
            "ValorPrincipal DECIMAL(18,2) NULL, ValorMulta DECIMAL(18,2) NULL, ValorJuros DECIMAL(18,2) NULL, ValorTotal DECIMAL(18,2) NULL);" &
            "CREATE INDEX IX_RecCompItens_Comp ON dbo.ReceitaComprovanteItens (ComprovanteId);" &
            "CREATE INDEX IX_RecCompItens_Cod ON dbo.ReceitaComprovanteItens (CodigoReceita); END;" &
            "IF COL_LENGTH('dbo.ReceitaComprovantes','TipoGuia') IS NULL ALTER TABLE dbo.ReceitaComprovantes ADD TipoGuia VARCHAR(10) NULL;"
        Using cn As New SqlConnection(_conn)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn) : cmd.ExecuteNonQuery() : End Using
        End Using
    End Sub

    ''' <summary>Grava/atualiza o comprovante e substitui seus itens.</summary>
    Public Sub Salvar(c As ComprovanteArrecadacao)
        Using cn As New SqlConnection(_conn)
            cn.Open()
            ' The delete, the header insert and the item inserts share this transaction. If any
            ' command throws, Commit is not reached and disposing the transaction rolls everything
            ' back, so the previous copy survives.
            Using tx = cn.BeginTransaction()
                ' remove versão anterior (cascateia os itens)
                Using del As New SqlCommand("DELETE FROM dbo.ReceitaComprovantes WHERE NumeroDocumento=@n", cn, tx)
                    ' With an empty NumeroDocumento, the delete matches nothing, and the insert
                    ' below receives NULL from P, which the NOT NULL column rejects; that failure
                    ' also undoes this delete.
                    del.Parameters.AddWithValue("@n", c.NumeroDocumento) : del.ExecuteNonQuery()
                End Using

                Dim idComp As Integer
                Using ins As New SqlCommand(
                    "INSERT INTO dbo.ReceitaComprovantes ( " &
                    "NumeroDocumento,TipoGuia,CNPJ,RazaoSocial,PeriodoApuracao,DataVencimento, " &
                    "DataArrecadacao,BancoCodigo,BancoNome,Agencia,Estabelecimento, " &
                    "ValorReservado,Referencia,TotalPrincipal,TotalMulta,TotalJuros, " &
                    "TotalGeral,EmitidoEm,CodigoControle,ArquivoPdf) " &
                    "OUTPUT INSERTED.Id VALUES ( " &
                    "@NumeroDocumento,@TipoGuia,@CNPJ,@RazaoSocial,@PeriodoApuracao,@DataVencimento, " &
                    "@DataArrecadacao,@BancoCodigo,@BancoNome,@Agencia,@Estabelecimento, " &
                    "@ValorReservado,@Referencia,@TotalPrincipal,@TotalMulta,@TotalJuros, " &
                    "@TotalGeral,@EmitidoEm,@CodigoControle,@ArquivoPdf)", cn, tx)
                    ' The length passed with each text value matches its column size; for example,
                    ' a 70-character Referencia is stored as its first 60 characters. Nullable
                    ' dates and amounts have no length and become NULL when they hold no value.
                    P(ins, "@NumeroDocumento", c.NumeroDocumento, 20)
                    P(ins, "@TipoGuia", c.TipoGuia, 10)
                    P(ins, "@CNPJ", c.Cnpj, 18)
                    P(ins, "@RazaoSocial", c.RazaoSocial, 200)
                    P(ins, "@PeriodoApuracao", c.PeriodoApuracao)
                    P(ins, "@DataVencimento", c.DataVencimento)
                    P(ins, "@DataArrecadacao", c.DataArrecadacao)
                    P(ins, "@BancoCodigo", c.BancoCodigo, 5)
                    P(ins, "@BancoNome", c.BancoNome, 150)
                    P(ins, "@Agencia", c.Agencia, 10)
                    P(ins, "@Estabelecimento", c.Estabelecimento, 10)
                    P(ins, "@ValorReservado", c.ValorReservado)
                    P(ins, "@Referencia", c.Referencia, 60)
                    P(ins, "@TotalPrincipal", c.TotalPrincipal)
                    P(ins, "@TotalMulta", c.TotalMulta)
                    P(ins, "@TotalJuros", c.TotalJuros)
                    P(ins, "@TotalGeral", c.TotalGeral)
                    P(ins, "@EmitidoEm", c.EmitidoEm)
                    P(ins, "@CodigoControle", c.CodigoControle, 50)
                    P(ins, "@ArquivoPdf", c.ArquivoPdf, 260)
                    ' OUTPUT INSERTED.Id returns the new identity as the scalar result, and that
                    ' value becomes each item's ComprovanteId.
                    idComp = CInt(ins.ExecuteScalar())
                End Using

                ' One insert per item. An empty Itens list saves a header with no items.
                For Each it In c.Itens
                    Using ci As New SqlCommand(
                        "INSERT INTO dbo.ReceitaComprovanteItens (ComprovanteId,Sequencia, " &
                        "CodigoReceita,Descricao,VariacaoCodigo,VariacaoDescricao, " &
                        "ValorPrincipal,ValorMulta,ValorJuros,ValorTotal) " &
                        "VALUES (@c,@s,@cod,@d,@vc,@vd,@vp,@vm,@vj,@vt)", cn, tx)
                        P(ci, "@c", idComp) : P(ci, "@s", it.Sequencia)
                        P(ci, "@cod", it.CodigoReceita, 10) : P(ci, "@d", it.Descricao, 200)
                        P(ci, "@vc", it.VariacaoCodigo, 5) : P(ci, "@vd", it.VariacaoDescricao, 200)
                        P(ci, "@vp", it.ValorPrincipal) : P(ci, "@vm", it.ValorMulta)
                        P(ci, "@vj", it.ValorJuros) : P(ci, "@vt", it.ValorTotal)
                        ci.ExecuteNonQuery()
                    End Using
                Next
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>Trunca para maxLen e converte campos vazios em DBNull.</summary>
    Private Shared Sub P(cmd As SqlCommand, nome As String, valor As Object, Optional maxLen As Integer = 0)
        ' Strings are trimmed, and a blank string becomes NULL. Longer text is cut only when
        ' maxLen is positive; for example, "  ABCD  " with maxLen 2 is sent as "AB". Non-string
        ' values such as Integer, Date? and Decimal? pass through unchanged, and Nothing is sent
        ' as DBNull.Value.
        Dim v = valor
        If TypeOf v Is String Then
            Dim s As String = CStr(v).Trim()
            If s = "" Then v = Nothing
            If v IsNot Nothing AndAlso maxLen > 0 AndAlso s.Length > maxLen Then s = s.Substring(0, maxLen)
            If v IsNot Nothing Then v = s
        End If
        cmd.Parameters.AddWithValue(nome, If(v, DBNull.Value))
    End Sub
End Class
