' Stand-in for WebView2's Windows Forms control (no renderer): a control holding a read-only text box that
' shows, as plain text, the HTML its CoreWebView2 is given.
Imports Microsoft.Web.WebView2.Core

Public Class WebView2
    Inherits Control

    Private ReadOnly _texto As New TextBox With {
        .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False}

    ''' <summary>Nothing until EnsureCoreWebView2Async completes.</summary>
    Public ReadOnly Property CoreWebView2 As CoreWebView2

    Public Sub New()
        Controls.Add(_texto)
    End Sub

    ' Mono's plain Control docks a TextBox to its width only, so the box is sized here.
    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        _texto.Bounds = ClientRectangle
    End Sub

    Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
        If _CoreWebView2 Is Nothing Then _CoreWebView2 = New CoreWebView2(Sub(html) _texto.Text = html)
        Return Task.CompletedTask
    End Function

End Class
