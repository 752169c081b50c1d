Imports UglyToad.PdfPig.Content
Imports UglyToad.PdfPig.Core
Imports UglyToad.PdfPig.Writer

''' <summary>
''' Writes test PDFs with PdfPig and the DejaVu Sans TrueType font (Debian's fonts-dejavu-core):
''' each string is one physical line, top to bottom; Nothing starts a new page.
''' </summary>
Public Module PdfTeste

    Public Const Fonte As String = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"

    ''' <summary>Writes the lines to a PDF at <paramref name="caminho"/> and returns the path.</summary>
    Public Function Gravar(caminho As String, ParamArray linhas As String()) As String
        Dim b As New PdfDocumentBuilder()
        Dim f = b.AddTrueTypeFont(File.ReadAllBytes(Fonte))
        Dim pagina = b.AddPage(PageSize.A4)
        Dim y = 800.0
        For Each l In linhas
            If l Is Nothing Then
                pagina = b.AddPage(PageSize.A4) : y = 800.0 : Continue For
            End If
            If l <> "" Then pagina.AddText(l, 10, New PdfPoint(40, y), f)
            y -= 14
        Next
        File.WriteAllBytes(caminho, b.Build())
        Return caminho
    End Function

    ''' <summary>A fresh empty folder under the temp folder.</summary>
    Public Function PastaNova() As String
        Dim p = Path.Combine(Path.GetTempPath(), "seldaren-teste-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(p)
        Return p
    End Function

End Module
