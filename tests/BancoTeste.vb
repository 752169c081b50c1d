Imports Microsoft.Data.SqlClient

''' <summary>
''' Base das classes de teste que usam o SQL stand-in: cada teste numa pasta nova (<see cref="_pasta"/>, ou a
''' subpasta dada) como SELDAREN_SQL_DIR, apagada no fim.
''' </summary>
Public MustInherit Class BancoTeste
    Implements IDisposable

    Protected ReadOnly _pasta As String = PdfTeste.PastaNova()

    Protected Sub New(Optional subpasta As String = "")
        Environment.SetEnvironmentVariable("SELDAREN_SQL_DIR", Path.Combine(_pasta, subpasta))
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("SELDAREN_SQL_DIR", Nothing)
        If Directory.Exists(_pasta) Then Directory.Delete(_pasta, True)
    End Sub

    ''' <summary>Roda o SQL com os valores em @p0, @p1... e devolve o ExecuteScalar.</summary>
    Public Shared Function Escalar(conn As String, sql As String, ParamArray valores As Object()) As Object
        Using cn As New SqlConnection(conn), cmd As New SqlCommand(sql, cn)
            cn.Open()
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Aplica src/schema.sql, lote a lote, como o sqlcmd.</summary>
    Public Shared Sub AplicarSchema(conn As String)
        Dim texto = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql"))
        For Each lote In Text.RegularExpressions.Regex.Split(texto, "^\s*GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If lote.Trim() <> "" Then Escalar(conn, lote)
        Next
    End Sub

End Class
