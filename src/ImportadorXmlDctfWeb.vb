Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Microsoft.Data.SqlClient

''' <summary>
''' Importa os XMLs da DCTF Web (soltos na pasta ou dentro de ZIPs) para
''' dbo.DctfWebXmlDeclaracoes (1 linha por declaração) e dbo.DctfWebXmlCreditos
''' (1 linha por crédito/tributo). Chave da declaração: InscContrib +
''' PerApuracao + NumRecibo — reimportar o mesmo XML não duplica.
''' </summary>
Public Class ImportadorXmlDctfWeb

    Public Property ConnString As String = ""
    Public Property PastaOrigem As String = ""
    Public Property MoverProcessados As Boolean = False   ' move os arquivos lidos para PastaOrigem\Processados
    Public Property LogCallback As Action(Of String) = Nothing

    Private Sub Log(msg As String)
        LogCallback?.Invoke(msg)
    End Sub

    Public Sub Executar()
        ' Runs before any file is read so the inserts in Importar always find both tables.
        GarantirTabelas()

        ' Só a pasta informada (sem subpastas), então a pasta Processados não é relida.
        Dim arquivos = Directory.GetFiles(PastaOrigem, "*.xml", SearchOption.TopDirectoryOnly).
            Concat(Directory.GetFiles(PastaOrigem, "*.zip", SearchOption.TopDirectoryOnly)).ToList()
        Log($"Arquivos XML/ZIP encontrados: {arquivos.Count}")

        ' importados and repetidos count declarations through Importar's ByRef parameters; comErro
        ' counts files, so a ZIP with three bad entries adds one.
        Dim importados = 0, repetidos = 0, comErro = 0
        For Each arq In arquivos
            ' For a ZIP this flag is ANDed across entries, so one failing entry keeps the whole
            ' ZIP out of Processados.
            Dim ok As Boolean = True
            Try
                If arq.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) Then
                    Using zip = ZipFile.OpenRead(arq)
                        ' Directory entries have an empty Name and are excluded; XMLs in folders
                        ' inside the ZIP are included.
                        For Each ent In zip.Entries.Where(Function(x) x.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
                            Using s = ent.Open()
                                ' Importar is placed before AndAlso so it still runs for every
                                ' entry after an earlier entry failed; reversed, short-circuiting
                                ' would skip the rest.
                                ok = Importar(XDocument.Load(s), Path.GetFileName(arq) & "/" & ent.FullName, importados, repetidos) AndAlso ok
                            End Using
                        Next
                    End Using
                Else
                    ' A loose file is recorded by its file name only, while ZIP entries are
                    ' recorded as "zip/entry".
                    ok = Importar(XDocument.Load(arq), Path.GetFileName(arq), importados, repetidos)
                End If
            Catch ex As Exception
                ' An exception inside a ZIP stops its remaining entries; entries already committed
                ' stay, and a later rerun reports them as already imported.
                ok = False
                Log($"  [ERRO] {Path.GetFileName(arq)}: {ex.Message}")
            End Try

            ' Arquivo com erro fica na pasta para ser corrigido e reimportado.
            If Not ok Then
                comErro += 1
            ElseIf MoverProcessados Then
                Mover(arq)
            End If
        Next

        Log($"Importação de XMLs concluída: {importados} nova(s), {repetidos} já importada(s), {comErro} arquivo(s) com problema.")
    End Sub

    ''' <summary>False quando o XML não parece uma declaração da DCTF Web.</summary>
    Private Function Importar(doc As XDocument, nome As String, ByRef importados As Integer, ByRef repetidos As Integer) As Boolean
        ' The search runs over all descendants by local name, so namespaces and nesting depth do
        ' not matter, and the first match wins.
        Dim insc = Valor(doc.Root, "InscContrib")
        Dim per = Periodo(Valor(doc.Root, "PerApuracao"))
        ' May be "", which is still used as part of the key; only InscContrib and the period are
        ' required.
        Dim rec = Valor(doc.Root, "NumRecibo")
        If insc = "" OrElse per = "" Then
            Log($"  [PULADO] {nome}: InscContrib/PerApuracao não encontrados (não parece XML da DCTF Web).")
            ' False counts the file as a problem, so it stays in the source folder.
            Return False
        End If

        Using cn As New SqlConnection(ConnString)
            cn.Open()
            ' Duplicate detection rests on this exact string comparison of the three key values;
            ' the tables have no unique constraint.
            Using cmd As New SqlCommand("SELECT COUNT(1) FROM dbo.DctfWebXmlDeclaracoes WHERE InscContrib=@i AND PerApuracao=@p AND NumRecibo=@r", cn)
                cmd.Parameters.AddWithValue("@i", insc)
                cmd.Parameters.AddWithValue("@p", per)
                cmd.Parameters.AddWithValue("@r", rec)
                ' A repeat returns True, so the file is still moved when MoverProcessados is on.
                If Convert.ToInt32(cmd.ExecuteScalar()) > 0 Then
                    repetidos += 1
                    Log($"  [JÁ IMPORTADO] {nome}: {insc} {per} recibo {rec}.")
                    Return True
                End If
            End Using

            ' Declaração e créditos entram juntos ou nada entra.
            Using tx = cn.BeginTransaction()
                Dim id As Integer
                Using cmd As New SqlCommand("INSERT INTO dbo.DctfWebXmlDeclaracoes (InscContrib, NomeContribuinte, PerApuracao, NumRecibo, Arquivo) " &
                                            "OUTPUT INSERTED.Id VALUES (@i, @n, @p, @r, @a)", cn, tx)
                    cmd.Parameters.AddWithValue("@i", insc)
                    cmd.Parameters.AddWithValue("@n", Valor(doc.Root, "NomeContribuinte"))
                    cmd.Parameters.AddWithValue("@p", per)
                    cmd.Parameters.AddWithValue("@r", rec)
                    cmd.Parameters.AddWithValue("@a", nome)
                    ' OUTPUT INSERTED.Id returns the new identity through ExecuteScalar; it
                    ' becomes XmlId for every credit below.
                    id = Convert.ToInt32(cmd.ExecuteScalar())
                End Using

                ' Cada elemento que traz CodReceita é um crédito.
                For Each c In doc.Descendants().Where(Function(e) e.Elements().Any(Function(f) f.Name.LocalName = "CodReceita"))
                    ' Valor searches only beneath the element that owns CodReceita, so each
                    ' credit's fields come from its own block.
                    Using cmd As New SqlCommand("INSERT INTO dbo.DctfWebXmlCreditos (XmlId, CodReceita, CtDescricaoTributo, CtValor, SaldoAPagar) " &
                                                "VALUES (@x, @c, @d, @v, @s)", cn, tx)
                        cmd.Parameters.AddWithValue("@x", id)
                        cmd.Parameters.AddWithValue("@c", Valor(c, "CodReceita"))
                        cmd.Parameters.AddWithValue("@d", Valor(c, "CtDescricaoTributo"))
                        ' Empty or unparsable amounts are stored as 0, never NULL.
                        cmd.Parameters.AddWithValue("@v", ParseValor(Valor(c, "CtValor")))
                        cmd.Parameters.AddWithValue("@s", ParseValor(Valor(c, "SaldoAPagar")))
                        cmd.ExecuteNonQuery()
                    End Using
                Next
                ' If any insert throws, the transaction is disposed without Commit and rolls back,
                ' and the exception reaches the Catch in Executar.
                tx.Commit()
            End Using
        End Using

        ' Counted only after the commit succeeds.
        importados += 1
        Log($"  [OK] {nome}: {insc} {per} recibo {rec}.")
        Return True
    End Function

    ''' <summary>Primeiro elemento com o nome (sem namespace) abaixo de <paramref name="e"/>, ou "".</summary>
    Private Shared Function Valor(e As XElement, nome As String) As String
        ' Descendants excludes e itself.
        Dim x = e.Descendants().FirstOrDefault(Function(d) d.Name.LocalName = nome)
        Return If(x Is Nothing, "", x.Value.Trim())
    End Function

    ''' <summary>"2024-03", "202403", "03/2024" → "032024" (MMYYYY).</summary>
    Private Shared Function Periodo(s As String) As String
        Dim d As String = RpaPastas.SomenteDigitos(s)
        ' A first pair above 12 cannot be a month, so the string is taken as YYYYMM and rotated:
        ' "2024-03" → "202403" → "03" & "2024" = "032024". "03/2024" already gives "032024" and is
        ' left as is.
        If d.Length = 6 AndAlso CInt(d.Substring(0, 2)) > 12 Then d = d.Substring(4) & d.Substring(0, 4)
        ' Anything that is not exactly six digits, such as "3/2024" with five, becomes "", which
        ' makes Importar skip the file.
        Return If(d.Length = 6, d, "")
    End Function

    ''' <summary>Aceita "1234.56" e "1.234,56"; vazio ou inválido → 0.</summary>
    Private Shared Function ParseValor(s As String) As Decimal
        Dim v As Decimal
        ' With a comma present, pt-BR reads '.' as thousands and ',' as decimal, so "1.234,56" →
        ' 1234.56; otherwise the invariant culture reads "1234.56".
        Dim cultura = If(s.Contains(","), New Globalization.CultureInfo("pt-BR"), Globalization.CultureInfo.InvariantCulture)
        Return If(Decimal.TryParse(s, Globalization.NumberStyles.Number, cultura, v), v, 0D)
    End Function

    Private Sub Mover(arq As String)
        Try
            Dim destino = Path.Combine(PastaOrigem, "Processados")
            Directory.CreateDirectory(destino)
            ' Same name already moved before: a timestamp is added to the name.
            Dim alvo = Path.Combine(destino, Path.GetFileName(arq))
            ' Mesmo nome já movido antes: acrescenta data/hora.
            If File.Exists(alvo) Then alvo = Path.Combine(destino, $"{Path.GetFileNameWithoutExtension(arq)}_{Date.Now:yyyyMMddHHmmss}{Path.GetExtension(arq)}")
            ' The timestamp has one-second resolution; if that name also exists the move throws
            ' and is only logged.
            File.Move(arq, alvo)
        Catch ex As Exception
            ' The file stays in the source folder, so the next run reads it again and reports it
            ' as already imported.
            Log($"  [AVISO] Não foi possível mover {Path.GetFileName(arq)}: {ex.Message}")
        End Try
    End Sub

    Private Sub GarantirTabelas()
        Using cn As New SqlConnection(ConnString)
            cn.Open()
            ' The IF OBJECT_ID guards make this idempotent. The declaration table is created first
            ' because the credits table references its Id. PerApuracao NVARCHAR(6) fits Periodo's
            ' MMYYYY output.
            Using cmd As New SqlCommand(
                "IF OBJECT_ID('dbo.DctfWebXmlDeclaracoes','U') IS NULL CREATE TABLE dbo.DctfWebXmlDeclaracoes ( Id INT IDENTITY(1,1) PRIMARY KEY, InscContrib NVARCHAR(20) NULL, NomeContribuinte NVARCHAR(200) NULL, PerApuracao NVARCHAR(6) NULL, NumRecibo NVARCHAR(30) NULL, Arquivo NVARCHAR(400) NULL, ImportadoEm DATETIME NOT NULL DEFAULT(GETDATE()));" &
                "IF OBJECT_ID('dbo.DctfWebXmlCreditos','U') IS NULL CREATE TABLE dbo.DctfWebXmlCreditos ( Id INT IDENTITY(1,1) PRIMARY KEY, XmlId INT NOT NULL REFERENCES dbo.DctfWebXmlDeclaracoes(Id), CodReceita NVARCHAR(20) NULL, CtDescricaoTributo NVARCHAR(200) NULL, CtValor DECIMAL(18,2) NULL, SaldoAPagar DECIMAL(18,2) NULL);", cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
