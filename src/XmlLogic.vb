' Turns an XML file into displayable HTML and reads data out of it. TransformXmlToHtml applies an
' XSLT stylesheet taken from application resources and compiled once per name, then InjectCss adds
' page-layout styles. ExtractAttachments and ExtractInvoiceInfo query the same file with
' namespace-agnostic local-name() XPath, and DetermineIconForAttachment picks an icon name for
' each attachment. GenerateAttachmentsBoxHtml later turns those icon names into embedded data URIs
' through GetIconDataUri and renders a themed table, which InjectIntoBody can place around the
' body content. Both caches are shared by all callers for the life of the process.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Collections.Concurrent

Public Module XmlLogic
    ''' <summary>
    ''' The first entry is the default stylesheet when TransformXmlToHtml receives no name.
    ''' </summary>
    Public ReadOnly XslSheets() As String = {"feas.xsl", "feiw.xsl", "feade.xsl", "fepa.xsl", "fest.xsl"}
    ''' <summary>
    ''' Holds compiled transforms keyed by stylesheet name; entries are never removed.
    ''' </summary>
    Private _xslCache As New ConcurrentDictionary(Of String, XslCompiledTransform)()
    ''' <summary>
    ''' Holds icon data URIs keyed by resource name, including empty strings for icons that failed
    ''' to load.
    ''' </summary>
    Private _iconCache As New ConcurrentDictionary(Of String, String)()

    Private Function GetXsl(xslName As String) As XslCompiledTransform
        ' GetOrAdd compiles a stylesheet only when its name is not yet cached. If several threads
        ' ask for it first at the same moment, the factory may run more than once, but only one
        ' transform is kept and returned to all of them.
        Return _xslCache.GetOrAdd(xslName,
            Function(name)
                Dim t As New XslCompiledTransform()
                ' The name is resolved as a pack URI inside the application's own resources, so
                ' each stylesheet must be embedded there rather than read from disk.
                Using reader = XmlReader.Create(System.Windows.Application.GetResourceStream(New Uri($"pack://application:,,,/{name}")).Stream)
                    t.Load(reader)
                End Using
                Return t
            End Function)
    End Function

    ' Trasforma XML in HTML usando XSL compilato e cache
    Public Function TransformXmlToHtml(xmlFilePath As String, xslName As String) As String
        ' The existence check raises a localized FileNotFoundException before any XSL work is
        ' done.
        If Not IO.File.Exists(xmlFilePath) Then
            Throw New FileNotFoundException(Strings.GetString("ErrorOpeningFile"), xmlFilePath)
        End If
        If String.IsNullOrEmpty(xslName) Then xslName = XslSheets(0)
        Dim xslt As XslCompiledTransform = GetXsl(xslName)

        Dim html As String
        Using sw As New StringWriter()
            ' OutputSettings of a compiled transform is read-only, so a clone is edited instead.
            ' Turning off indentation and the XML declaration leaves output that can be placed
            ' straight into an HTML page.
            Dim settings As XmlWriterSettings = xslt.OutputSettings.Clone()
            settings.Indent = False
            settings.OmitXmlDeclaration = True
            Using writer As XmlWriter = XmlWriter.Create(sw, settings)
                Dim readerSettings As New XmlReaderSettings()
                ' DTDs are ignored rather than processed, so a DOCTYPE in the input does not make
                ' the read fail and its declarations are not applied.
                readerSettings.DtdProcessing = DtdProcessing.Ignore
                Using reader As XmlReader = XmlReader.Create(xmlFilePath, readerSettings)
                    xslt.Transform(reader, writer)
                End Using
            End Using
            html = sw.ToString()
        End Using

        ' A stylesheet that produces only whitespace is treated as an error rather than returned
        ' as a blank page.
        If String.IsNullOrWhiteSpace(html) Then
            Throw New InvalidOperationException(Strings.GetString("XslEmptyHtmlError"))
        End If

        html = InjectCss(html)

        Return html
    End Function

    ''' <summary>
    ''' Unlike ExportHtmlToPdf, matching here is case-sensitive: "&lt;/HEAD&gt;" or "&lt;HTML" are
    ''' not found, so such output falls through to the full wrapper.
    ''' </summary>
    Private Function InjectCss(html As String) As String
        Dim cssContent As String = vbCrLf &
            "        <style>" & vbCrLf &
            "            @page { size: A4 portrait; margin: 10mm; }" & vbCrLf &
            "            body { width: 100%; margin: 0 auto; padding: 0; }" & vbCrLf &
            "            table { width: 100% !important; max-width: 100% !important; table-layout: auto; word-wrap: break-word; border-collapse: collapse; margin-bottom: 10px; }" & vbCrLf &
            "            td, th { padding: 4px 6px; word-wrap: break-word; overflow-wrap: break-word; }" & vbCrLf &
            "            * { box-sizing: border-box; }" & vbCrLf &
            "            img { max-width: 100%; height: auto; }" & vbCrLf &
            "        </style>"

        If html.Contains("</head>") Then
            ' Replace affects every "</head>", so the styles are placed before each one.
            Return html.Replace("</head>", $"{cssContent}</head>")
        ElseIf html.Contains("<html") Then
            Dim htmlStart As Integer = html.IndexOf("<html")
            ' The head goes right after the first ">" that follows "<html"; for example, "<html
            ' lang='it'><body>" becomes "<html lang='it'><head>...</head><body>". If no ">" is
            ' found, the code falls back to the wrapper below.
            Dim insertIndex As Integer = html.IndexOf(">", htmlStart)

            If insertIndex >= 0 Then
                Return html.Insert(insertIndex + 1, $"<head>{cssContent}</head>")
            End If
        End If

        ' Fragments without an html tag are wrapped in a complete document with a UTF-8 meta tag.
        Return $"<html><head><meta charset='utf-8'>{cssContent}</head><body>{html}</body></html>"
    End Function

    Public Function ExtractAttachments(xmlFilePath As String) As List(Of AttachmentInfo)
        ' Errors never escape: a bad attachment is skipped, and a document that fails to load
        ' returns whatever was collected so far, which can be an empty list.
        Dim list As New List(Of AttachmentInfo)
        Try
            Dim doc As New XmlDocument()
            doc.Load(xmlFilePath)
            ' local-name() ignores namespaces and // finds Allegati at any depth; each element
            ' found can yield one AttachmentInfo.
            Dim allegatiNodes = doc.SelectNodes("//*[local-name()='Allegati']")
            If allegatiNodes IsNot Nothing Then
                For Each alleg As XmlNode In allegatiNodes
                    Dim nomeAttach As String = GetChildText(alleg, "NomeAttachment")
                    Dim formato As String = GetChildText(alleg, "FormatoAttachment")
                    Dim attach As String = GetChildText(alleg, "Attachment")
                    ' Both a name and Base64 content are required. The format alone may be empty,
                    ' and then it becomes application/octet-stream.
                    If Not String.IsNullOrEmpty(nomeAttach) AndAlso Not String.IsNullOrEmpty(attach) Then
                        Try
                            ' Invalid Base64 throws here, and only this attachment is dropped.
                            Dim data = Convert.FromBase64String(attach)
                            Dim ai As New AttachmentInfo With {
                                .Name = nomeAttach,
                                .ContentType = If(String.IsNullOrEmpty(formato), "application/octet-stream", formato),
                                .Size = data.Length,
                                .Data = data,
                                .IconPath = DetermineIconForAttachment(nomeAttach, formato)}
                            list.Add(ai)
                        Catch ex As Exception
                            LogUtils.Log(Strings.GetString("LogErrOpenAttachment") & ex.ToString())
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ExtractAttachments") & xmlFilePath & " - " & ex.ToString())
        End Try
        Return list
    End Function

    ''' <summary>
    ''' Only direct children are checked. The first child with a matching local name wins, and a
    ''' missing child gives an empty string, never Nothing.
    ''' </summary>
    Private Function GetChildText(node As XmlNode, localName As String) As String
        For Each child As XmlNode In node.ChildNodes
            If child.LocalName = localName Then Return child.InnerText
        Next
        Return String.Empty
    End Function

    Public Function ExtractInvoiceInfo(xmlFilePath As String) As InvoiceInfo

        ' Fields that are not found keep their default values. Load or XPath errors are logged,
        ' and the partly filled object is still returned.
        Dim info As New InvoiceInfo()

        Try
            Dim doc As New XmlDocument()
            doc.Load(xmlFilePath)
            ' SelectSingleNode returns the first match in document order, so only the first Numero
            ' and the first Data are read.
            Dim numNode As XmlNode = doc.SelectSingleNode("//*[local-name()='DatiGeneraliDocumento']/*[local-name()='Numero']")
            If numNode IsNot Nothing Then info.Numero = numNode.InnerText
            Dim dataNode As XmlNode = doc.SelectSingleNode("//*[local-name()='DatiGeneraliDocumento']/*[local-name()='Data']")
            If dataNode IsNot Nothing Then info.Data = dataNode.InnerText
            Dim denom As XmlNode = doc.SelectSingleNode("//*[local-name()='CedentePrestatore']//*[local-name()='Denominazione']")
            If denom IsNot Nothing Then info.Cedente = denom.InnerText
            ' Without a Denominazione, the name is built from Nome and Cognome joined by a space,
            ' leaving out empty parts. Nome X with no Cognome gives "X", and neither gives "".
            If String.IsNullOrEmpty(info.Cedente) Then
                Dim nome As XmlNode = doc.SelectSingleNode("//*[local-name()='CedentePrestatore']//*[local-name()='Nome']")
                Dim cognome As XmlNode = doc.SelectSingleNode("//*[local-name()='CedentePrestatore']//*[local-name()='Cognome']")
                Dim partsList As New List(Of String)
                If nome IsNot Nothing AndAlso Not String.IsNullOrEmpty(nome.InnerText) Then partsList.Add(nome.InnerText)
                If cognome IsNot Nothing AndAlso Not String.IsNullOrEmpty(cognome.InnerText) Then partsList.Add(cognome.InnerText)
                info.Cedente = String.Join(" ", partsList)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ExtractInvoiceInfo") & xmlFilePath & " - " & ex.ToString())
        End Try
        Return info
    End Function

    Public Function DetermineIconForAttachment(name As String, format As String) As String
        Try
            ' The extension is checked first, and the format string is used only when the
            ' extension is not recognized. For example, a name with no extension and the format
            ' "image/png" gives animage.png.
            Dim ext As String = IO.Path.GetExtension(name).ToLowerInvariant()
            If ext = ".pdf" Then Return "apdf.png"
            If ext = ".doc" OrElse ext = ".docx" OrElse ext = ".odt" OrElse ext = ".rtf" OrElse ext = ".txt" Then Return "adoc.png"
            If ext = ".zip" OrElse ext = ".rar" OrElse ext = ".7z" OrElse ext = ".tar" OrElse ext = ".gz" Then Return "azip.png"
            If ext = ".xls" OrElse ext = ".xlsx" OrElse ext = ".csv" OrElse ext = ".ods" OrElse ext = ".xla" OrElse ext = ".xlsm" Then Return "axls.png"
            If ext = ".png" OrElse ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".gif" OrElse ext = ".bmp" OrElse ext = ".webp" Then Return "animage.png"
            ' An .xml extension returns the generic icon at once, so its format is never checked.
            If ext = ".xml" Then Return "afile.png"
            If Not String.IsNullOrEmpty(format) Then
                Dim fmt As String = format.ToLowerInvariant()
                ' These checks are substring tests done in this order, so "application/pdf"
                ' matches pdf first. Anything that matches nothing, or any exception, ends at
                ' afile.png.
                If fmt.Contains("pdf") Then Return "apdf.png"
                If fmt.Contains("image") OrElse fmt.Contains("png") OrElse fmt.Contains("jpg") Then Return "animage.png"
                If fmt.Contains("zip") Then Return "azip.png"
                If fmt.Contains("doc") OrElse fmt.Contains("word") Then Return "adoc.png"
                If fmt.Contains("xls") OrElse fmt.Contains("excel") Then Return "axls.png"
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "DetermineIconForAttachment") & name & " - " & ex.ToString())
        End Try
        Return "afile.png"
    End Function

    Public Function GetIconDataUri(resourceName As String) As String
        ' Cached results, empty ones included, are returned without reading the resources again.
        Dim cached As String = Nothing
        If _iconCache.TryGetValue(resourceName, cached) Then Return cached
        Dim uri As String = String.Empty
        Try
            Dim sri = System.Windows.Application.GetResourceStream(New Uri($"pack://application:,,,/{resourceName}"))
            If sri IsNot Nothing Then
                Using ms As New IO.MemoryStream()
                    sri.Stream.CopyTo(ms)
                    ' The MIME type is always image/png, whatever the resource contains.
                    uri = "data:image/png;base64," & Convert.ToBase64String(ms.ToArray())
                End Using
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetIconDataUri") & resourceName & " - " & ex.ToString())
        End Try
        ' A failed load is also cached, as an empty string, so it is not retried and callers must
        ' check for empty. TryAdd keeps the first value if another thread stored one in the
        ' meantime.
        _iconCache.TryAdd(resourceName, uri)
        Return uri
    End Function

    ' Genera HTML riquadro allegati usando icone incorporate
    Public Function GenerateAttachmentsBoxHtml(list As List(Of AttachmentInfo), isDarkTheme As Boolean) As String
        ' A null or empty list gives an empty string, so no box is added to the page.
        If list Is Nothing OrElse list.Count = 0 Then Return String.Empty

        Dim sb As New StringBuilder()

        ' Scegli colori in base al tema
        Dim bgColor As String = If(isDarkTheme, "#2d2d2d", "#f9f9f9")
        Dim textColor As String = If(isDarkTheme, "#e0e0e0", "#333")
        Dim borderColor As String = If(isDarkTheme, "#444", "#ccc")
        Dim secondaryTextColor As String = If(isDarkTheme, "#aaa", "#666")
        Dim rowBorderColor As String = If(isDarkTheme, "#3d3d3d", "#eee")
        Dim tbBorderColor As String = If(isDarkTheme, "#555", "#ddd")

        ' Contenitore principale
        sb.AppendLine($"<div style='margin-top: 25px; padding: 15px; border: 1px solid {borderColor}; background-color: {bgColor}; border-radius: 8px; font-family: Segoe UI, Arial, sans-serif;'>")
        ' The title is HTML-encoded and followed by the attachment count in parentheses; file
        ' names below are encoded the same way.
        sb.AppendLine($"<h3 style='margin-top: 0; color: {textColor}; font-size: 1em; border-bottom: 1px solid {tbBorderColor}; padding-bottom: 0.3em;'>{System.Net.WebUtility.HtmlEncode(Strings.GetString("AttachmentsTitle"))} ({list.Count})</h3>")

        ' Tabella degli allegati
        sb.AppendLine("<table style='width: 100%; border-collapse: collapse;'>")

        ' Icona predefinita di sistema per gli allegati
        Dim defaultAttachIcon As String = "&#128206;" ' 📎 emoji fallback
        ' The fallback icon is the afile.png resource when it loads; otherwise the character
        ' entity above is used.
        Try
            Dim afileUri = GetIconDataUri("afile.png")
            If Not String.IsNullOrEmpty(afileUri) Then
                defaultAttachIcon = $"<img src='{afileUri}' width='16' height='16' style='vertical-align:middle' />"
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GenerateAttachmentsBoxHtml") & ex.ToString())
        End Try

        For Each att In list

            ' Determina l'attachment icon basandosi sul nome file o formato
            Dim attachIcon As String = defaultAttachIcon
            Try
                ' Each row uses its own IconPath when that resource loads, or else the fallback. A
                ' failure here affects only this row.
                If Not String.IsNullOrEmpty(att.IconPath) Then
                    Dim iconUri = GetIconDataUri(att.IconPath)
                    If Not String.IsNullOrEmpty(iconUri) Then
                        attachIcon = $"<img src='{iconUri}' width='16' height='16' style='vertical-align:middle' />"
                    End If
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GenerateAttachmentsBoxHtml") & ex.ToString())
            End Try

            sb.AppendLine($"<tr style='border-bottom: 1px solid {rowBorderColor};'>")

            ' Icona attachment
            sb.AppendLine($"<td style='padding: 0.5em 0.3em; width: 2.5em; color: {textColor}; vertical-align: middle;'>{attachIcon}</td>")

            ' Nome file
            sb.AppendLine($"<td style='padding: 0.5em 0.3em; vertical-align: middle;'><span style='font-weight: bold; color: {textColor}; font-size: 1em;'>{System.Net.WebUtility.HtmlEncode(att.Name)}</span></td>")

            ' Dimensione file
            Dim sizeDisplay As String = FormatSize(att.Size)
            sb.AppendLine($"<td style='padding: 0.5em 0.3em; text-align: right; color: {secondaryTextColor}; font-size: 0.9em; vertical-align: middle;'>{sizeDisplay}</td>")

            sb.AppendLine("</tr>")
        Next

        sb.AppendLine("</table>")
        sb.AppendLine("</div>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Divides by 1024 until the value is under 1024 or the unit reaches GB. 1536 gives "1.5 KB",
    ''' 1023 gives "1023 B", and anything larger stays in GB, for example 5120 GB. Up to two
    ''' decimals are shown, using the current culture's separator.
    ''' </summary>
    Public Function FormatSize(bytes As Long) As String
        Dim sizes As String() = {"B", "KB", "MB", "GB"}
        Dim order As Integer = 0
        Dim len As Double = bytes
        While len >= 1024 And order < sizes.Length - 1
            order += 1
            len /= 1024
        End While
        Return $"{len:0.##} {sizes(order)}"
    End Function

    Public Function InjectIntoBody(baseHtml As String, headerHtml As String, footerHtml As String) As String
        ' A blank base gives a minimal page that holds only the header and footer.
        If String.IsNullOrWhiteSpace(baseHtml) Then Return "<!DOCTYPE html><html><head><meta charset='utf-8'></head><body>" & headerHtml & footerHtml & "</body></html>"

        ' Positions found in a lowercased copy are used on the original string, so tag matching
        ' ignores case.
        Dim baseHtmlLower As String = baseHtml.ToLowerInvariant()
        Dim bodyIndex As Integer = baseHtmlLower.IndexOf("<body")
        ' The first "<body" and the last "</body>" mark the content. For example, "<body
        ' class='x'>A</body>" with header H and footer F becomes "<body class='x'>HAF</body>".
        Dim bodyCloseIndex As Integer = baseHtmlLower.LastIndexOf("</body>")

        If bodyIndex >= 0 AndAlso bodyCloseIndex >= 0 Then
            Dim bodyTagEnd As Integer = baseHtml.IndexOf(">", bodyIndex)

            If bodyTagEnd >= 0 Then
                Dim beforeBody As String = baseHtml.Substring(0, bodyTagEnd + 1)
                Dim bodyContent As String = baseHtml.Substring(bodyTagEnd + 1, bodyCloseIndex - bodyTagEnd - 1)
                Dim afterBody As String = baseHtml.Substring(bodyCloseIndex)

                Return beforeBody & headerHtml & bodyContent & footerHtml & afterBody
            End If
        End If

        ' Without a usable body, the whole input is wrapped as body content in a new page.
        Return "<!DOCTYPE html><html><head><meta charset='utf-8'></head><body>" & headerHtml & baseHtml & footerHtml & "</body></html>"
    End Function

    Public Sub SaveAttachmentToStream(ai As AttachmentInfo, stream As IO.Stream)
        ' No attachment or no data means nothing is written. The stream is neither flushed nor
        ' closed, so it stays with the caller.
        If ai Is Nothing OrElse ai.Data Is Nothing Then Exit Sub
        stream.Write(ai.Data, 0, ai.Data.Length)
    End Sub

End Module
