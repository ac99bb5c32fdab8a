Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports TheArtOfDev.HtmlRenderer.PdfSharp
Imports PdfSharp
Imports PdfSharp.Pdf

Public Module ExportUtils
    ' Esporta HTML come PDF usando PdfSharp+HtmlRenderer
    Public Sub ExportHtmlToPdf(html As String, outFile As String, htmlFontScale As Double, isDarkTheme As Boolean)
        ' Code-page registration is best effort: if it fails, the failure is only logged and the
        ' export goes on.
        Try
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ExportHtmlToPdf") & ex.ToString())
        End Try

        Try
            Dim htmlToRender As String = html

            ' The scale is a multiplier turned into a CSS percentage; for example, 1.25 gives 125
            ' and a body font-size of 125%.
            Dim scale As Integer = CInt(htmlFontScale * 100)
            Dim bodyStyle As String
            If isDarkTheme Then
                bodyStyle = $"<style> body {{ font-size: {scale}% !important; background-color: #222 !important; color: white !important; }} </style>"
            Else
                bodyStyle = $"<style> body {{ font-size: {scale}% !important; }} </style>"
            End If

            ' These page, table and image rules keep wide tables and images within the page width
            ' instead of letting them run past the PDF page.
            Dim cssContent As String = "<style>" & Environment.NewLine &
                                      "@page { size: A4 portrait; margin: 10mm; }" & Environment.NewLine &
                                      "body { width: 100%; margin: 0; padding: 0; }" & Environment.NewLine &
                                      "table { width: 100% !important; max-width: 100% !important; table-layout: auto; word-wrap: break-word; border-collapse: collapse; margin-bottom: 10px; }" & Environment.NewLine &
                                      "td, th { padding: 4px 6px; word-wrap: break-word; overflow-wrap: break-word; }" & Environment.NewLine &
                                      "* { box-sizing: border-box; }" & Environment.NewLine &
                                      "img { max-width: 100%; height: auto; }" & Environment.NewLine &
                                      "</style>"

            ' Searching a lowercased copy makes the match ignore case, and the position found
            ' there is used on the original string. The styles go just before the first </head>,
            ' or else before the first <body, or else at the very start.
            If htmlToRender.ToLowerInvariant().Contains("</head>") Then
                htmlToRender = htmlToRender.Insert(htmlToRender.ToLowerInvariant().IndexOf("</head>"), cssContent & bodyStyle)
            ElseIf htmlToRender.ToLowerInvariant().Contains("<body") Then
                htmlToRender = htmlToRender.Insert(htmlToRender.ToLowerInvariant().IndexOf("<body"), cssContent & bodyStyle)
            Else
                htmlToRender = cssContent & bodyStyle & htmlToRender
            End If

            ' Images are inlined after the styles are added and before rendering, because the
            ' renderer receives only this string.
            htmlToRender = EmbedLocalImagesAsDataUri(htmlToRender)

            Dim pdfConfig As New PdfGenerateConfig() With {
                .PageOrientation = CType(2, PdfSharp.PageOrientation),
                .ManualPageSize = New PdfSharp.Drawing.XSize(595, 842),
                .MarginLeft = 15,
                .MarginRight = 15,
                .MarginTop = 15,
                .MarginBottom = 15
            }

            Dim pdfDocument As PdfDocument = PdfGenerator.GeneratePdf(
            htmlToRender,
            pdfConfig
        )
            pdfDocument.Save(outFile)
            pdfDocument.Close()

        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ExportHtmlToPdf") & ex.ToString())
            ' The error is rethrown after logging so that the caller sees that the export failed.
            Throw
        End Try
    End Sub

    Public Function EmbedLocalImagesAsDataUri(html As String) As String
        ' Null or empty input is returned as it is.
        If String.IsNullOrEmpty(html) Then Return html

        Try
            Dim fileUriPattern As New Regex("file:///[^""]+\.(png|jpg|jpeg|gif|bmp|webp)", RegexOptions.IgnoreCase)
            Dim match As Match = fileUriPattern.Match(html)

            ' NextMatch keeps scanning the original string, so the replacements made in html do
            ' not shift or disturb the loop.
            While match.Success
                Try
                    Dim fileUri As String = match.Value
                    ' Uri.LocalPath turns the URI into a file-system path and decodes escapes such
                    ' as %20.
                    Dim localPath As String = New Uri(fileUri).LocalPath

                    ' A missing file is skipped and its URI stays in the markup. A failure on one
                    ' image is logged and the loop moves on to the next.
                    If File.Exists(localPath) Then
                        Dim imageBytes As Byte() = File.ReadAllBytes(localPath)
                        Dim base64String As String = Convert.ToBase64String(imageBytes)
                        Dim extension As String = Path.GetExtension(localPath).TrimStart("."c).ToLowerInvariant()
                        ' The MIME type comes from the extension, with jpg mapped to jpeg:
                        ' photo.JPG gives image/jpeg, and b.webp gives image/webp.
                        Dim contentType As String = "image/" & If(extension = "jpg", "jpeg", extension)
                        Dim dataUri As String = $"data:{contentType};base64,{base64String}"
                        ' Replace swaps every occurrence of the same URI in one step.
                        html = html.Replace(fileUri, dataUri)
                    End If
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
                End Try
                match = match.NextMatch()
            End While
            Return html
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
            Return html
        End Try
    End Function

End Module
