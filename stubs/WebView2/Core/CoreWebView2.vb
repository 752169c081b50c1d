' Stand-in for WebView2's Microsoft.Web.WebView2.Core (no renderer): the environment only makes its data
' folder; CoreWebView2 hands the HTML it is given, or the text of the local file it is sent to, to its
' control, which shows it as plain text.

Public Class CoreWebView2Environment

    Public Shared Function CreateAsync(browserExecutableFolder As String, userDataFolder As String) As Task(Of CoreWebView2Environment)
        If Not String.IsNullOrEmpty(userDataFolder) Then IO.Directory.CreateDirectory(userDataFolder)
        Return Task.FromResult(New CoreWebView2Environment())
    End Function

End Class

Public Class CoreWebView2

    Private ReadOnly _mostrar As Action(Of String)

    ''' <param name="mostrar">Shows the page's text in the control.</param>
    Public Sub New(mostrar As Action(Of String))
        _mostrar = mostrar
    End Sub

    Public Sub NavigateToString(htmlContent As String)
        _mostrar(htmlContent)
    End Sub

    Public Sub Navigate(uri As String)
        Dim u As New Uri(uri)
        _mostrar(If(u.IsFile, IO.File.ReadAllText(u.LocalPath), uri))
    End Sub

End Class
