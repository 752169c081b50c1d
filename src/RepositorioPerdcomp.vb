' Creates the PER/DCOMP tables when they are missing and stores one document with its credit
' origins and debits. Every method opens its own connection from the string given to the
' constructor. Salvar works inside a single transaction: it deletes any row with the same number,
' inserts the document and reads back its new Id, then inserts the child rows with that Id. Only
' after that does it commit. P is the shared helper that binds each parameter, trimming and
' cutting text to the column sizes declared in GarantirTabelas.
Imports Microsoft.Data.SqlClient

Public Class RepositorioPerdcomp

    ''' <summary>
    ''' Connection string kept for the object's lifetime; a new connection is opened from it on each
    ''' call.
    ''' </summary>
    Private ReadOnly _conn As String

    Public Sub New(connString As String)
        _conn = connString
    End Sub

    ''' <summary>
    ''' Each table is created only when OBJECT_ID finds nothing, so calling this on every import is
    ''' harmless. An existing table is never altered, so a column added here does not reach a
    ''' database that already has the tables. Documents come first because both child tables hold a
    ''' foreign key to it.
    ''' </summary>
    Public Sub GarantirTabelas()
        ' The unique index on NumeroPerdcomp allows one row per number, and ON DELETE CASCADE on
        ' the child tables lets Salvar's delete clear origins and debits together with their
        ' document.
        Const sqlCriar As String =
            "IF OBJECT_ID('dbo.PerdcompDocumentos') IS NULL " &
            "BEGIN " &
            "CREATE TABLE dbo.PerdcompDocumentos (" &
            " Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_PerdcompDocumentos PRIMARY KEY," &
            " NumeroPerdcomp VARCHAR(30) NOT NULL," &
            " CnpjContribuinte VARCHAR(18) NULL," &
            " VersaoLayout VARCHAR(10) NULL," &
            " NomeEmpresarial VARCHAR(200) NULL," &
            " DataCriacao DATE NULL," &
            " DataTransmissao DATE NULL," &
            " TipoDocumento VARCHAR(100) NULL," &
            " TipoCredito VARCHAR(100) NULL," &
            " Retificador VARCHAR(3) NULL," &
            " NumeroPerdcompRetificado VARCHAR(30) NULL," &
            " CreditoAcaoJudicial VARCHAR(3) NULL," &
            " QualificacaoContribuinte VARCHAR(100) NULL," &
            " PjExtintaLiquidacao VARCHAR(3) NULL," &
            " RespRfbNome VARCHAR(150) NULL," &
            " RespRfbCpf VARCHAR(14) NULL," &
            " RespPreenchimentoNome VARCHAR(150) NULL," &
            " RespPreenchimentoCpf VARCHAR(14) NULL," &
            " InformadoProcAdmAnterior VARCHAR(3) NULL," &
            " InformadoOutroPerdcomp VARCHAR(3) NULL," &
            " NumeroPerdcompInicial VARCHAR(30) NULL," &
            " SituacaoEspecialTitular VARCHAR(3) NULL," &
            " CreditoSucedida VARCHAR(3) NULL," &
            " SelicAcumulada DECIMAL(9,2) NULL," &
            " ValorOriginalCreditoInicial DECIMAL(18,2) NULL," &
            " CreditoOriginalDataEntrega DECIMAL(18,2) NULL," &
            " CreditoAtualizado DECIMAL(18,2) NULL," &
            " TotalDebitosDocumento DECIMAL(18,2) NULL," &
            " TotalCreditoOrigUtilizado DECIMAL(18,2) NULL," &
            " SaldoCreditoOriginal DECIMAL(18,2) NULL," &
            " TotalGeralDebitos DECIMAL(18,2) NULL," &
            " ArquivoPdf VARCHAR(260) NULL," &
            " DataImportacao DATETIME NOT NULL CONSTRAINT DF_PerdcompDoc_DataImp DEFAULT (GETDATE())" &
            ");" &
            "CREATE UNIQUE INDEX UX_PerdcompDoc_Numero ON dbo.PerdcompDocumentos (NumeroPerdcomp);" &
            "CREATE INDEX IX_PerdcompDoc_Cnpj ON dbo.PerdcompDocumentos (CnpjContribuinte); " &
            "END;" &
            "IF OBJECT_ID('dbo.PerdcompOrigensCredito') IS NULL " &
            "BEGIN " &
            "CREATE TABLE dbo.PerdcompOrigensCredito (" &
            " Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_PerdcompOrigens PRIMARY KEY," &
            " DocumentoId INT NOT NULL CONSTRAINT FK_PerdcompOrigens_Doc " &
            " REFERENCES dbo.PerdcompDocumentos (Id) ON DELETE CASCADE," &
            " Sequencia INT NOT NULL," &
            " PeriodoApuracao DATE NULL," &
            " NumeroDocArrecadacao VARCHAR(30) NULL," &
            " CnpjPagamento VARCHAR(18) NULL," &
            " CodigoReceita VARCHAR(10) NULL," &
            " DataArrecadacao DATE NULL," &
            " ValorPrincipal DECIMAL(18,2) NULL," &
            " ValorMulta DECIMAL(18,2) NULL," &
            " ValorJuros DECIMAL(18,2) NULL," &
            " ValorTotal DECIMAL(18,2) NULL" &
            ");" &
            "CREATE INDEX IX_PerdcompOrigens_Doc ON dbo.PerdcompOrigensCredito (DocumentoId); " &
            "END;" &
            "IF OBJECT_ID('dbo.PerdcompDebitos') IS NULL " &
            "BEGIN " &
            "CREATE TABLE dbo.PerdcompDebitos (" &
            " Id INT IDENTITY(1,1) NOT NULL CONSTRAINT PK_PerdcompDebitos PRIMARY KEY," &
            " DocumentoId INT NOT NULL CONSTRAINT FK_PerdcompDebitos_Doc " &
            " REFERENCES dbo.PerdcompDocumentos (Id) ON DELETE CASCADE," &
            " Sequencia INT NOT NULL," &
            " GrupoDebito VARCHAR(100) NULL," &
            " CnpjDetentor VARCHAR(18) NULL," &
            " DebitoSucedida VARCHAR(3) NULL," &
            " GrupoTributo VARCHAR(150) NULL," &
            " CodigoReceitaDenominacao VARCHAR(200) NULL," &
            " DebitoControladoProcesso VARCHAR(3) NULL," &
            " PeriodoApuracao VARCHAR(40) NULL," &
            " Periodicidade VARCHAR(20) NULL," &
            " DataVencimento DATE NULL," &
            " ReciboDctfweb VARCHAR(20) NULL," &
            " DataTransmissaoDctfweb DATE NULL," &
            " CategoriaDctfweb VARCHAR(30) NULL," &
            " IndicativoOrgEstrangeiro VARCHAR(3) NULL," &
            " PeriodicidadeDctfweb VARCHAR(20) NULL," &
            " PeriodoApuracaoDctfweb VARCHAR(10) NULL," &
            " ValorPrincipal DECIMAL(18,2) NULL," &
            " ValorMulta DECIMAL(18,2) NULL," &
            " ValorJuros DECIMAL(18,2) NULL," &
            " ValorTotal DECIMAL(18,2) NULL" &
            ");" &
            "CREATE INDEX IX_PerdcompDebitos_Doc ON dbo.PerdcompDebitos (DocumentoId); " &
            "END;"

        Using conn As New SqlConnection(_conn)
            conn.Open()
            Using cmd As New SqlCommand(sqlCriar, conn)
                ' The whole script goes to the server as one batch in a single call.
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Grava (ou regrava) um documento com suas origens e débitos.
    ''' </summary>
    Public Sub Salvar(d As PerdcompDocumento)
        Using conn As New SqlConnection(_conn)
            conn.Open()
            ' The delete and all inserts share this transaction. If any step throws, the
            ' transaction is disposed without Commit and rolled back, so a previously stored
            ' version of the document stays intact.
            Using tx As SqlTransaction = conn.BeginTransaction()

                ' ----- Documento (remove antes, se já existir) -----
                Using del As New SqlCommand(
                        "DELETE FROM dbo.PerdcompDocumentos WHERE NumeroPerdcomp=@n", conn, tx)
                    ' Re-importing a number replaces the earlier row instead of colliding with the
                    ' unique index on NumeroPerdcomp. ON DELETE CASCADE removes that row's origins
                    ' and debits. The new row gets a new Id and a new DataImportacao.
                    ' Passed through P like the insert, so it matches the trimmed and cut stored value.
                    P(del, "@n", d.NumeroPerdcomp, 30)
                    del.ExecuteNonQuery()
                End Using

                Dim docId As Integer
                ' Id and DataImportacao are left to the identity and the default. OUTPUT
                ' INSERTED.Id returns the new identity as a one-row result, which ExecuteScalar
                ' reads.
                Using cmd As New SqlCommand(
                        "INSERT INTO dbo.PerdcompDocumentos (" &
                        " NumeroPerdcomp,CnpjContribuinte,VersaoLayout,NomeEmpresarial," &
                        " DataCriacao,DataTransmissao,TipoDocumento,TipoCredito,Retificador," &
                        " NumeroPerdcompRetificado,CreditoAcaoJudicial,QualificacaoContribuinte," &
                        " PjExtintaLiquidacao,RespRfbNome,RespRfbCpf,RespPreenchimentoNome," &
                        " RespPreenchimentoCpf,InformadoProcAdmAnterior,InformadoOutroPerdcomp," &
                        " NumeroPerdcompInicial,SituacaoEspecialTitular,CreditoSucedida," &
                        " SelicAcumulada,ValorOriginalCreditoInicial,CreditoOriginalDataEntrega," &
                        " CreditoAtualizado,TotalDebitosDocumento,TotalCreditoOrigUtilizado," &
                        " SaldoCreditoOriginal,TotalGeralDebitos,ArquivoPdf) " &
                        "OUTPUT INSERTED.Id VALUES (" &
                        " @NumeroPerdcomp,@CnpjContribuinte,@VersaoLayout,@NomeEmpresarial," &
                        " @DataCriacao,@DataTransmissao,@TipoDocumento,@TipoCredito,@Retificador," &
                        " @NumeroPerdcompRetificado,@CreditoAcaoJudicial,@QualificacaoContribuinte," &
                        " @PjExtintaLiquidacao,@RespRfbNome,@RespRfbCpf,@RespPreenchimentoNome," &
                        " @RespPreenchimentoCpf,@InformadoProcAdmAnterior,@InformadoOutroPerdcomp," &
                        " @NumeroPerdcompInicial,@SituacaoEspecialTitular,@CreditoSucedida," &
                        " @SelicAcumulada,@ValorOriginalCreditoInicial,@CreditoOriginalDataEntrega," &
                        " @CreditoAtualizado,@TotalDebitosDocumento,@TotalCreditoOrigUtilizado," &
                        " @SaldoCreditoOriginal,@TotalGeralDebitos,@ArquivoPdf)", conn, tx)

                    ' Each maxLen matches the VARCHAR size declared in GarantirTabelas; a
                    ' 250-character name, for example, is stored as its first 200 characters. If a
                    ' column size changes, both places must be updated.
                    P(cmd, "@NumeroPerdcomp", d.NumeroPerdcomp, 30)
                    P(cmd, "@CnpjContribuinte", d.CnpjContribuinte, 18)
                    P(cmd, "@VersaoLayout", d.VersaoLayout, 10)
                    P(cmd, "@NomeEmpresarial", d.NomeEmpresarial, 200)
                    ' Dates and numbers are bound without maxLen; only strings are trimmed,
                    ' emptied to NULL or cut.
                    P(cmd, "@DataCriacao", d.DataCriacao)
                    P(cmd, "@DataTransmissao", d.DataTransmissao)
                    P(cmd, "@TipoDocumento", d.TipoDocumento, 100)
                    P(cmd, "@TipoCredito", d.TipoCredito, 100)
                    P(cmd, "@Retificador", d.Retificador, 3)
                    P(cmd, "@NumeroPerdcompRetificado", d.NumeroPerdcompRetificado, 30)
                    P(cmd, "@CreditoAcaoJudicial", d.CreditoAcaoJudicial, 3)
                    P(cmd, "@QualificacaoContribuinte", d.QualificacaoContribuinte, 100)
                    P(cmd, "@PjExtintaLiquidacao", d.PjExtintaLiquidacao, 3)
                    P(cmd, "@RespRfbNome", d.RespRfbNome, 150)
                    P(cmd, "@RespRfbCpf", d.RespRfbCpf, 14)
                    P(cmd, "@RespPreenchimentoNome", d.RespPreenchimentoNome, 150)
                    P(cmd, "@RespPreenchimentoCpf", d.RespPreenchimentoCpf, 14)
                    P(cmd, "@InformadoProcAdmAnterior", d.InformadoProcAdmAnterior, 3)
                    P(cmd, "@InformadoOutroPerdcomp", d.InformadoOutroPerdcomp, 3)
                    P(cmd, "@NumeroPerdcompInicial", d.NumeroPerdcompInicial, 30)
                    P(cmd, "@SituacaoEspecialTitular", d.SituacaoEspecialTitular, 3)
                    P(cmd, "@CreditoSucedida", d.CreditoSucedida, 3)
                    ' The column is DECIMAL(9,2), narrower than the DECIMAL(18,2) money columns.
                    P(cmd, "@SelicAcumulada", d.SelicAcumulada)
                    P(cmd, "@ValorOriginalCreditoInicial", d.ValorOriginalCreditoInicial)
                    P(cmd, "@CreditoOriginalDataEntrega", d.CreditoOriginalDataEntrega)
                    P(cmd, "@CreditoAtualizado", d.CreditoAtualizado)
                    P(cmd, "@TotalDebitosDocumento", d.TotalDebitosDocumento)
                    P(cmd, "@TotalCreditoOrigUtilizado", d.TotalCreditoOrigUtilizado)
                    P(cmd, "@SaldoCreditoOriginal", d.SaldoCreditoOriginal)
                    P(cmd, "@TotalGeralDebitos", d.TotalGeralDebitos)
                    P(cmd, "@ArquivoPdf", d.ArquivoPdf, 260)

                    ' Its Id must be known before the child rows are written, since their
                    ' DocumentoId refers to it.
                    docId = CInt(cmd.ExecuteScalar())
                End Using

                ' ----- Origens do crédito -----
                For Each o As PerdcompOrigem In d.Origens
                    ' One INSERT per origin; an empty Origens list writes no rows. Sequencia is
                    ' taken from the parsed object, not generated here.
                    Using cmd As New SqlCommand(
                            "INSERT INTO dbo.PerdcompOrigensCredito (DocumentoId,Sequencia," &
                            " PeriodoApuracao,NumeroDocArrecadacao,CnpjPagamento,CodigoReceita," &
                            " DataArrecadacao,ValorPrincipal,ValorMulta,ValorJuros,ValorTotal) " &
                            "VALUES (@d,@s,@pa,@doc,@cnpj,@cod,@da,@vp,@vm,@vj,@vt)", conn, tx)
                        ' Links each origin to the document row inserted in this same transaction.
                        P(cmd, "@d", docId)
                        P(cmd, "@s", o.Sequencia)
                        P(cmd, "@pa", o.PeriodoApuracao)
                        P(cmd, "@doc", o.NumeroDocArrecadacao, 30)
                        P(cmd, "@cnpj", o.CnpjPagamento, 18)
                        P(cmd, "@cod", o.CodigoReceita, 10)
                        P(cmd, "@da", o.DataArrecadacao)
                        P(cmd, "@vp", o.ValorPrincipal)
                        P(cmd, "@vm", o.ValorMulta)
                        P(cmd, "@vj", o.ValorJuros)
                        P(cmd, "@vt", o.ValorTotal)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' ----- Débitos -----
                For Each b As PerdcompDebito In d.Debitos
                    ' Same pattern as the origins, one INSERT per debit with the same docId.
                    Using cmd As New SqlCommand(
                            "INSERT INTO dbo.PerdcompDebitos (DocumentoId,Sequencia,GrupoDebito," &
                            " CnpjDetentor,DebitoSucedida,GrupoTributo,CodigoReceitaDenominacao," &
                            " DebitoControladoProcesso,PeriodoApuracao,Periodicidade,DataVencimento," &
                            " ReciboDctfweb,DataTransmissaoDctfweb,CategoriaDctfweb," &
                            " IndicativoOrgEstrangeiro,PeriodicidadeDctfweb,PeriodoApuracaoDctfweb," &
                            " ValorPrincipal,ValorMulta,ValorJuros,ValorTotal) " &
                            "VALUES (@d,@s,@g,@cnpj,@suc,@gt,@cod,@proc,@pa,@per,@venc," &
                            " @rec,@dt,@cat,@ind,@perd,@pad,@vp,@vm,@vj,@vt)", conn, tx)
                        P(cmd, "@d", docId)
                        P(cmd, "@s", b.Sequencia)
                        P(cmd, "@g", b.GrupoDebito, 100)
                        P(cmd, "@cnpj", b.CnpjDetentor, 18)
                        P(cmd, "@suc", b.DebitoSucedida, 3)
                        P(cmd, "@gt", b.GrupoTributo, 150)
                        P(cmd, "@cod", b.CodigoReceitaDenominacao, 200)
                        P(cmd, "@proc", b.DebitoControladoProcesso, 3)
                        ' Here the period is free text up to 40 characters, unlike the DATE
                        ' PeriodoApuracao of the origins table.
                        P(cmd, "@pa", b.PeriodoApuracao, 40)
                        P(cmd, "@per", b.Periodicidade, 20)
                        P(cmd, "@venc", b.DataVencimento)
                        P(cmd, "@rec", b.ReciboDctfweb, 20)
                        P(cmd, "@dt", b.DataTransmissaoDctfweb)
                        P(cmd, "@cat", b.CategoriaDctfweb, 30)
                        P(cmd, "@ind", b.IndicativoOrgEstrangeiro, 3)
                        P(cmd, "@perd", b.PeriodicidadeDctfweb, 20)
                        P(cmd, "@pad", b.PeriodoApuracaoDctfweb, 10)
                        P(cmd, "@vp", b.ValorPrincipal)
                        P(cmd, "@vm", b.ValorMulta)
                        P(cmd, "@vj", b.ValorJuros)
                        P(cmd, "@vt", b.ValorTotal)
                        cmd.ExecuteNonQuery()
                    End Using
                Next

                ' Reached only when every insert has succeeded, making the replacement visible all
                ' at once.
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Binds one parameter. Strings are trimmed, whitespace-only strings become NULL, and longer
    ''' strings are cut to maxLen when maxLen is above zero. Other values pass unchanged, and
    ''' Nothing, including an empty Nullable, which boxes to Nothing, becomes DBNull. For example, "
    ''' ABCDE " with maxLen 3 binds "ABC", and "   " binds DBNull.
    ''' </summary>
    Private Shared Sub P(cmd As SqlCommand, nome As String, valor As Object,
                         Optional maxLen As Integer = 0)
        Dim v As Object = valor
        If TypeOf v Is String Then
            Dim s As String = CType(v, String).Trim()
            If s = "" Then
                v = Nothing
            Else
                ' The cut happens after trimming, so surrounding spaces do not use up the allowed
                ' length.
                If maxLen > 0 AndAlso s.Length > maxLen Then s = s.Substring(0, maxLen)
                v = s
            End If
        End If
        ' AddWithValue infers the SQL type from the value; nulls have to be passed as DBNull.Value
        ' to reach the database as NULL.
        cmd.Parameters.AddWithValue(nome, If(v, DBNull.Value))
    End Sub

End Class
