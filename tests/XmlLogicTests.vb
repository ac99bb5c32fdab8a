Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Xml.Xsl

Public Class XmlLogicTests
    ''' <summary>
    ''' The sample invoice is copied by the build into a data folder beside the test assembly.
    ''' </summary>
    Private Shared ReadOnly SampleInvoice As String = Path.Combine(AppContext.BaseDirectory, "data", "invoice.xml")

    Private Shared Function WriteTempXml(xml As String) As String
        ' The GUID "N" form, with no hyphens, makes a unique name, so tests never share a file.
        Dim p = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        File.WriteAllText(p, xml)
        Return p
    End Function

    <Fact>
    Public Sub Attachments_OfTheInvoiceAreReadAndListedInTheBox()
        ' The box heading is taken from Strings, so the strings must be loaded before the box is
        ' generated.
        Strings.Init()
        Dim list = XmlLogic.ExtractAttachments(SampleInvoice)

        Dim att = Assert.Single(list)
        Assert.Equal("contratto.pdf", att.Name)
        Assert.Equal("PDF", att.ContentType)
        Assert.Equal("Contratto di fornitura n. 7", Text.Encoding.ASCII.GetString(att.Data))
        ' Size is the count of decoded bytes, 27, which the box shows as "27 B" because it is
        ' below 1024.
        Assert.Equal(27L, att.Size)
        Assert.Equal("apdf.png", att.IconPath)

        ' Passing False selects the light background #f9f9f9, and True selects #2d2d2d.
        Dim box = XmlLogic.GenerateAttachmentsBoxHtml(list, False)
        Assert.Contains(">Attachments (1)</h3>", box)
        Assert.Contains(">contratto.pdf</span>", box)
        Assert.Contains(">27 B</td>", box)
        Assert.Contains("background-color: #f9f9f9", box)
    End Sub

    <Fact>
    Public Sub ExtractAttachments_SkipsEntriesWithoutNameOrDataOrWithBadBase64()
        ' Four entries cover each case: one with no name, one with no data, one whose data is not
        ' valid base64, and one valid entry. Only the valid one is kept.
        Dim p = WriteTempXml("<F><Allegati><Attachment>QQ==</Attachment></Allegati>" &
                             "<Allegati><NomeAttachment>empty.txt</NomeAttachment></Allegati>" &
                             "<Allegati><NomeAttachment>bad.txt</NomeAttachment><Attachment>@@@</Attachment></Allegati>" &
                             "<Allegati><NomeAttachment>ok.zip</NomeAttachment><Attachment>QUI=</Attachment></Allegati></F>")

        Dim att = Assert.Single(XmlLogic.ExtractAttachments(p))
        Assert.Equal("ok.zip", att.Name)
        ' With no format given, ContentType falls back to application/octet-stream, and the icon
        ' comes from the .zip extension.
        Assert.Equal("application/octet-stream", att.ContentType)
        Assert.Equal("azip.png", att.IconPath)
        ' Truncated XML gives an empty list rather than an exception.
        Assert.Empty(XmlLogic.ExtractAttachments(WriteTempXml("<F><Allegati>")))
    End Sub

    <Fact>
    Public Sub ExtractInvoiceInfo_TakesDenominazioneElseNomeAndCognome()
        Dim info = XmlLogic.ExtractInvoiceInfo(SampleInvoice)
        Assert.Equal("FV-2026/17", info.Numero)
        Assert.Equal("2026-03-14", info.Data)
        Assert.Equal("Officina Verdi S.r.l.", info.Cedente)

        ' Without Denominazione, Nome and Cognome are joined with one space, and fields absent
        ' from the file come back as empty strings.
        Dim person = XmlLogic.ExtractInvoiceInfo(WriteTempXml(
            "<F><CedentePrestatore><Anagrafica><Nome>Mario</Nome><Cognome>Rossi</Cognome></Anagrafica></CedentePrestatore></F>"))
        Assert.Equal("Mario Rossi", person.Cedente)
        Assert.Equal("", person.Numero)
    End Sub

    ''' <summary>
    ''' The extension is checked first and without regard to case (a.PDF). A known extension such as
    ''' .xml keeps its own icon even when the format says PDF. The format is used only for an
    ''' unknown extension such as .bin, and is also compared without regard to case.
    ''' </summary>
    <Theory>
    <InlineData("a.PDF", "", "apdf.png")>
    <InlineData("a.docx", "application/pdf", "adoc.png")>
    <InlineData("a.xml", "application/pdf", "afile.png")>
    <InlineData("a.bin", "application/pdf", "apdf.png")>
    <InlineData("a.bin", "IMAGE/JPEG", "animage.png")>
    <InlineData("a.bin", "text/plain", "afile.png")>
    Public Sub DetermineIconForAttachment_ExtensionWinsOverFormat(name As String, format As String, expected As String)
        Assert.Equal(expected, XmlLogic.DetermineIconForAttachment(name, format))
    End Sub

    <Fact>
    Public Sub GenerateAttachmentsBoxHtml_EncodesNamesScalesSizesAndFollowsTheTheme()
        Dim saved = CultureInfo.CurrentCulture
        Try
            ' The invariant culture fixes the decimal separator, so 1536 bytes print as "1.5 KB"
            ' on any machine.
            CultureInfo.CurrentCulture = CultureInfo.InvariantCulture
            Strings.Init()
            ' An empty list produces no box at all, only an empty string.
            Assert.Equal("", XmlLogic.GenerateAttachmentsBoxHtml(New List(Of AttachmentInfo)(), True))

            ' 1536 is 1.5 × 1024, giving 1.5 KB. 5 × 1024^4 bytes gives 5120 GB, which shows that
            ' GB is the largest unit. The 5L keeps the product in Long, since Integer would
            ' overflow. The name checks that &lt;, &amp; and &gt; are HTML-encoded.
            Dim box = XmlLogic.GenerateAttachmentsBoxHtml(New List(Of AttachmentInfo) From {
                New AttachmentInfo With {.Name = "<a&b>.txt", .Size = 1536},
                New AttachmentInfo With {.Name = "big.iso", .Size = 5L * 1024 * 1024 * 1024 * 1024}}, True)
            Assert.Contains(">Attachments (2)</h3>", box)
            Assert.Contains(">&lt;a&amp;b&gt;.txt</span>", box)
            Assert.Contains(">1.5 KB</td>", box)
            Assert.Contains(">5120 GB</td>", box)
            Assert.Contains("background-color: #2d2d2d", box)
        Finally
            CultureInfo.CurrentCulture = saved
        End Try
    End Sub

    <Fact>
    Public Sub TransformXmlToHtml_WritesEmptyElementsAsTheSheetsHtmlOutputDoes()
        ' GetXsl loads the sheets through WPF, which does not run here, so the compiled sheet is
        ' put into its cache under a name of its own.
        Dim xslt As New XslCompiledTransform()
        ' The html output method makes the transform write empty elements with explicit end tags
        ' instead of self-closing them. Browsers need this for div and script.
        xslt.Load(XmlReader.Create(New StringReader(
            "<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'><xsl:output method='html'/><xsl:template match='/'>" &
            "<html><head></head><body><div id='x'></div><script src='a.js'></script></body></html></xsl:template></xsl:stylesheet>")))
        ' This reaches the private shared cache by reflection. Renaming _xslCache, or changing its
        ' dictionary type, breaks this test.
        Dim cache = CType(GetType(XmlLogic).GetField("_xslCache", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), ConcurrentDictionary(Of String, XslCompiledTransform))
        cache("empty-elements.xsl") = xslt

        Dim html = XmlLogic.TransformXmlToHtml(SampleInvoice, "empty-elements.xsl")
        Assert.Contains("<div id=""x""></div><script src=""a.js""></script>", html)
    End Sub

    <Fact>
    Public Sub TransformXmlToHtml_MissingFileThrowsFileNotFound()
        Dim missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        ' The exception must carry the exact path that was passed in, so callers can report which
        ' file is missing.
        Dim ex = Assert.Throws(Of FileNotFoundException)(Sub() XmlLogic.TransformXmlToHtml(missing, "feas.xsl"))
        Assert.Equal(missing, ex.FileName)
    End Sub
End Class
