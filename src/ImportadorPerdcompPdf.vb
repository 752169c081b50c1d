' Imports every PDF in one folder as a PER/DCOMP record and returns the records it saved. Executar
' first makes sure the tables exist, then reads each file with LeitorPerdcompPdf.Ler. It skips
' files without a PER/DCOMP number and, when FiltroCnpj is set, records of another company.
' Everything else is saved through RepositorioPerdcomp, and progress goes through LogCallback. A
' failure in one file is logged and counted, and the loop moves on to the next file.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Public Class ImportadorPerdcompPdf

    Public Property ConnString As String = ""
    ''' <summary>
    ''' Optional; when Nothing, Log discards messages, so an import can run silently.
    ''' </summary>
    Public Property LogCallback As Action(Of String) = Nothing

    ''' <summary>
    ''' Se preenchido, só grava fichas cujo contribuinte é este CNPJ
    ''' (dígitos, com ou sem pontuação). Vazio = grava tudo.
    ''' </summary>
    Public Property FiltroCnpj As String = ""

    Private Sub Log(msg As String)
        If LogCallback IsNot Nothing Then LogCallback.Invoke(msg)
    End Sub

    Public Function Executar(pastaPdfs As String) As List(Of PerdcompDocumento)

        Dim importados As New List(Of PerdcompDocumento)()
        Dim repo As New RepositorioPerdcomp(ConnString)
        repo.GarantirTabelas()
        Log("Tabelas PERDCOMP verificadas/criadas.")

        ' normaliza o CNPJ do filtro (só dígitos)
        Dim alvo As String = New String(
            If(FiltroCnpj, "").Where(AddressOf Char.IsDigit).ToArray())
        If alvo <> "" Then Log($"[FILTRO] Somente fichas do CNPJ {alvo} serão gravadas.")

        ' Only the folder itself is searched; PDFs in subfolders are not imported.
        Dim arquivos = Directory.GetFiles(pastaPdfs, "*.pdf", SearchOption.TopDirectoryOnly)
        Log($"PDFs encontrados: {arquivos.Length}")

        ' ok counts saved records and pulados counts records from another CNPJ. semBase counts
        ' both files without a number and files that threw.
        Dim ok As Integer = 0, semBase As Integer = 0, pulados As Integer = 0

        For Each arq As String In arquivos
            Try
                Dim doc As PerdcompDocumento = LeitorPerdcompPdf.Ler(arq)

                ' An empty number is not sent to Salvar: P would turn it into NULL, which the NOT
                ' NULL NumeroPerdcomp column refuses.
                If doc.NumeroPerdcomp = "" Then
                    Log($"  [PULADO] {Path.GetFileName(arq)}: número PER/DCOMP não encontrado " &
                        "(não parece uma ficha PER/DCOMP).")
                    semBase += 1 : Continue For
                End If

                ' aplica o filtro de empresa, se houver
                If alvo <> "" Then
                    Dim cnpjDaFicha As String = New String(
                        doc.CnpjContribuinte.Where(AddressOf Char.IsDigit).ToArray())
                    ' A record with no CNPJ digits is still saved under a filter; only a record
                    ' with a different CNPJ is skipped.
                    If cnpjDaFicha <> "" AndAlso cnpjDaFicha <> alvo Then
                        pulados += 1
                        Log($"  [IGNORADO] {doc.NumeroPerdcomp} pertence a {doc.CnpjContribuinte} " &
                            $"(solicitado: {alvo}).")
                        Continue For
                    End If
                End If

                ' Salvar replaces any earlier row with the same number, so importing the same
                ' folder again updates records rather than duplicating them.
                repo.Salvar(doc)
                importados.Add(doc)
                ok += 1
                Log($"  [OK] {doc.NumeroPerdcomp} — {doc.Debitos.Count} débito(s), " &
                    $"{doc.Origens.Count} origem(ns), total {doc.TotalGeralDebitos.GetValueOrDefault():N2}")
            Catch ex As Exception
                ' Any exception from reading or saving lands here, so the loop always moves on to
                ' the next file.
                semBase += 1
                Log($"  [ERRO] {Path.GetFileName(arq)}: {ex.Message}")
            End Try
        Next

        Log($"Importação concluída: {ok} gravado(s), {pulados} de outro CNPJ, " &
            $"{semBase} com problema.")
        Return importados
    End Function

End Class
