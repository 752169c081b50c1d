' sqlcmd for the SQL Server stand-in (stubs/SqlClient): runs a .sql file (batches separated by GO
' lines) or one statement against a catalog, and prints what SELECTs return.
'   mono sqlcmd.exe -d CATALOGO -i arquivo.sql
'   mono sqlcmd.exe -d CATALOGO -Q "SELECT * FROM ESOCIAL_WORKSPACE"
' -S, -U, -P, -E and -C are accepted and ignored, as the stand-in contacts no server.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.SqlClient

Module Program

    Function Main(args As String()) As Integer
        Dim catalogo = "master", arquivos As New List(Of String)(), consulta As String = Nothing
        Dim i = 0
        While i < args.Length
            Dim a = args(i)
            Dim valor = If(i + 1 < args.Length, args(i + 1), Nothing)
            Select Case a
                Case "-d" : catalogo = valor : i += 1
                Case "-i" : arquivos.Add(valor) : i += 1
                ' -q exits after running, the same as -Q, whereas real sqlcmd stays interactive
                ' after -q.
                Case "-Q", "-q" : consulta = valor : i += 1
                Case "-S", "-U", "-P" : i += 1
                ' -b is ignored: a SqlException from a batch ends the run with exit code 1 either
                ' way, whereas real sqlcmd goes on to later batches unless -b is given.
                Case "-E", "-C", "-b"
                Case Else
                    Console.Error.WriteLine("uso: sqlcmd -d CATALOGO (-i ARQUIVO.sql ... | -Q ""COMANDO"")")
                    Return 2
            End Select
            i += 1
        End While
        If ValorAusente(catalogo, arquivos, consulta) Then
            Console.Error.WriteLine("uso: sqlcmd -d CATALOGO (-i ARQUIVO.sql ... | -Q ""COMANDO"")")
            Return 2
        End If

        Dim lotes As New List(Of String)()
        For Each f In arquivos
            lotes.AddRange(Regex.Split(File.ReadAllText(f), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase))
        Next
        If consulta IsNot Nothing Then lotes.Add(consulta)

        Using cn As New SqlConnection($"Initial Catalog={catalogo}")
            cn.Open()
            For Each lote In lotes.Where(Function(l) l.Trim() <> "")
                Try
                    Using cmd As New SqlCommand(lote, cn)
                        Using rd = cmd.ExecuteReader()
                            Do
                                If rd.FieldCount > 0 Then Imprimir(rd)
                            Loop While rd.NextResult()
                            If rd.RecordsAffected >= 0 Then Console.WriteLine($"({rd.RecordsAffected} rows affected)")
                        End Using
                    End Using
                Catch ex As SqlException
                    Console.Error.WriteLine("Msg: " & ex.Message)
                    Return 1
                End Try
            Next
        End Using
        Return 0
    End Function

    Private Function ValorAusente(catalogo As String, arquivos As List(Of String), consulta As String) As Boolean
        Return catalogo Is Nothing OrElse arquivos.Contains(Nothing) OrElse (arquivos.Count = 0 AndAlso consulta Is Nothing)
    End Function

    Private Sub Imprimir(rd As SqlDataReader)
        Console.WriteLine(String.Join(vbTab, Enumerable.Range(0, rd.FieldCount).Select(Function(c) rd.GetName(c))))
        Dim n = 0
        While rd.Read()
            Console.WriteLine(String.Join(vbTab, Enumerable.Range(0, rd.FieldCount).Select(Function(c) If(rd.IsDBNull(c), "NULL", Convert.ToString(rd.GetValue(c))))))
            n += 1
        End While
        Console.WriteLine($"({n} rows affected)")
        Console.WriteLine()
    End Sub

End Module
