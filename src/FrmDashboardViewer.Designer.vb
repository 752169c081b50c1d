Partial Class FrmDashboardViewer
    Inherits Form

    Private ReadOnly _wv As New Microsoft.Web.WebView2.WinForms.WebView2()
    Private ReadOnly _pnlTopo As New Panel()
    Private ReadOnly _btnAtualizar As New Button()
    Private ReadOnly _btnNavegador As New Button()
End Class
