Imports System.IO
Imports System.Xml
Imports System.Xml.Xsl

Public Class XslSheetsTests
    ' GetXsl loads the sheets through WPF, which does not run here, so they are read from the
    ' copies of src's files that the build puts beside the tests.
    <Theory>
    <InlineData("feas.xsl")>
    <InlineData("feiw.xsl")>
    <InlineData("feade.xsl")>
    <InlineData("fepa.xsl")>
    <InlineData("fest.xsl")>
    Public Sub Sheet_RendersTheInvoiceNumberSupplierAndLines(sheet As String)
        Assert.Contains(sheet, XmlLogic.XslSheets)
        Dim xslt As New XslCompiledTransform()
        xslt.Load(Path.Combine(AppContext.BaseDirectory, "xsl", sheet))

        Dim sw As New StringWriter()
        xslt.Transform(Path.Combine(AppContext.BaseDirectory, "data", "invoice.xml"), Nothing, sw)

        Dim html = sw.ToString()
        Assert.Contains("<body>", html)
        Assert.Contains("FV-2026/17", html)
        Assert.Contains("Officina Verdi S.r.l.", html)
        Assert.Contains("Laura Bianchi", html)
        Assert.Contains("Tagliando auto", html)
        Assert.Contains("Filtro olio", html)
    End Sub
End Class
