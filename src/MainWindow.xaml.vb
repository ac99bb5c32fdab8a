' Loads an XML file, turns it into HTML with a selectable XSL sheet plus an attachments box, shows
' it in an HTML panel, and exports it as HTML or PDF. ProcessXML builds the document and stores it
' unstyled in originalHtmlContent. Every redraw goes through UpdateHtmlPanel, which adds theme
' colors and font scaling to a copy, so zoom and theme changes never alter the cached markup.
' Window bounds, theme, last file, folders and the chosen sheet are kept in the shared AppSettings
' instance: they are read in the constructor and written on close. The constructor must read
' command-line files before LoadAppSettings so that a supplied file replaces the last-opened one;
' two or more files are handed to a batch run once the window has loaded.
Imports Microsoft.Win32
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Media
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Routed command behind the menu hotkey. The constructor binds it to Alt+F1 and to
    ''' OpenMenu_Executed, which opens the same context menu as the menu button.
    ''' </summary>
    Public Shared ReadOnly OpenMenuCommand As New RoutedUICommand(Strings.GetString("CmdOpenMenu"), "OpenMenu", GetType(MainWindow))
    ' --- fields ---
    Private Shared AppCfg As AppSettings = AppSettings.Default
    ''' <summary>
    ''' Full path of the XML most recently passed to ProcessXML. An empty value means no document is
    ''' open: reload and sibling navigation then return early, and the direct saves show a message
    ''' instead.
    ''' </summary>
    Private currentFilePath As String = String.Empty
    ''' <summary>
    ''' Replaced by a fresh list from XmlLogic.ExtractAttachments on each ProcessXML run.
    ''' </summary>
    Private attachmentInfos As New List(Of AttachmentInfo)()
    ''' <summary>
    ''' Font scale for the body and attachments. UpdateHtmlPanel turns it into a percent, e.g. 1.3
    ''' becomes 130%. The limits depend on the input: the mouse wheel and pinch clamp to 0.4–1.8,
    ''' the Ctrl+plus/minus keys to 0.3–2.0.
    ''' </summary>
    Private htmlFontScale As Double = 1.0
    ''' <summary>
    ''' Header font scale. Every zoom path changes it together with htmlFontScale, except
    ''' ZoomButton_Click, which cycles only the body scale.
    ''' </summary>
    Private headerFontScale As Double = 1.0
    Private currentHeaderHtml As String = String.Empty
    Private currentBodyHtml As String = String.Empty
    Private currentAttachmentsHtml As String = String.Empty
    Private settingsPath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "fxmlviewer"
    )
    ''' <summary>
    ''' Unstyled HTML of the current view. Only the constructor, SetOriginalHtml and
    ''' AppendOriginalHtml write it. UpdateHtmlPanel and the exports add their style blocks to a
    ''' copy, so repeated theme or zoom changes never stack styles inside it.
    ''' </summary>
    Private originalHtmlContent As String = String.Empty
    ''' <summary>
    ''' Current theme. LoadAppSettings, the toggle, Ctrl+T and the Apply*Theme methods set it; every
    ''' redraw, export and notification reads it.
    ''' </summary>
    Private isDarkTheme As Boolean = False
    ''' <summary>
    ''' Folder and file name of the current document. They prefill the save dialogs and choose the
    ''' target folder of the direct exports. The open dialog, OpenSingleFile and ProcessXML set
    ''' them.
    ''' </summary>
    Private s_CURRENT_PATH As String = String.Empty
    Private s_CURRENT_FILE As String = String.Empty
    ''' <summary>
    ''' XML files from the command line when there are two or more. MainWindow_Loaded hands them to
    ''' the batch window and clears this field.
    ''' </summary>
    Private _pendingBatchFiles As List(Of String) = Nothing
    ''' <summary>
    ''' Set before LoadAppSettings when command-line files are present, so the stored last file is
    ''' not opened as well.
    ''' </summary>
    Private _suppressLastFileLoad As Boolean = False
    ''' <summary>
    ''' Temp files that are deleted, and the list cleared, on an F5 reload and when the window
    ''' closes.
    ''' </summary>
    Private createdTempFiles As New List(Of String)()
    ''' <summary>
    ''' The order of steps matters. Labels and the welcome page come first. The XSL list is filled
    ''' next, so a file opened by LoadAppSettings is transformed with the stored sheet. Then come
    ''' command-line files, settings and theme, and the event handlers last.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Als Fallback globale CommandBinding registrieren (wichtig bei Kiosk/Vollbild & Windows-Keys)
        Try
            ' Binding the command at window level lets Alt+F1 reach OpenMenu_Executed wherever
            ' focus is inside the window.
            Me.CommandBindings.Add(New CommandBinding(OpenMenuCommand, AddressOf OpenMenu_Executed))
            Me.InputBindings.Add(New KeyBinding(OpenMenuCommand, Key.F1, ModifierKeys.Alt))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        ' Fenstersymbol zur Laufzeit aus Resource laden (robuster)
        Try
            ' The icon is read from an embedded manifest resource. If the name does not match, the
            ' stream is Nothing and the icon set in XAML stays.
            Dim iconStream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("fxmlviewer.icon.ico")
            If iconStream IsNot Nothing Then Me.Icon = BitmapFrame.Create(iconStream)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        Strings.Init()
        ' Register file associations (runtime) so opening .xml from Explorer triggers app
        Try
            FileAssociations.EnsureFileAssociations()
        Catch ex As Exception
            LogUtils.Log(Strings.GetString("LogErrFileAssoc") & ex.ToString())
        End Try
        ' Initialisiere die Begrüßung mit übersetzten Strings
        Try
            Dim newHeaderText = Strings.GetString("AppTitle") & Environment.NewLine & Strings.GetString("HeaderInfo")
            ' FindName returns Nothing when the XAML lacks the element, and every use below checks
            ' for that instead of referencing a generated field.
            Dim hb = TryCast(Me.FindName("HeaderTextBlock"), System.Windows.Controls.TextBlock)
            If hb IsNot Nothing Then hb.Text = newHeaderText
            ' Buttons übersetzen (Find names to avoid missing-field errors)
            SetButtonText(OpenButton, "BtnOpen")
            SetButtonText(SaveButton, "BtnSave")
            Dim bb = TryCast(Me.FindName("BatchButton"), System.Windows.Controls.Button)
            If bb IsNot Nothing Then SetButtonText(bb, "BtnBatch")
            ' Tooltips mit Hotkeys
            Try
                ' Each tooltip is the button label followed by its localized hotkey text in
                ' parentheses.
                OpenButton.ToolTip = Strings.GetString("BtnOpen") & " (" & Strings.GetString("HotkeyOpen") & ")"
                SaveButton.ToolTip = Strings.GetString("BtnSave") & " (" & Strings.GetString("HotkeySave") & ")"
                If bb IsNot Nothing Then bb.ToolTip = Strings.GetString("BtnBatch")
                ' Update XSL navigation tooltips (prev/next) using hotkey strings
                Try
                    Dim prev = TryCast(Me.FindName("PrevButton"), System.Windows.Controls.Button)
                    Dim nextb = TryCast(Me.FindName("NextButton"), System.Windows.Controls.Button)
                    If prev IsNot Nothing Then prev.ToolTip = Strings.GetString("HotkeyPrev")
                    If nextb IsNot Nothing Then nextb.ToolTip = Strings.GetString("HotkeyNext")

                    ' XSL Label in der BottomBar übersetzen (falls vorhanden)
                    Dim xslLbl = TryCast(Me.FindName("XslLabel"), System.Windows.Controls.TextBlock)
                    If xslLbl IsNot Nothing Then xslLbl.Text = Strings.GetString("XslSheetLabel")
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
                End Try
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
            End Try
            ' Übersetze Context-Menu-Einträge in der BottomBar, falls vorhanden
            Try
                Dim bottom = TryCast(Me.FindName("BottomBar"), System.Windows.Controls.Border)
                If bottom IsNot Nothing AndAlso bottom.ContextMenu IsNot Nothing Then
                    Dim bmenu As System.Windows.Controls.ContextMenu = bottom.ContextMenu
                    ' Only the first two items are relabelled, taken as Open then Save. The count
                    ' check skips menus with fewer items.
                    If bmenu.Items.Count >= 2 Then
                        Dim miOpen = TryCast(bmenu.Items(0), System.Windows.Controls.MenuItem)
                        Dim miSave = TryCast(bmenu.Items(1), System.Windows.Controls.MenuItem)
                        If miOpen IsNot Nothing Then miOpen.Header = Strings.GetString("MenuOpen")
                        If miSave IsNot Nothing Then miSave.Header = Strings.GetString("MenuSaveHtml")
                    End If
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
            End Try
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        ' Use full inline style that matches WPF properties exactly so no .une_header CSS is needed
        originalHtmlContent = $"<h2 style='font-size:1.5em'>{System.Net.WebUtility.HtmlEncode(Strings.GetString("AppTitle"))}</h2><div>{System.Net.WebUtility.HtmlEncode(Strings.GetString("HeaderInfo"))}</div>"
        ' Set the welcome HTML directly in the panel
        UpdateHtmlPanel()
        ' XSL-Combobox füllen
        Try
            ' The combo box lists sheet names without folder and extension, in the same order as
            ' XmlLogic.XslSheets, so one index selects the same entry in both.
            XslComboBox.Items.Clear()
            For Each sheet In XmlLogic.XslSheets
                XslComboBox.Items.Add(Path.GetFileNameWithoutExtension(sheet))
            Next
            ' Auswahl aus Settings laden
            Dim selected As String = AppSettings.Default.SelectedXslSheet
            ' The stored setting holds a full XslSheets entry. An empty setting selects the first
            ' sheet, and an unknown one (IndexOf returns -1) falls back to index 0. An empty sheet
            ' list makes XslSheets(0) throw, which the Catch only logs.
            If String.IsNullOrEmpty(selected) Then selected = XmlLogic.XslSheets(0)
            Dim idx As Integer = Array.IndexOf(XmlLogic.XslSheets, selected)
            If idx < 0 Then idx = 0
            XslComboBox.SelectedIndex = idx
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        ' Alle angelegten Temp-Dateien löschen
        TempUtils.CleanupTempOnStartup()
        ' --- Handle command-line args to auto-start batch when multiple XML files are supplied ---
        ' Build list of XML files passed as command line (typical Windows passes file paths as args)
        Dim cmdFiles = Environment.GetCommandLineArgs()
        Dim xmlArgs As New List(Of String)()
        ' Starts at 1 because GetCommandLineArgs puts the program path at index 0. Only existing
        ' files ending in .xml, in any case, count; all other arguments are ignored.
        For i As Integer = 1 To cmdFiles.Length - 1
            Dim arg = cmdFiles(i)
            If File.Exists(arg) AndAlso Path.GetExtension(arg).ToLowerInvariant() = ".xml" Then
                xmlArgs.Add(arg)
            End If
        Next
        ' If xml args supplied, suppress loading last file
        If xmlArgs.Count > 0 Then
            ' This must happen before LoadAppSettings below, which otherwise reopens the stored
            ' last file.
            _suppressLastFileLoad = True
        End If

        ' Restores window bounds and the theme flag, and may open the last file. It runs before
        ' the command-line file is opened, so that file ends up as the shown document.
        LoadAppSettings()
        ' If exactly one XML file was provided on command line, open it for single view
        If xmlArgs.Count = 1 Then
            ' A single file opens at once. Two or more wait for MainWindow_Loaded, so the batch
            ' window starts only after this window is on screen.
            OpenSingleFile(xmlArgs(0))
        ElseIf xmlArgs.Count > 1 Then
            _pendingBatchFiles = xmlArgs
        End If
        ' Runs after LoadAppSettings. It lowercases the stored theme, syncs the toggle and label,
        ' and calls ApplyDarkTheme or ApplyLightTheme, which overwrite the isDarkTheme value set
        ' there.
        LoadTheme()
        UpdateHtmlPanel() ' Nach LoadTheme() immer neu anwenden!
        ' AddHandler für das Schließen des Fensters, um die Einstellungen zu speichern
        AddHandler Me.Closing, AddressOf MainWindow_Closing
        ' AddHandler für das Schließen des Fensters, um Ressourcen zu bereinigen
        AddHandler Me.Closed, AddressOf MainWindow_Closed
        ' Enable manipulation to capture pinch gestures on the HtmlPanel
        HtmlPanelControl.AddHandler(UIElement.ManipulationStartingEvent, New EventHandler(Of ManipulationStartingEventArgs)(AddressOf HtmlPanelControl_ManipulationStarting))
        ' Menü-Button (links) Klick verbinden
        Try
            ' Wired in code so the menu button opens the context menu built in MenuButton_Click.
            AddHandler MenuButton.Click, AddressOf MenuButton_Click
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        ' Hotkeys zusätzlich über KeyDown verarbeiten
        Try
            ' The handler is attached to the bubbling KeyDown event, so keys that a focused
            ' control already marked as handled do not reach it.
            AddHandler Me.KeyDown, AddressOf Window_PreviewKeyDown
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow") & ex.ToString())
        End Try
        ' Loaded starts the pending batch, shows the tutorial and checks for updates.
        AddHandler Me.Loaded, AddressOf MainWindow_Loaded
    End Sub
    ' --- Hilfsfunktion ---
    Private Sub SetButtonText(btn As System.Windows.Controls.Button, key As String)
        Try
            If btn Is Nothing Then Return
            ' When the content is a StackPanel (icon plus label), only its first TextBlock gets
            ' the text, so the icon stays. Any other content is replaced by the plain string.
            Dim sp = TryCast(btn.Content, System.Windows.Controls.StackPanel)
            If sp IsNot Nothing Then
                For Each child In sp.Children
                    Dim tb = TryCast(child, System.Windows.Controls.TextBlock)
                    If tb IsNot Nothing Then
                        tb.Text = Strings.GetString(key)
                        Exit For
                    End If
                Next
            Else
                btn.Content = Strings.GetString(key)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SetButtonText") & ex.ToString())
        End Try
    End Sub
    ' Hilfsfunktion für dynamisches Generieren des finalen HTML-Codes aus XML und Attachments
    Private Function BuildFinalHtmlFromXml(xmlPath As String, Optional useDarkForAttachments As Boolean = False) As String
        ' Builds the same document as ProcessXML without touching window state, so the exports can
        ' re-read the XML from disk. It returns an empty string for a missing path or any failure;
        ' every caller then falls back to the cached originalHtmlContent. The une_body and
        ' une_attachments ids are the ones that UpdateHtmlPanel's CSS targets.
        Try
            If String.IsNullOrEmpty(xmlPath) OrElse Not File.Exists(xmlPath) Then Return String.Empty
            Dim selectedXsl = GetSelectedXsl()
            Dim bodyHtml As String = XmlLogic.TransformXmlToHtml(xmlPath, selectedXsl)
            ' useDarkForAttachments affects only the attachments box; the body produced by the XSL
            ' transform gets no theme here.
            Dim attachmentsHtml As String = XmlLogic.GenerateAttachmentsBoxHtml(XmlLogic.ExtractAttachments(xmlPath), useDarkForAttachments)
            Dim wrappedBodyHtml = "<div id='une_body'>" & bodyHtml & "</div>"
            Dim wrappedAttachments = "<div id='une_attachments'>" & attachmentsHtml & "</div>"
            Return "<!DOCTYPE html><html><head><meta charset='utf-8'></head><body>" & wrappedBodyHtml & wrappedAttachments & "</body></html>"
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BuildFinalHtmlFromXml") & ex.ToString())
            Return String.Empty
        End Try
    End Function
    Private Sub ApplyContextMenuTheme(cm As System.Windows.Controls.ContextMenu)
        If cm Is Nothing Then Return
        Try
            ' Colors the menu first, then copies its brushes to each MenuItem and Separator.
            ' Setting BorderBrush to the background hides item borders. Other item types keep
            ' their own brushes. The dark value RGB 34,34,34 is the same gray as #222 in
            ' UpdateHtmlPanel's dark CSS.
            If isDarkTheme Then
                cm.Background = New SolidColorBrush(Color.FromRgb(34, 34, 34))
                cm.Foreground = Brushes.White
            Else
                cm.Background = Brushes.White
                cm.Foreground = Brushes.Black
            End If
            For Each item In cm.Items
                If TypeOf item Is System.Windows.Controls.MenuItem Then
                    Dim mi As System.Windows.Controls.MenuItem = TryCast(item, System.Windows.Controls.MenuItem)
                    If mi IsNot Nothing Then
                        mi.Foreground = cm.Foreground
                        mi.Background = cm.Background
                        mi.BorderBrush = cm.Background
                    End If
                ElseIf TypeOf item Is System.Windows.Controls.Separator Then
                    Dim sep As System.Windows.Controls.Separator = TryCast(item, System.Windows.Controls.Separator)
                    If sep IsNot Nothing Then
                        sep.Background = cm.Background
                        sep.BorderBrush = cm.Background
                    End If
                End If
            Next
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyContextMenuTheme") & ex.ToString())
        End Try
    End Sub
    ' Hilfsfunktion für robustes Speichern mit Zeitstempel, falls Datei gesperrt oder schon existiert
    Private Function GetUniquePathWithTimestamp(filePath As String) As String
        Try
            ' Returns the path unchanged when no file exists there. Otherwise a timestamp is added
            ' before the extension, e.g. report.pdf becomes report_yyyyMMdd_HHmmss.pdf with the
            ' current local time filled in. Two calls within the same second yield the same name,
            ' and the new name is not checked again. On any error the input path is returned.
            If Not File.Exists(filePath) Then Return filePath
            Dim dir = Path.GetDirectoryName(filePath)
            Dim name = Path.GetFileNameWithoutExtension(filePath)
            Dim ext = Path.GetExtension(filePath)
            Dim ts = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            Dim newName = name & "_" & ts & ext
            Return Path.Combine(dir, newName)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetUniquePathWithTimestamp") & ex.ToString())
            Return filePath
        End Try
    End Function
    ' Hilfsfunktion zum Statt-/Rausfiltern von Style-Bits für den Hellmodus
    Private Function GetLightHtml(original As String) As String
        ' Entfernt oder filtert style-Attribute und <style>-Tags für den Hellmodus
        If String.IsNullOrEmpty(original) Then Return original
        ' The lazy .*? with Singleline removes each <style> block separately, even across lines.
        ' The two attribute patterns then strip double- and single-quoted style attributes, e.g.
        ' <td style="color:red">x</td> becomes <td >x</td>. Unquoted style values are left. On
        ' error the input comes back unchanged.
        Try
            ' Entferne <style>...</style> Blöcke
            Dim html = Regex.Replace(original, "<style.*?</style>", String.Empty, RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            ' Entferne style-Attribute (z.B. style="...")
            html = Regex.Replace(html, "style\s*=\s*""[^""]*""", String.Empty, RegexOptions.IgnoreCase)
            ' Inside a VB string a doubled single quote is not an escape, so [^''] is a character
            ' class that excludes the single quote.
            html = Regex.Replace(html, "style\s*=\s*'[^'']*'", String.Empty, RegexOptions.IgnoreCase)
            Return html
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetLightHtml") & ex.ToString())
            Return original
        End Try
    End Function
    ' Hilfsfunktionen für HTML Cache, Setzen, Anhängen und Update
    Private Sub SetOriginalHtml(content As String)
        ' Replaces the cache and redraws. ProcessXML first calls this with an empty string, so a
        ' failed load leaves an empty panel instead of the previous document.
        originalHtmlContent = content
        UpdateHtmlPanel()
    End Sub
    Private Sub AppendOriginalHtml(content As String)
        ' Appends to the cache, so the redraw re-styles the whole combined markup.
        originalHtmlContent &= content
        UpdateHtmlPanel()
    End Sub
    Private Sub UpdateHtmlPanel()
        ' Rebuilds the panel text from the unstyled cache on each call; nothing from earlier
        ' redraws is kept.
        Dim html = originalHtmlContent
        Dim fgColor = If(isDarkTheme, "white", "#222")
        Dim bgColor = If(isDarkTheme, "#222", "white")
        ' Percent example: a scale of 1.08 gives CInt(108.00…) = 108. CInt rounds halves to even,
        ' so a scale of 0.625 gives 62.
        Dim headerPercent = CInt(100 * headerFontScale)
        Dim bodyPercent = CInt(100 * htmlFontScale)
        ' The header rule targets #une_header; the body rule targets #une_body, #une_attachments
        ' and #une_root. !important overrides sizes and colors set inline by the XSL output.
        ' Braces are doubled because String.Format treats single braces as placeholders, and the
        ' color pair is passed twice for the two color rules.
        Dim styleBlock = String.Format(
            "<style>
            #une_header, #une_header * {{ font-size: {0}% !important; }}
            #une_body, #une_body *, #une_body h1, #une_body h2, #une_body h3, #une_body h4, #une_body h5, #une_body h6,
            #une_body table, #une_body thead, #une_body tbody, #une_body tfoot, #une_body tr, #une_body td, #une_body th,
            #une_attachments, #une_attachments *, #une_attachments table, #une_attachments td, #une_attachments th,
            #une_root, #une_root * {{ font-size: {1}% !important; }}
            html, body, #une_body, #une_body *, #une_attachments, #une_attachments *, #une_root, #une_root * {{ color: {2} !important; background-color: {3} !important; }}
            body {{ color: {4} !important; background-color: {5} !important; }}
            details.une_details summary {{ cursor: pointer; padding:6px; border-radius:4px; }}
            details.une_details {{ margin-top: 10px; margin-bottom: 10px; }}
            </style>",
            headerPercent, bodyPercent,
            fgColor, bgColor,
            fgColor, bgColor)
        ' ToLowerInvariant maps character by character, so an index found in the lowercase copy is
        ' valid in the original string. This makes the tag search case-insensitive.
        Dim htmlLower = html.ToLowerInvariant()
        ' The style goes before the first </head>; if there is none, before the first <body. If
        ' neither exists, as with the welcome fragment, the fragment is wrapped in a full document
        ' whose head carries the style.
        If htmlLower.Contains("</head>") Then
            html = html.Insert(htmlLower.IndexOf("</head>"), styleBlock)
        ElseIf htmlLower.Contains("<body") Then
            html = html.Insert(htmlLower.IndexOf("<body"), styleBlock)
        Else
            html = "<!DOCTYPE html><html><head><meta charset='utf-8'>" & styleBlock & "</head><body>" & html & "</body></html>"
        End If
        ' HeaderTextBlock Farbe anpassen (robust lookup to avoid missing-field compile errors)
        Dim hb = TryCast(Me.FindName("HeaderTextBlock"), System.Windows.Controls.TextBlock)
        If hb IsNot Nothing Then
            hb.Foreground = If(isDarkTheme, Brushes.White, Brushes.Black)
        End If
        ' Assigning Text makes the control render the new markup. Every zoom and theme change ends
        ' here.
        HtmlPanelControl.Text = html
    End Sub
    ' --- Window-Features: Größe/Position merken, Drag&Drop, Zoom, Vorige/Nächste Datei, Tooltips ---
    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Writes the settings file on each SizeChanged event, so dragging a window edge saves many
        ' times.
        SaveWindowSettings()
    End Sub
    ' --- Ordnerverwaltung: Merke letzten Öffnen/Speichern-Ordner ---
    Private Sub OpenButton_Click(sender As Object, e As RoutedEventArgs)
        ' Ctrl+O and Ctrl+F12 also call this handler with Nothing arguments, which it never reads.
        Dim openFileDialog As New OpenFileDialog With {
            .Filter = Strings.GetString("FilterXmlAll"),
            .Multiselect = False
        }
        If Not String.IsNullOrEmpty(GetLastOpenFolder()) Then
            openFileDialog.InitialDirectory = GetLastOpenFolder()
        End If
        ' ShowDialog returns Nullable(Of Boolean). Cancel gives False and If treats Nothing as
        ' False, so only a confirmed choice continues.
        If openFileDialog.ShowDialog() Then
            ' The folder is stored before processing, so it is remembered even if the XML then
            ' fails.
            SaveLastOpenFolder(Path.GetDirectoryName(openFileDialog.FileName))
            ' Save current folder and file name for later use
            Try
                s_CURRENT_PATH = Path.GetDirectoryName(openFileDialog.FileName)
                s_CURRENT_FILE = Path.GetFileName(openFileDialog.FileName)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OpenButton_Click") & ex.ToString())
            End Try
            ProcessXML(openFileDialog.FileName)
        End If
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs)
        ' From hotkeys the sender is Nothing; ShowSaveAsMenu then anchors the menu at SaveButton.
        Try
            ' Show a small context menu with separate Save As HTML / Save As PDF options
            ShowSaveAsMenu(TryCast(sender, System.Windows.UIElement))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveButton_Click") & ex.ToString())
        End Try
    End Sub

    Private Sub ShowSaveAsMenu(target As System.Windows.UIElement)
        ' A new menu is built on each call, so its labels and theme colors always match the
        ' current state.
        Dim saveMenu As New System.Windows.Controls.ContextMenu()

        Dim miHtml As New MenuItem With {.Header = Strings.GetString("MenuSaveHtml")}
        ' Pack URIs load images compiled into the application. A missing image makes BitmapImage
        ' throw, and SaveButton_Click logs it.
        miHtml.Icon = New Image() With {.Source = New BitmapImage(New System.Uri("pack://application:,,,/afile.png")), .Width = 16, .Height = 16}
        AddHandler miHtml.Click, Sub(s, ea) SaveHtmlAs()

        Dim miPdf As New MenuItem With {.Header = Strings.GetString("MenuSavePdf")}
        miPdf.Icon = New Image() With {.Source = New BitmapImage(New System.Uri("pack://application:,,,/apdf.png")), .Width = 16, .Height = 16}
        AddHandler miPdf.Click, Sub(s, ea) SavePdfAs()

        saveMenu.Items.Add(miHtml)
        saveMenu.Items.Add(miPdf)

        ApplyContextMenuTheme(saveMenu)

        ' If(target, SaveButton) is the two-argument null-coalescing form: the sender when it is a
        ' UIElement, otherwise the Save button.
        saveMenu.PlacementTarget = If(target, CType(SaveButton, System.Windows.UIElement))
        ' PlacementMode.Top opens the menu above its anchor.
        saveMenu.Placement = System.Windows.Controls.Primitives.PlacementMode.Top
        saveMenu.IsOpen = True
    End Sub

    ' Handler called when Windows/Kiosk key triggers the OpenMenuCommand
    Private Sub OpenMenu_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Passing MenuButton as sender anchors the menu at that button. The event args are Nothing
        ' because MenuButton_Click does not read them.
        Try
            ' Reuse the existing MenuButton_Click logic by passing the MenuButton as sender
            MenuButton_Click(MenuButton, Nothing)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OpenMenu_Executed") & ex.ToString())
        End Try
    End Sub

    Private Function GetThemedHtmlForPdf() As String
        ' Kopie für temporäre Anzeige / Speicherung als PDF.
        Dim html = originalHtmlContent
        Dim bodyPercent = CInt(100 * htmlFontScale)
        Dim pdfStyle As String
        If isDarkTheme Then
            pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; background-color: #222 !important; color: white !important; }} </style>", bodyPercent)
        Else
            pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; }} </style>", bodyPercent)
        End If
        Dim htmlLower = html.ToLowerInvariant()
        If htmlLower.Contains("</head>") Then
            html = html.Insert(htmlLower.IndexOf("</head>"), pdfStyle)
        ElseIf htmlLower.Contains("<body") Then
            html = html.Insert(htmlLower.IndexOf("<body"), pdfStyle)
        Else
            html = pdfStyle & html
        End If
        Return html
    End Function

    Private Sub ZoomButton_Click(sender As Object, e As RoutedEventArgs)
        ' Zyklus 1.0 -> 1.3 -> 0.7 -> 1.0
        If Math.Abs(htmlFontScale - 1.0) < 0.001 Then
            htmlFontScale = 1.3
        ElseIf Math.Abs(htmlFontScale - 1.3) < 0.001 Then
            htmlFontScale = 0.7
        Else
            htmlFontScale = 1.0
        End If
        UpdateHtmlPanel()
    End Sub

    ' Batch-Button-Click: Öffnet BatchWindow
    Private Sub BatchButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Speichere aktuell ausgewähltes XSL-Sheet, damit BatchWindow es übernehmen kann
            Try
                ' BatchWindow reads the sheet from AppSettings, so the sheet is saved first. A
                ' failed save is logged and the window still opens.
                AppSettings.Default.SelectedXslSheet = GetSelectedXsl()
                AppSettings.Default.Save()
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchButton_Click") & ex.ToString())
            End Try
            ' Open the Batch window as an owned dialog so it's modal and closes together with MainWindow
            Dim batchWin As New BatchWindow() With {.Owner = Me}
            ' ShowDialog blocks until the batch window closes. The menu's batch entry uses Show
            ' instead and returns at once.
            batchWin.ShowDialog()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchButton_Click") & ex.ToString())
        End Try
    End Sub

    Private Sub ProcessXML(xmlPath As String)
        ' Erzeuge das finale HTML für eine XML-Cases
        Try
            ' Set before the transform, so F5, Ctrl+arrows and the direct saves still refer to
            ' this file even when it fails.
            currentFilePath = xmlPath
            ' Ensure current file name is set
            Try
                s_CURRENT_FILE = Path.GetFileName(xmlPath)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ProcessXML") & ex.ToString())
            End Try
            Try
                ' Only an existing directory replaces s_CURRENT_PATH. GetDirectoryName of a bare
                ' file name is empty and Directory.Exists of that is False, so the previous folder
                ' stays.
                If Directory.Exists(Path.GetDirectoryName(xmlPath)) Then s_CURRENT_PATH = Path.GetDirectoryName(xmlPath)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ProcessXML") & ex.ToString())
            End Try
            SetOriginalHtml(String.Empty)
            ' Cleared before the new extraction, so if an earlier step throws, the list does not
            ' hold the previous document's attachments.
            attachmentInfos.Clear()
            ' Body transformieren, ausgewählten XSL-Bereich aus ComboBox verwenden
            Dim selectedXsl = GetSelectedXsl()
            Dim bodyHtml As String = XmlLogic.TransformXmlToHtml(xmlPath, selectedXsl)
            ' The attachments box is colored with the theme current at this point. A later theme
            ' switch only re-renders the cache, so the box keeps these colors until the file is
            ' processed again.
            attachmentInfos = XmlLogic.ExtractAttachments(xmlPath)
            ' Attachments-Box als zwei separate Sektionen
            Dim attachmentsHtml As String = XmlLogic.GenerateAttachmentsBoxHtml(attachmentInfos, isDarkTheme)
            ' Bodys und Attachments in einem einzigen Panel anzeigen
            Dim wrappedBodyHtml = "<div id='une_body'>" & bodyHtml & "</div>"
            Dim wrappedAttachments = "<div id='une_attachments'>" & attachmentsHtml & "</div>"
            ' Same wrapper as BuildFinalHtmlFromXml. Because it has a head, UpdateHtmlPanel
            ' inserts its style block before </head>.
            Dim finalHtml = "<!DOCTYPE html><html><head><meta charset='utf-8'></head><body>" &
                        wrappedBodyHtml & wrappedAttachments & "</body></html>"
            ' Finales HTML-Center-Frame anzeigen und im Cache speichern
            SetOriginalHtml(finalHtml)
        Catch ex As Exception
            ' Any failure in transform, extraction or box generation lands here. The panel stays
            ' empty and an error toast shows for 3 seconds.
            LogUtils.Log(Strings.GetString("LogErrProcessXml") + ex.ToString())
            ShowNotification(Strings.GetString("ErrorOpeningFile") & ex.Message, 3000, True)
        End Try
    End Sub

    ' Hilfsfunktion: Liefert den aktuell ausgewählten XSL-Sheet-Namen oder Fallback auf den ersten
    Private Function GetSelectedXsl() As String
        Try
            ' SelectedIndex is -1 when nothing is selected. Out-of-range values fall back to the
            ' first sheet, and an empty sheet list makes that fallback throw to the caller.
            Dim idx As Integer = XslComboBox.SelectedIndex
            If idx >= 0 AndAlso idx < XmlLogic.XslSheets.Length Then
                Return XmlLogic.XslSheets(idx)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetSelectedXsl") & ex.ToString())
        End Try
        Return XmlLogic.XslSheets(0)
    End Function

    ' Beim Auswahlwechsel ProcessXML aufrufen, analog zu Batch, und Einstellung speichern
    Private Sub XslComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Try
            ' Runs on every index change, including the Alt+arrow sheet switch. The choice is
            ' saved at once, and an open document is transformed again with the new sheet.
            Dim selectedXsl As String = GetSelectedXsl()
            ' Einstellungen speichern
            AppSettings.Default.SelectedXslSheet = selectedXsl
            AppSettings.Default.Save()
            ' Falls bereits eine Datei geöffnet ist, neu verarbeiten
            If Not String.IsNullOrEmpty(currentFilePath) Then
                ProcessXML(currentFilePath)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "XslComboBox_SelectionChanged") & ex.ToString())
        End Try
    End Sub

    ' Öffentliche Hilfsmethode zum Speichern des aktuellen HTML als .html-Datei neben der XML-Datei
    Private Sub SaveHtmlAs()
        Dim sfd As New SaveFileDialog With {.Filter = Strings.GetString("FilterHtml")}
        ' The default name is the current file name with .html; otherwise the name from
        ' currentFilePath; otherwise the localized default. For example, case1.xml gives
        ' case1.html.
        Dim defaultName = If(Not String.IsNullOrEmpty(s_CURRENT_FILE),
                            Path.ChangeExtension(s_CURRENT_FILE, ".html"),
                            If(String.IsNullOrEmpty(currentFilePath), Strings.GetString("DefaultHtmlName"), Path.ChangeExtension(Path.GetFileName(currentFilePath), ".html")))
        sfd.FileName = defaultName
        ' Initial folder priority: the current folder, then the document's folder, then the last
        ' save folder.
        If Not String.IsNullOrEmpty(s_CURRENT_PATH) Then
            sfd.InitialDirectory = s_CURRENT_PATH
        ElseIf Not String.IsNullOrEmpty(currentFilePath) Then
            sfd.InitialDirectory = Path.GetDirectoryName(currentFilePath)
        ElseIf Not String.IsNullOrEmpty(GetLastSaveFolder()) Then
            sfd.InitialDirectory = GetLastSaveFolder()
        End If
        If sfd.ShowDialog() Then
            SaveLastSaveFolder(Path.GetDirectoryName(sfd.FileName))
            ' Hole aktuelles HTML-Dokument kompakt (aus Cache, ohne Attachments-Script)
            Dim html = originalHtmlContent
            ' The file is rebuilt from the XML without UpdateHtmlPanel's style block, so on-screen
            ' zoom and page colors do not carry over; only the attachments box follows the dark
            ' theme. If the rebuild fails, the cached unstyled HTML is written.
            If Not String.IsNullOrEmpty(currentFilePath) AndAlso File.Exists(currentFilePath) Then
                Dim dynamicAllHtml = BuildFinalHtmlFromXml(currentFilePath, isDarkTheme)
                If Not String.IsNullOrEmpty(dynamicAllHtml) Then html = dynamicAllHtml
            End If
            Try
                ' WriteAllText replaces an existing file and writes UTF-8 without a byte order
                ' mark, matching the charset meta tag of the rebuilt document.
                File.WriteAllText(sfd.FileName, html)
            Catch ex As Exception
                LogUtils.Log(Strings.GetString("ErrorSavingHtml") & ex.ToString())
                ShowNotification(Strings.GetString("ErrorSavingHtml") & ex.Message, 3000, True)
            End Try
        End If
    End Sub

    ' Hilfsfunktion: Zeigt Dialog und speichert das aktuelle `originalHtmlContent` als PDF
    Private Sub SavePdfAs()
        ' Uses the same name and folder defaults as SaveHtmlAs, with .pdf, e.g. case1.xml gives
        ' case1.pdf.
        Dim sfd As New SaveFileDialog With {.Filter = Strings.GetString("FilterPdf")}
        Dim defaultName = If(Not String.IsNullOrEmpty(s_CURRENT_FILE),
                            Path.ChangeExtension(s_CURRENT_FILE, ".pdf"),
                            If(String.IsNullOrEmpty(currentFilePath), Strings.GetString("DefaultPdfName"), Path.ChangeExtension(Path.GetFileName(currentFilePath), ".pdf")))
        sfd.FileName = defaultName
        If Not String.IsNullOrEmpty(s_CURRENT_PATH) Then
            sfd.InitialDirectory = s_CURRENT_PATH
        ElseIf Not String.IsNullOrEmpty(currentFilePath) Then
            sfd.InitialDirectory = Path.GetDirectoryName(currentFilePath)
        ElseIf Not String.IsNullOrEmpty(GetLastSaveFolder()) Then
            sfd.InitialDirectory = GetLastSaveFolder()
        End If
        If sfd.ShowDialog() Then
            SaveLastSaveFolder(Path.GetDirectoryName(sfd.FileName))

            ' Temporär das HTML so anpassen, wie es angezeigt wird, und als PDF sichern
            Try
                ' Makes the legacy code-page encodings available to the process before the PDF
                ' libraries run; a failure is only logged.
                Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SavePdfAs") & ex.ToString())
            End Try

            Try
                ' Uses the same source as SaveHtmlAs: freshly rebuilt HTML, or the cache when the
                ' rebuild fails.
                Dim html = originalHtmlContent
                If Not String.IsNullOrEmpty(currentFilePath) AndAlso File.Exists(currentFilePath) Then
                    Dim dynamicAllHtml = BuildFinalHtmlFromXml(currentFilePath, isDarkTheme)
                    If Not String.IsNullOrEmpty(dynamicAllHtml) Then html = dynamicAllHtml
                End If
                ' Theme togglen wie im Viewer, jetzt hier nur für PDF
                Dim bodyPercent = CInt(100 * htmlFontScale)
                Dim pdfStyle As String
                ' The body font percent follows the current zoom, e.g. an htmlFontScale of 0.7
                ' gives 70%. The dark theme also carries the #222 background and white text into
                ' the PDF.
                If isDarkTheme Then
                    pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; background-color: #222 !important; color: white !important; }} </style>", bodyPercent)
                Else
                    pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; }} </style>", bodyPercent)
                End If
                Dim htmlLower = html.ToLowerInvariant()
                ' Same insertion order as UpdateHtmlPanel, but with neither tag present the style
                ' is only put in front, without wrapping.
                If htmlLower.Contains("</head>") Then
                    html = html.Insert(htmlLower.IndexOf("</head>"), pdfStyle)
                ElseIf htmlLower.Contains("<body") Then
                    html = html.Insert(htmlLower.IndexOf("<body"), pdfStyle)
                Else
                    html = pdfStyle & html
                End If
                ' PDF-spezifischer Stil: Setze breite der Tabellen auf 100%
                Dim pdfTableStyle As String = "<style>" & Environment.NewLine &
                    "@page { size: A4 portrait; margin: 10mm; }" & Environment.NewLine &
                    "body { width: 100%; margin: 0; padding: 0; }" & Environment.NewLine &
                    "table { width: 100% !important; max-width: 100% !important; table-layout: auto; word-wrap: break-word; border-collapse: collapse; margin-bottom: 10px; }" & Environment.NewLine &
                    "td, th { padding: 4px 6px; word-wrap: break-word; overflow-wrap: break-word; }" & Environment.NewLine &
                    "* { box-sizing: border-box; }" & Environment.NewLine &
                    "img { max-width: 100%; height: auto; }" & Environment.NewLine &
                    "</style>"
                ' Füge pdfTableStyle typisch direkt hinter dem bodyPercent-Style ein
                If html.ToLowerInvariant().Contains("</head>") Then
                    ' Adds the table layout block followed by another copy of pdfStyle in front of
                    ' </head>, so the body font rule follows the table rules in cascade order.
                    html = html.Replace("</head>", pdfTableStyle & pdfStyle & "</head>")
                ElseIf html.ToLowerInvariant().Contains("<body") Then
                    html = html.Insert(html.ToLowerInvariant().IndexOf("<body"), pdfTableStyle & pdfStyle)
                Else
                    html = pdfTableStyle & pdfStyle & html
                End If

                ' Convert local file:// images to embedded data URIs so HtmlRenderer (PdfSharp/GDI)
                ' can render images — file URIs are not supported by the renderer.
                Dim htmlWithEmbeddedImages As String = EmbedLocalImagesAsDataUri(html)

                ' Direkt mit HtmlRenderer.PdfSharp in die Datei rendern (ein Schritt)
                Dim pdfConfig As New TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerateConfig()
                ' A page size of 595 × 842 points matches the A4 portrait size named in the @page
                ' rule; margins are 15 points on each side.
                pdfConfig.PageOrientation = PdfSharp.PageOrientation.Portrait
                pdfConfig.ManualPageSize = New PdfSharp.Drawing.XSize(595, 842)
                pdfConfig.MarginLeft = 15
                pdfConfig.MarginRight = 15
                pdfConfig.MarginTop = 15
                pdfConfig.MarginBottom = 15
                ' Pass no CssData and no load handlers to the generator
                Dim pdfDoc As PdfSharp.Pdf.PdfDocument = TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerator.GeneratePdf(htmlWithEmbeddedImages, pdfConfig, Nothing, Nothing, Nothing)
                ' Save writes the file and Close releases the document. The success toast uses the
                ' default 1.5-second duration.
                pdfDoc.Save(sfd.FileName)
                pdfDoc.Close()
                ShowNotification(Strings.GetString("SavedPdfMsg") & sfd.FileName)
            Catch mex As MissingMethodException
                ' A MissingMethodException from the renderer is reported as PDF being unsupported,
                ' separately from other errors.
                LogUtils.Log(Strings.GetString("PDFNotSupported") & ": " & mex.ToString())
                ShowNotification(Strings.GetString("PDFNotSupported"), 3000, True)
            Catch ex As Exception
                LogUtils.Log(Strings.GetString("ErrorSavingPDF") + ex.ToString())
                ShowNotification(Strings.GetString("ErrorSavingPDF") & ex.Message, 3000, True)
            End Try
        End If
    End Sub

    ' --- Drag & Drop für XML-Dateien oder Batch-Ordnerauswahl ---
    Private Sub Window_DragOver(sender As Object, e As DragEventArgs)
        ' Any file drop is accepted as Copy; filtering to XML happens in Window_Drop. Marking the
        ' event handled keeps the default drag handling from resetting the effect.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub
    Private Sub Window_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim files As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Keeps existing paths with a .xml extension in any case. Folders and other files are
            ' dropped without a message.
            Dim xmlFiles = files.Where(Function(f) File.Exists(f) AndAlso Path.GetExtension(f).ToLowerInvariant() = ".xml").ToList()
            ' For example, three XML files go to the batch window and the main window returns
            ' afterwards (exitAfterBatch is False). One file opens in the viewer; none does
            ' nothing.
            If xmlFiles.Count > 1 Then
                ' Wenn mehrere XML-Dateien gedroppt werden, Batch öffnen und alle Dateien gleichzeitig verarbeiten
                OpenBatchWithFiles(xmlFiles, False)
            ElseIf xmlFiles.Count = 1 Then
                OpenSingleFile(xmlFiles(0))
            End If
        End If
    End Sub
    ' Theme-Toggle-Logik für ToggleButton
    Private Sub ThemeToggle_Toggled(sender As Object, e As RoutedEventArgs)
        Try
            Dim toggle As ToggleButton = TryCast(Me.FindName("ThemeToggle"), ToggleButton)
            ' An indeterminate toggle (IsChecked is Nothing) counts as light.
            Dim isChecked As Boolean = False
            If toggle IsNot Nothing Then
                If toggle.IsChecked.HasValue Then isChecked = toggle.IsChecked.Value
            End If
            isDarkTheme = isChecked
            ' Label im XAML anpassen
            ThemeLabel.Content = If(isDarkTheme, Strings.GetString("ThemeDark"), Strings.GetString("ThemeLight"))
            ' The Apply methods set isDarkTheme again and re-render; then the choice is saved.
            If isDarkTheme Then ApplyDarkTheme() Else ApplyLightTheme()
            ' Save the theme preference (use unified appcfg)
            SaveTheme(isDarkTheme)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ThemeToggle_Toggled") & ex.ToString())
        End Try
    End Sub
    Private Sub ApplyDarkTheme()
        ' Sets the flag itself so callers such as LoadTheme need not. The UpdateHtmlPanel call
        ' below reads it for the CSS colors.
        isDarkTheme = True
        Me.Background = New SolidColorBrush(Color.FromRgb(34, 34, 34))
        ' HtmlPanelControl background uses brush
        HtmlPanelControl.Background = New SolidColorBrush(Color.FromRgb(34, 34, 34))
        ' XAML TopBar/BottomBar Hintergrund überschreibt System-Theme
        OpenButton.Foreground = Brushes.White
        SaveButton.Foreground = Brushes.White
        ' Batch-Button Foreground setzen, falls vorhanden
        Try
            Dim bb = TryCast(Me.FindName("BatchButton"), System.Windows.Controls.Button)
            If bb IsNot Nothing Then bb.Foreground = Brushes.White
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyDarkTheme") & ex.ToString())
        End Try
        ThemeLabel.Foreground = Brushes.White
        ' Redraws the document with the dark CSS. The attachments box keeps the colors from its
        ' last ProcessXML run.
        UpdateHtmlPanel()
        ' Ensure context menus in bottombar use dark colors (if present)
        Try
            ' BottomBar is the generated field for the XAML element; the same element is also
            ' looked up by name below.
            If BottomBar IsNot Nothing AndAlso BottomBar.ContextMenu IsNot Nothing Then
                ApplyContextMenuTheme(BottomBar.ContextMenu)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyDarkTheme") & ex.ToString())
        End Try
        ' Erzwinge die Overwrite der XAML-Styles
        Try
            ' The bars get RGB 20,20,20, darker than the window's 34. They are set in code so they
            ' replace the XAML values.
            Dim topBarBorder = TryCast(Me.FindName("TopBar"), System.Windows.Controls.Border)
            If topBarBorder IsNot Nothing Then
                topBarBorder.Background = New SolidColorBrush(Color.FromRgb(20, 20, 20))
            End If
            Dim bottomBarBorder = TryCast(Me.FindName("BottomBar"), System.Windows.Controls.Border)
            If bottomBarBorder IsNot Nothing Then
                bottomBarBorder.Background = New SolidColorBrush(Color.FromRgb(20, 20, 20))
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyDarkTheme") & ex.ToString())
        End Try
    End Sub
    Private Sub ApplyLightTheme()
        isDarkTheme = False
        ' The window uses the system window brush, while the panel is forced white to match the
        ' white background in UpdateHtmlPanel's light CSS.
        Me.Background = System.Windows.SystemColors.WindowBrush
        ' HtmlPanelControl background uses brush
        HtmlPanelControl.Background = New SolidColorBrush(Colors.White)
        OpenButton.Foreground = Brushes.Black
        SaveButton.Foreground = Brushes.Black
        Try
            Dim bb = TryCast(Me.FindName("BatchButton"), System.Windows.Controls.Button)
            If bb IsNot Nothing Then bb.Foreground = Brushes.Black
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyLightTheme") & ex.ToString())
        End Try
        ThemeLabel.Foreground = Brushes.Black
        UpdateHtmlPanel()
        Try
            If BottomBar IsNot Nothing AndAlso BottomBar.ContextMenu IsNot Nothing Then
                ApplyContextMenuTheme(BottomBar.ContextMenu)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyLightTheme") & ex.ToString())
        End Try
        ' Erzwinge die Overwrite der XAML-Styles
        Try
            Dim topBarBorder = TryCast(Me.FindName("TopBar"), System.Windows.Controls.Border)
            If topBarBorder IsNot Nothing Then
                ' Light bars use RGB 240,240,240 and replace the dark values set by
                ' ApplyDarkTheme.
                topBarBorder.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
            End If
            Dim bottomBarBorder = TryCast(Me.FindName("BottomBar"), System.Windows.Controls.Border)
            If bottomBarBorder IsNot Nothing Then
                bottomBarBorder.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyLightTheme") & ex.ToString())
        End Try
    End Sub
    Private Sub SaveTheme(isDark As Boolean)
        ' Ensure appcfg is initialized - fallback to AppSettings.Default if missing
        Try
            ' Writes "dark" or "light". LoadTheme lowercases the value on reading; LoadAppSettings
            ' compares it with "dark" exactly as written.
            If appcfg Is Nothing Then
                appcfg = AppSettings.Default
            End If
            appcfg.Theme = If(isDark, "dark", "light")
            Try
                appcfg.Save()
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveTheme") & ex.ToString())
            End Try
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveTheme") & ex.ToString())
        End Try
    End Sub

    Private Sub LoadTheme()
        Try
            If appcfg Is Nothing Then
                appcfg = AppSettings.Default
            End If
            ' A missing or empty theme means light. Otherwise the value is lowercased, so "Dark"
            ' counts as dark and any other word counts as light.
            Dim themeSetting As String = If(appcfg IsNot Nothing AndAlso Not String.IsNullOrEmpty(appcfg.Theme), appcfg.Theme.ToLowerInvariant(), "light")
            Dim themeToggleLocal As ToggleButton = TryCast(Me.FindName("ThemeToggle"), ToggleButton)
            If themeSetting = "dark" Then
                ' The toggle is synced with the stored theme before the theme is applied, so the
                ' two agree after start-up.
                If themeToggleLocal IsNot Nothing Then themeToggleLocal.IsChecked = True
                ' ThemeLabel content set in XAML; update via code
                ThemeLabel.Content = Strings.GetString("ThemeDark")
                ApplyDarkTheme()
            Else
                If themeToggleLocal IsNot Nothing Then themeToggleLocal.IsChecked = False
                ThemeLabel.Content = Strings.GetString("ThemeLight")
                ApplyLightTheme()
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "LoadTheme") & ex.ToString())
        End Try
    End Sub

    Private Sub HtmlPanelControl_ManipulationStarting(sender As Object, e As ManipulationStartingEventArgs)
        ' Only allow scaling for pinch gestures
        e.Mode = ManipulationModes.Scale
        e.Handled = True
    End Sub

    ' Pinch-Geste: Schriftgrößen im Viewer anpassen
    Private Sub HtmlPanelControl_ManipulationDelta(sender As Object, e As ManipulationDeltaEventArgs)
        Try
            ' Only the horizontal scale component is used, and half of the change is applied. A
            ' delta of 1.2 multiplies by 1.1 (1.0 → 1.1); a delta of 0.8 multiplies by 0.9.
            ' Results stay within 0.4–1.8, and a delta of exactly 1.0 changes nothing.
            Dim scaleFactor As Double = e.DeltaManipulation.Scale.X
            If scaleFactor > 1.0 Then
                headerFontScale = Math.Min(1.8, headerFontScale * (1.0 + (scaleFactor - 1.0) * 0.5))
                htmlFontScale = Math.Min(1.8, htmlFontScale * (1.0 + (scaleFactor - 1.0) * 0.5))
            ElseIf scaleFactor < 1.0 Then
                headerFontScale = Math.Max(0.4, headerFontScale * (1.0 - (1.0 - scaleFactor) * 0.5))
                htmlFontScale = Math.Max(0.4, htmlFontScale * (1.0 - (1.0 - scaleFactor) * 0.5))
            End If
            ' Redraws on every delta event, rebuilding the whole panel text each time.
            UpdateHtmlPanel()
            e.Handled = True
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "HtmlPanelControl_ManipulationDelta") & ex.ToString())
        End Try
    End Sub

    ' Ctrl + MouseWheel: Schriftgrößen im Viewer anpassen (sofort merken)
    Private Sub HtmlPanelControl_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Without Ctrl the event is not handled here, so the panel scrolls normally.
        If Keyboard.IsKeyDown(Key.LeftCtrl) OrElse Keyboard.IsKeyDown(Key.RightCtrl) Then
            ' Each notch scales by 1.08. Eight notches up from 1.0 give 1.08^8 ≈ 1.85, which is
            ' capped at 1.8. A delta of 0 takes the shrink branch. Setting Handled stops the
            ' scroll.
            If e.Delta > 0 Then
                headerFontScale = Math.Min(headerFontScale * 1.08, 1.8)
                htmlFontScale = Math.Min(htmlFontScale * 1.08, 1.8)
            Else
                headerFontScale = Math.Max(headerFontScale / 1.08, 0.4)
                htmlFontScale = Math.Max(htmlFontScale / 1.08, 0.4)
            End If
            UpdateHtmlPanel()
            e.Handled = True
        End If
    End Sub

    Private Sub IncreaseFont()
        ' Keyboard zoom uses 1.1 steps and a 2.0 cap, wider than the wheel's 1.8. A wheel step up
        ' from 2.0 therefore drops the scale to 1.8.
        headerFontScale = Math.Min(2.0, headerFontScale * 1.1)
        htmlFontScale = Math.Min(2.0, htmlFontScale * 1.1)
        UpdateHtmlPanel()
    End Sub

    Private Sub DecreaseFont()
        ' The floor is 0.3. From 1.0, thirteen presses reach it: 1/1.1^13 ≈ 0.29, clamped to 0.3.
        headerFontScale = Math.Max(0.3, headerFontScale / 1.1)
        htmlFontScale = Math.Max(0.3, htmlFontScale / 1.1)
        UpdateHtmlPanel()
    End Sub

    ' --- Vorige / Nächste Datei im Viewer ---
    Private Sub PrevButton_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the previous XML in the folder's sorted order; at the first file nothing happens.
        NavigateToSibling(-1)
    End Sub
    Private Sub NextButton_Click(sender As Object, e As RoutedEventArgs)
        NavigateToSibling(+1)
    End Sub
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Ctrl + Taste = Navigation, Öffnen, Speichern, Theme wechseln, Schrift zurücksetzen, etc.
        If Keyboard.Modifiers = ModifierKeys.Control Then
            ' This block runs only when the modifiers equal exactly Control, so Ctrl+Shift or
            ' Ctrl+Alt combinations skip it. Each handled case returns at once.
            Select Case e.Key
                Case Key.Left
                    NavigateToSibling(-1)
                    e.Handled = True
                    Return

                Case Key.Right
                    NavigateToSibling(+1)
                    e.Handled = True
                    Return

                ' Ctrl+O, Ctrl+S and Ctrl+B reuse the click handlers with Nothing arguments, so
                ' Ctrl+S opens the save menu anchored at SaveButton.
                Case Key.O
                    OpenButton_Click(Nothing, Nothing)
                    e.Handled = True
                    Return

                Case Key.S
                    SaveButton_Click(Nothing, Nothing)
                    e.Handled = True
                    Return

                ' Batch per Ctrl+B starten
                Case Key.B
                    BatchButton_Click(Nothing, Nothing)
                    e.Handled = True
                    Return

                ' Ctrl+T flips the flag, syncs the toggle and label, then applies and saves the
                ' theme: the same steps as ThemeToggle_Toggled.
                Case Key.T
                    isDarkTheme = Not isDarkTheme
                    Dim themeToggleLocal As ToggleButton = TryCast(Me.FindName("ThemeToggle"), ToggleButton)
                    If themeToggleLocal IsNot Nothing Then themeToggleLocal.IsChecked = isDarkTheme
                    ' ThemeLabel content set from XAML; update via code
                    ThemeLabel.Content = If(isDarkTheme, Strings.GetString("ThemeDark"), Strings.GetString("ThemeLight"))
                    If isDarkTheme Then ApplyDarkTheme() Else ApplyLightTheme()
                    SaveTheme(isDarkTheme) ' Persist the new theme (use unified appcfg)
                    e.Handled = True
                    Return

                ' Ctrl+P and Ctrl+H write next to the document without a dialog.
                Case Key.P
                    SavePdfDirect()
                    e.Handled = True
                    Return

                Case Key.H
                    SaveHtmlDirect()
                    e.Handled = True
                    Return

                ' Ctrl + + = Zoom in, Ctrl + - = Zoom out, Ctrl + 0 = Reset Zoom
                Case Key.Add, Key.OemPlus
                    ' Key.Add and Key.Subtract are the numeric keypad keys; OemPlus and OemMinus
                    ' are the main keyboard keys.
                    IncreaseFont()
                    e.Handled = True
                    Return

                Case Key.Subtract, Key.OemMinus
                    DecreaseFont()
                    e.Handled = True
                    Return

                ' Ctrl+0 resets both scales. Only the top-row 0 key (D0) is matched, not the
                ' keypad 0.
                Case Key.D0
                    headerFontScale = 1.0
                    htmlFontScale = 1.0
                    UpdateHtmlPanel()
                    e.Handled = True
                    Return
            End Select
        End If

        ' If the KeyDown event carries Alt + Left/Right -> switch XSL sheets, even when combos.
        If e.KeyboardDevice.Modifiers.HasFlag(ModifierKeys.Alt) Then
            ' With Alt held, WPF reports Key.System in e.Key and the real key in e.SystemKey, so
            ' both are checked. Left at index 0 wraps to the last sheet, and Right at the last
            ' sheet wraps to 0. The new index triggers the sheet change.
            If e.Key = Key.Left OrElse e.SystemKey = Key.Left Then
                Try
                    Dim idx As Integer = XslComboBox.SelectedIndex
                    If idx > 0 Then
                        XslComboBox.SelectedIndex = idx - 1
                    Else
                        XslComboBox.SelectedIndex = XslComboBox.Items.Count - 1
                    End If
                    e.Handled = True
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_PreviewKeyDown") & ex.ToString())
                End Try
                Return
            ElseIf e.Key = Key.Right OrElse e.SystemKey = Key.Right Then
                Try
                    Dim idx As Integer = XslComboBox.SelectedIndex
                    If idx < XslComboBox.Items.Count - 1 Then
                        XslComboBox.SelectedIndex = idx + 1
                    Else
                        XslComboBox.SelectedIndex = 0
                    End If
                    e.Handled = True
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_PreviewKeyDown") & ex.ToString())
                End Try
                Return
            End If
        End If

        ' Ctrl+F12 opens a file and Ctrl+Shift+F12 shows the save menu. These are checked after
        ' the Ctrl block because F12 has no case there.
        If Keyboard.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift) AndAlso e.Key = Key.F12 Then
            SaveButton_Click(Nothing, Nothing)
            e.Handled = True
        ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso e.Key = Key.F12 Then
            OpenButton_Click(Nothing, Nothing)
            e.Handled = True
        End If

        ' Plain F1 shows the info window. Alt+F1 goes to the menu command through the KeyBinding
        ' set in the constructor.
        If Keyboard.Modifiers = ModifierKeys.None AndAlso e.Key = Key.F1 Then
            InfoButton_Click(Nothing, Nothing)
            e.Handled = True
        End If
        ' F5 reloads whatever modifiers are held.
        If e.Key = Key.F5 Then
            ReloadCurrentFile()
            e.Handled = True
        End If
    End Sub
    ' Full window reload: clear cache and reload current case

    Private Sub ReloadCurrentFile()
        ' Alle Cache/Variablen, die pro Case aufgebaut werden, hart zurücksetzen!
        Try
            ' Without a document nothing is reset.
            If String.IsNullOrEmpty(currentFilePath) Then Return
            ' Setze alle Variablen zurück, die potenziell Ressourcen aus einem anderen Case halten
            headerFontScale = 1.0
            htmlFontScale = 1.0
            ' Temp-Ordner und Sessiondateien löschen
            Try
                ' Both temp folders from TempUtils are removed. Failures are logged and the reload
                ' continues.
                TempUtils.SafeDeleteDirectory(TempUtils.tempImagesDir)
                TempUtils.SafeDeleteDirectory(TempUtils.dragTempDir)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ReloadCurrentFile") & ex.ToString())
            End Try

            ' Lösche alle angelegten Temp-Dateien dieses Cases
            Try
                For Each f In createdTempFiles
                    TempUtils.SafeDeleteFile(f)
                Next
                createdTempFiles.Clear()
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ReloadCurrentFile") & ex.ToString())
            End Try

            ' ProcessXML neu ausführen, um Attachments und HTML neu zu laden
            ProcessXML(currentFilePath)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ReloadCurrentFile") & ex.ToString())
        End Try
    End Sub
    ' Hilfsfunktionen für direktes Speichern ohne Dialog
    Private Sub SavePdfDirect()
        Try
            ' With no document open, a message box explains this instead of a toast.
            If String.IsNullOrEmpty(currentFilePath) Then
                System.Windows.MessageBox.Show(Strings.GetString("NoMessageOpen"))
                Return
            End If
            ' The target folder is s_CURRENT_PATH when it still exists, otherwise the document's
            ' folder; e.g. C:\cases\a.xml gives C:\cases\a.pdf. No dialog and no existence check
            ' come before the write.
            Dim baseDir = If(Not String.IsNullOrEmpty(s_CURRENT_PATH) AndAlso Directory.Exists(s_CURRENT_PATH), s_CURRENT_PATH, Path.GetDirectoryName(currentFilePath))
            Dim pdfPath = Path.Combine(baseDir, Path.ChangeExtension(Path.GetFileName(currentFilePath), ".pdf"))
            Try
                ' Errors while storing the folder are ignored, so the export still runs.
                SaveLastSaveFolder(baseDir)
            Catch ex As Exception
            End Try

            Try
                Try
                    Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SavePdfDirect") & ex.ToString())
                End Try

                ' From here on, the HTML is rebuilt, styled, given embedded images and rendered
                ' with the same steps and page settings as in SavePdfAs, but written to pdfPath.
                Dim html = originalHtmlContent
                If Not String.IsNullOrEmpty(currentFilePath) AndAlso File.Exists(currentFilePath) Then
                    Dim dynamicAllHtml = BuildFinalHtmlFromXml(currentFilePath, isDarkTheme)
                    If Not String.IsNullOrEmpty(dynamicAllHtml) Then html = dynamicAllHtml
                End If
                ' Theme togglen wie im Viewer, jetzt hier nur für PDF
                Dim bodyPercent = CInt(100 * htmlFontScale)
                Dim pdfStyle As String
                If isDarkTheme Then
                    pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; background-color: #222 !important; color: white !important; }} </style>", bodyPercent)
                Else
                    pdfStyle = String.Format("<style> body {{ font-size: {0}% !important; }} </style>", bodyPercent)
                End If
                Dim htmlLower = html.ToLowerInvariant()
                If htmlLower.Contains("</head>") Then
                    html = html.Insert(htmlLower.IndexOf("</head>"), pdfStyle)
                ElseIf htmlLower.Contains("<body") Then
                    html = html.Insert(htmlLower.IndexOf("<body"), pdfStyle)
                Else
                    html = pdfStyle & html
                End If
                ' PDF-spezifischer Stil: Setze breite der Tabellen auf 100%
                Dim pdfTableStyle As String = "<style>" & Environment.NewLine &
                    "@page { size: A4 portrait; margin: 10mm; }" & Environment.NewLine &
                    "body { width: 100%; margin: 0; padding: 0; }" & Environment.NewLine &
                    "table { width: 100% !important; max-width: 100% !important; table-layout: auto; word-wrap: break-word; border-collapse: collapse; margin-bottom: 10px; }" & Environment.NewLine &
                    "td, th { padding: 4px 6px; word-wrap: break-word; overflow-wrap: break-word; }" & Environment.NewLine &
                    "* { box-sizing: border-box; }" & Environment.NewLine &
                    "img { max-width: 100%; height: auto; }" & Environment.NewLine &
                    "</style>"
                ' Füge pdfTableStyle typisch direkt hinter dem bodyPercent-Style ein
                If html.ToLowerInvariant().Contains("</head>") Then
                    html = html.Replace("</head>", pdfTableStyle & pdfStyle & "</head>")
                ElseIf html.ToLowerInvariant().Contains("<body") Then
                    html = html.Insert(html.ToLowerInvariant().IndexOf("<body"), pdfTableStyle & pdfStyle)
                Else
                    html = pdfTableStyle & pdfStyle & html
                End If

                ' Embeds file:// images into data URIs so HtmlRenderer.GDI/PdfSharp can render them
                Dim htmlWithEmbeddedImages As String = EmbedLocalImagesAsDataUri(html)

                ' Direkt PDF generieren
                Dim pdfConfig As New TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerateConfig()
                pdfConfig.PageOrientation = PdfSharp.PageOrientation.Portrait
                pdfConfig.ManualPageSize = New PdfSharp.Drawing.XSize(595, 842)
                pdfConfig.MarginLeft = 15
                pdfConfig.MarginRight = 15
                pdfConfig.MarginTop = 15
                pdfConfig.MarginBottom = 15
                ' Also here: pass no CssData and no load handlers
                Dim pdfDoc As PdfSharp.Pdf.PdfDocument = TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerator.GeneratePdf(htmlWithEmbeddedImages, pdfConfig, Nothing, Nothing, Nothing)
                pdfDoc.Save(pdfPath)
                pdfDoc.Close()
                ' Success and failure both show toasts. The outer Catch covers errors in the path
                ' computation before the PDF step.
                ShowNotification(Strings.GetString("SavedPdfMsg") & pdfPath)
            Catch mex As MissingMethodException
                LogUtils.Log(Strings.GetString("PDFNotSupported") & ": " & mex.ToString())
                ShowNotification(Strings.GetString("PDFNotSupported"), 3000, True)
            Catch ex As Exception
                LogUtils.Log(Strings.GetString("ErrorSavingPDF") + ex.ToString())
                ShowNotification(Strings.GetString("ErrorSavingPDF") & ex.Message, 3000, True)
            End Try
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SavePdfDirect") & ex.ToString())
        End Try
    End Sub
    Private Sub SaveHtmlDirect()
        Try
            If String.IsNullOrEmpty(currentFilePath) Then
                System.Windows.MessageBox.Show(Strings.GetString("NoMessageOpen"))
                Return
            End If
            ' Same folder rule as SavePdfDirect, with the .html extension.
            Dim baseDir = If(Not String.IsNullOrEmpty(s_CURRENT_PATH) AndAlso Directory.Exists(s_CURRENT_PATH), s_CURRENT_PATH, Path.GetDirectoryName(currentFilePath))
            Dim htmlPath = Path.Combine(baseDir, Path.ChangeExtension(Path.GetFileName(currentFilePath), ".html"))
            Dim html = originalHtmlContent
            If Not String.IsNullOrEmpty(currentFilePath) AndAlso File.Exists(currentFilePath) Then
                Dim dynamicAllHtml = BuildFinalHtmlFromXml(currentFilePath, isDarkTheme)
                If Not String.IsNullOrEmpty(dynamicAllHtml) Then html = dynamicAllHtml
            End If
            ' Writes the rebuilt HTML, or the cache as fallback, and replaces an existing file of
            ' that name.
            File.WriteAllText(htmlPath, html)
            ShowNotification(Strings.GetString("SavedHtmlMsg") & htmlPath)
        Catch ex As Exception
            LogUtils.Log(Strings.GetString("ErrorSavingHtml") & ex.ToString())
            ' Failures here show a blocking message box, unlike the toast in SaveHtmlAs.
            System.Windows.MessageBox.Show(Strings.GetString("ErrorSavingHtml") & ex.Message)
        End Try
    End Sub
    ' Lightweight, non-blocking notification: shows a small window (bottom-right of MainWindow) and closes automatically
    ' iconName: optional file name in app resources (defaults to "ok.png" or "error.png")
    Private Sub ShowNotification(text As String, Optional durationMs As Integer = 1500, Optional isError As Boolean = False, Optional iconName As String = "")
        Try
            Dim notifyWin As Window = Nothing
            ' Default icon mapping when not provided
            Dim defaultOk As String = "ok.png"
            Dim defaultError As String = "error.png"
            ' Without an explicit icon, error toasts use error.png and all others ok.png.
            If String.IsNullOrEmpty(iconName) Then
                iconName = If(isError, defaultError, defaultOk)
            End If
            ' Create window on UI thread
            notifyWin = New Window() With {.Width = 420, .Height = 84, .WindowStyle = WindowStyle.None, .AllowsTransparency = True, .Background = Brushes.Transparent, .Topmost = True, .ShowInTaskbar = False}
            ' Darker background for error notifications for visibility
            Dim bg As Brush = If(isError, New SolidColorBrush(Color.FromArgb(230, 200, 40, 40)), If(isDarkTheme, New SolidColorBrush(Color.FromArgb(220, 34, 34, 34)), New SolidColorBrush(Color.FromArgb(230, 255, 255, 255))))
            ' Error toasts use a mostly opaque red (alpha 230 of 255); other toasts follow the
            ' theme. AllowsTransparency with a transparent window background lets only the rounded
            ' border show.
            Dim notifyBorder As New Border() With {.CornerRadius = New CornerRadius(6), .Padding = New Thickness(8), .Background = bg}
            Dim sp As New StackPanel() With {.Orientation = Orientation.Horizontal}
            ' Try to show a small icon from resources; fail silently if resource is missing
            Try
                If Not String.IsNullOrEmpty(iconName) Then
                    Dim img As New System.Windows.Controls.Image() With {.Width = 32, .Height = 32, .Margin = New Thickness(0, 0, 8, 0)}
                    Dim bmp As New BitmapImage()
                    bmp.BeginInit()
                    ' The icon comes from a pack URI. The OnLoad cache option reads it during
                    ' EndInit, so a missing resource throws here and the toast appears without an
                    ' icon.
                    bmp.UriSource = New Uri(String.Format("pack://application:,,,/{0}", iconName))
                    bmp.CacheOption = BitmapCacheOption.OnLoad
                    bmp.EndInit()
                    img.Source = bmp
                    sp.Children.Add(img)
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowNotification") & ex.ToString())
            End Try
            Dim tb As New TextBlock() With {.Text = text}
            ' Use higher-contrast text color for error toasts (white) so user recognizes it
            tb.Foreground = If(isError, Brushes.White, If(isDarkTheme, Brushes.White, Brushes.Black))
            tb.TextWrapping = TextWrapping.Wrap
            tb.VerticalAlignment = VerticalAlignment.Center
            sp.Children.Add(tb)
            notifyBorder.Child = sp
            notifyWin.Content = notifyBorder
            ' Position bottom-right of main window if available, otherwise near screen bottom-right
            Dim posLeft = Me.Left + Me.Width - notifyWin.Width - 20
            ' Places the toast 20 px from the right and 40 px from the bottom of the main window.
            ' For example, Left 100 and Width 800 give 100 + 800 − 420 − 20 = 460; Top 50 and
            ' Height 600 give 50 + 600 − 84 − 40 = 526. A NaN result from an unset size falls back
            ' to the work-area corner.
            Dim posTop = Me.Top + Me.Height - notifyWin.Height - 40
            If Double.IsNaN(posLeft) Then posLeft = SystemParameters.WorkArea.Width - notifyWin.Width - 20
            If Double.IsNaN(posTop) Then posTop = SystemParameters.WorkArea.Height - notifyWin.Height - 40
            notifyWin.Left = posLeft
            notifyWin.Top = posTop
            notifyWin.Show()
            ' Auto-close after duration using a Timer
            Dim t As New System.Timers.Timer(durationMs)
            ' System.Timers.Timer raises Elapsed on a thread-pool thread, so the close is
            ' marshalled to the toast's dispatcher. Stopping and disposing inside the handler
            ' makes it fire once.
            AddHandler t.Elapsed, Sub(s, e)
                                      t.Stop()
                                      t.Dispose()
                                      notifyWin.Dispatcher.Invoke(Sub() notifyWin.Close())
                                  End Sub
            ' Show does not block, so the caller continues while the toast is visible.
            t.Start()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowNotification") & ex.ToString())
        End Try
    End Sub
    Private Sub NavigateToSibling(direction As Integer)
        Try
            If String.IsNullOrEmpty(currentFilePath) Then Return
            Dim folder = Path.GetDirectoryName(currentFilePath)
            If String.IsNullOrEmpty(folder) Then Return
            ' Lists the folder's files with a .xml extension in any case, sorted with the default
            ' string comparer, e.g. a.xml, b.xml, c.xml. From b.xml, +1 opens c.xml; from c.xml,
            ' +1 returns without wrapping.
            Dim xmlFiles = Directory.GetFiles(folder).Where(Function(f) Path.GetExtension(f).ToLowerInvariant() = ".xml").OrderBy(Function(f) f).ToList()
            ' IndexOf needs an exact string match, so currentFilePath must have the same form as
            ' the paths that Directory.GetFiles returns. A relative path or different casing gives
            ' -1, and nothing happens.
            Dim idx As Integer = xmlFiles.IndexOf(currentFilePath)
            If idx < 0 Then Return
            Dim newIdx As Integer = idx + direction
            If newIdx < 0 OrElse newIdx >= xmlFiles.Count Then Return
            ' ProcessXML updates currentFilePath, so repeated calls keep walking through the
            ' folder.
            ProcessXML(xmlFiles(newIdx))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "NavigateToSibling") & ex.ToString())
        End Try
    End Sub
    ' --- Einstellungen merken (appcfg) ---
    Private Sub SaveWindowSettings()
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            ' Stores the current bounds. This runs on every resize and again on closing.
            appcfg.WindowLeft = Me.Left
            appcfg.WindowTop = Me.Top
            appcfg.WindowWidth = Me.Width
            appcfg.WindowHeight = Me.Height
            appcfg.Save()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveWindowSettings") & ex.ToString())
        End Try
    End Sub
    Private Sub LoadWindowSettings()
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            ' Zero or negative sizes keep the XAML size. Negative positions are not restored, so a
            ' window placed left of or above the primary screen's origin reopens at its default
            ' place.
            If appcfg.WindowWidth > 0 Then Me.Width = appcfg.WindowWidth
            If appcfg.WindowHeight > 0 Then Me.Height = appcfg.WindowHeight
            If appcfg.WindowLeft >= 0 Then Me.Left = appcfg.WindowLeft
            If appcfg.WindowTop >= 0 Then Me.Top = appcfg.WindowTop
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "LoadWindowSettings") & ex.ToString())
        End Try
    End Sub
    Private Sub SaveLastOpenFolder(folder As String)
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            appcfg.LastOpenFolder = folder
            appcfg.Save()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveLastOpenFolder") & ex.ToString())
        End Try
    End Sub
    Private Sub SaveLastSaveFolder(folder As String)
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            appcfg.LastSaveFolder = folder
            appcfg.Save()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveLastSaveFolder") & ex.ToString())
        End Try
    End Sub
    Private Function GetLastOpenFolder() As String
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            If appcfg IsNot Nothing AndAlso Not String.IsNullOrEmpty(appcfg.LastOpenFolder) Then
                Return appcfg.LastOpenFolder
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetLastOpenFolder") & ex.ToString())
        End Try
        Return String.Empty
    End Function
    Private Function GetLastSaveFolder() As String
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            If appcfg IsNot Nothing AndAlso Not String.IsNullOrEmpty(appcfg.LastSaveFolder) Then
                Return appcfg.LastSaveFolder
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetLastSaveFolder") & ex.ToString())
        End Try
        Return String.Empty
    End Function
    Private Sub LoadLastFolders()
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            ' Values are loaded through the settings provider, so just access them
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "LoadLastFolders") & ex.ToString())
        End Try
    End Sub
    Private Sub LoadAppSettings()
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            If appcfg IsNot Nothing Then
                ' Same bounds rules as LoadWindowSettings, applied during construction before the
                ' window is shown.
                If appcfg.WindowWidth > 0 Then Me.Width = appcfg.WindowWidth
                If appcfg.WindowHeight > 0 Then Me.Height = appcfg.WindowHeight
                If appcfg.WindowLeft >= 0 Then Me.Left = appcfg.WindowLeft
                If appcfg.WindowTop >= 0 Then Me.Top = appcfg.WindowTop
                If Not String.IsNullOrEmpty(appcfg.Theme) Then
                    ' Only the exact value "dark" turns the flag on. It must be set before the
                    ' last file is opened below, because ProcessXML colors the attachments box
                    ' from it.
                    isDarkTheme = (appcfg.Theme = "dark")
                End If
                ' Load last file path
                If Not _suppressLastFileLoad AndAlso Not String.IsNullOrEmpty(appcfg.LastFile) AndAlso File.Exists(appcfg.LastFile) Then
                    ' Skipped when command-line files were given, or when the stored file no
                    ' longer exists.
                    ProcessXML(appcfg.LastFile)
                End If
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "LoadAppSettings") & ex.ToString())
        End Try
    End Sub
    Private Sub SaveAppSettings()
        Try
            If appcfg Is Nothing Then appcfg = AppSettings.Default
            appcfg.WindowLeft = Me.Left
            appcfg.WindowTop = Me.Top
            appcfg.WindowWidth = Me.Width
            appcfg.WindowHeight = Me.Height
            appcfg.Theme = If(isDarkTheme, "dark", "light")
            ' LastFile keeps its previous value when no document is open, so the next start can
            ' still reopen it.
            If Not String.IsNullOrEmpty(currentFilePath) Then
                appcfg.LastFile = currentFilePath
            End If
            If Not String.IsNullOrEmpty(GetLastOpenFolder()) Then
                appcfg.LastOpenFolder = GetLastOpenFolder()
            End If
            If Not String.IsNullOrEmpty(GetLastSaveFolder()) Then
                appcfg.LastSaveFolder = GetLastSaveFolder()
            End If
            ' A single Save writes bounds, theme, last file and folders together.
            appcfg.Save()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveAppSettings") & ex.ToString())
        End Try
    End Sub
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        Try
            ' Bounds are saved first, then the full settings, each with its own Save call.
            SaveWindowSettings()
            SaveAppSettings()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MainWindow_Closing") & ex.ToString())
        End Try
    End Sub
    ' --- Ressourcen- und Temp-Dateibereinigung beim Schließen ---
    Private Sub MainWindow_Closed(sender As Object, e As EventArgs)
        ' Lösche alle angelegten Temp-Dateien und Caches, die der aktuelle Case angelegt hat
        For Each f In createdTempFiles
            ' Runs after the window is gone. Only the drag temp folder is removed here; the image
            ' temp folder is deleted in ReloadCurrentFile.
            TempUtils.SafeDeleteFile(f)
        Next
        createdTempFiles.Clear()
        ' Drag-Temp-Ordner bereinigen
        TempUtils.SafeDeleteDirectory(TempUtils.dragTempDir)
    End Sub
    Private Sub MenuButton_Click(sender As Object, e As RoutedEventArgs)
        ' Erzeuge ein Kontextmenü mit Zone: Import, Export, About
        Dim menu As New System.Windows.Controls.ContextMenu()
        ' Labels aus Strings holen
        Dim labelAbout = Strings.GetString("MenuInfo")
        Dim labelTutorial = Strings.GetString("MenuTutorial")
        Dim labelOpen = Strings.GetString("MenuOpen")
        Dim labelSaveHtml = Strings.GetString("MenuSaveHtml")
        Dim labelSavePdf = Strings.GetString("MenuSavePdf")
        Dim labelExit = Strings.GetString("MenuExit")
        ' Import-Group
        Dim miOpen As New MenuItem With {.Header = labelOpen}
        ' AddressOf OpenButton_Click fits because Click uses the same RoutedEventHandler
        ' signature.
        AddHandler miOpen.Click, AddressOf OpenButton_Click
        miOpen.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/open.png")),
            .Width = 16, .Height = 16
        }
        ' Export-Group
        Dim miSaveHtml As New MenuItem With {.Header = labelSaveHtml}
        AddHandler miSaveHtml.Click, Sub(s, ea)
                                         SaveHtmlAs()
                                     End Sub
        miSaveHtml.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/afile.png")),
            .Width = 16, .Height = 16
        }
        Dim miSavePdf As New MenuItem With {.Header = labelSavePdf}
        AddHandler miSavePdf.Click, Sub(s, ea)
                                        ' Show dialog to choose target folder and filename for PDF
                                        SavePdfAs()
                                    End Sub
        miSavePdf.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/apdf.png")),
            .Width = 16, .Height = 16
        }
        ' About-Group
        Dim miOpenLog As New MenuItem With {.Header = Strings.GetString("MenuOpenLog")}
        miOpenLog.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/afile.png")),
            .Width = 16, .Height = 16
        }
        ' Opens the log with the shell's default program for its file type. Nothing happens while
        ' the log file does not exist.
        AddHandler miOpenLog.Click, Sub(s, ea)
                                        Try
                                            If File.Exists(LogUtils.LogFilePath) Then
                                                Process.Start(New ProcessStartInfo(LogUtils.LogFilePath) With {.UseShellExecute = True})
                                            End If
                                        Catch ex As Exception
                                            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MenuButton_Click") & ex.ToString())
                                        End Try
                                    End Sub
        ' Update-Button als MenuItem
        Dim miUpdate As New MenuItem With {.Header = Strings.GetString("MenuCheckUpdate")}
        Try
            ' If the update icon cannot be created, the generic app icon is used instead.
            Dim iconUri As New Uri("pack://application:,,,/checkup.png")
            Dim bmp As New BitmapImage(iconUri)
            miUpdate.Icon = New Image With {.Source = bmp, .Width = 16, .Height = 16}
        Catch
            miUpdate.Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/icon.png")), .Width = 16, .Height = 16}
        End Try
        ' An Async Sub handler: the click returns at the first Await, and exceptions inside it are
        ' not caught here.
        AddHandler miUpdate.Click, Async Sub(s, ea)
                                       Await UpdateCheck.CheckForUpdatesAsync(True)
                                   End Sub
        Dim miAbout As New MenuItem With {.Header = labelAbout}
        miAbout.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/icon.png")),
            .Width = 16, .Height = 16
        }
        AddHandler miAbout.Click, AddressOf InfoButton_Click
        ' Tutorial-Toggle
        Dim miTutorial As New MenuItem With {.Header = labelTutorial}
        miTutorial.Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/icon.png")), .Width = 16, .Height = 16}
        AddHandler miTutorial.Click, Sub(s, ea)
                                         ShowTutorial(True)
                                     End Sub
        ' MenuItem "Reload Current Document"
        Dim miReload As New MenuItem With {.Header = Strings.GetString("MenuReload")}
        AddHandler miReload.Click, Sub(s, ea) ReloadCurrentFile()
        miReload.Icon = New Image With {
            .Source = New BitmapImage(New Uri("pack://application:,,,/reload.png")),
            .Width = 16, .Height = 16
        }
        Dim miExit As New MenuItem With {.Header = labelExit}
        ' Close goes through MainWindow_Closing, so settings are saved as on any other close.
        AddHandler miExit.Click, Sub(s, ea) Me.Close()
        ' Batch MenuItem (Startet BatchWindow)
        Dim miBatch As New MenuItem With {.Header = Strings.GetString("MenuBatch")}
        miBatch.Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/batch.png")), .Width = 16, .Height = 16}
        AddHandler miBatch.Click, Sub(s, ea)
                                      ' Speichere aktuell ausgewähltes XSL-Sheet, damit BatchWindow es übernehmen kann
                                      Try
                                          AppSettings.Default.SelectedXslSheet = GetSelectedXsl()
                                          AppSettings.Default.Save()
                                      Catch ex As Exception
                                          LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "MenuButton_Click") & ex.ToString())
                                      End Try
                                      ' Batch-Fenster mit MainWindow als Owner öffnen
                                      Dim batchWin As New BatchWindow() With {.Owner = Me}
                                      ' Show opens the batch window modeless, unlike the
                                      ' ShowDialog in BatchButton_Click, so the main window stays
                                      ' usable meanwhile.
                                      batchWin.Show()
                                  End Sub
        ' Menüeinträge hinzufügen
        menu.Items.Add(miOpen)
        menu.Items.Add(miSaveHtml)
        menu.Items.Add(miSavePdf)
        ' Insert "Reload" right after PDF export button (before Open Log)
        menu.Items.Add(miReload)
        menu.Items.Add(miBatch)
        menu.Items.Add(miOpenLog)
        menu.Items.Add(miUpdate)
        menu.Items.Add(miTutorial)
        menu.Items.Add(miAbout)
        menu.Items.Add(miExit)

        ' Apply theme colors to menu items/items aligned to app theme
        ApplyContextMenuTheme(menu)

        ' Anchors at the sender when it is a UIElement; from OpenMenu_Executed that is MenuButton.
        ' Bottom placement opens the menu below it.
        menu.PlacementTarget = TryCast(sender, System.Windows.UIElement)
        menu.Placement = System.Windows.Controls.Primitives.PlacementMode.Bottom
        menu.IsOpen = True
    End Sub
    Private Sub InfoButton_Click(sender As Object, e As RoutedEventArgs)
        ' Collects the localized title, info and hotkey lines into one text shown in a read-only
        ' monospaced box. ShowDialog blocks until the box is closed.
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine(Strings.GetString("AppTitle"))
        sb.AppendLine(Strings.GetString("HeaderInfo"))
        sb.AppendLine()
        sb.AppendLine(Strings.GetString("HotkeysTitle"))
        sb.AppendLine(Strings.GetString("HotkeyOpen"))
        sb.AppendLine(Strings.GetString("HotkeySave"))
        sb.AppendLine(Strings.GetString("HotkeyPrev"))
        sb.AppendLine(Strings.GetString("HotkeyNext"))
        sb.AppendLine(Strings.GetString("HotkeyZoomIn"))
        sb.AppendLine(Strings.GetString("HotkeyZoomOut"))
        sb.AppendLine(Strings.GetString("HotkeyReload"))
        sb.AppendLine(Strings.GetString("HotkeyHelp"))
        sb.AppendLine(Strings.GetString("HotkeySavePdfDirect"))
        sb.AppendLine(Strings.GetString("HotkeySaveHtmlDirect"))
        sb.AppendLine(Strings.GetString("HotkeyResetZoom"))
        sb.AppendLine(Strings.GetString("HotkeyToggleTheme"))
        sb.AppendLine(Strings.GetString("HotkeyBatch"))
        sb.AppendLine(Strings.GetString("HotkeyMenu"))
        sb.AppendLine()
        sb.AppendLine(Strings.GetString("HotkeyXslPrev"))
        sb.AppendLine(Strings.GetString("HotkeyXslNext"))
        Dim aboutW As New Window() With {.Title = Strings.GetString("MenuInfo"), .Width = 420, .Height = 300}
        Dim txt As New TextBox() With {.Text = sb.ToString(), .IsReadOnly = True, .FontFamily = New FontFamily("Consolas"), .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        aboutW.Content = txt
        aboutW.ShowDialog()
    End Sub
    ' Ersetzt alle file:// Image-Links im HTML durch eingebettete BASE64 data-URIs
    Private Function EmbedLocalImagesAsDataUri(html As String) As String
        Try
            Dim htmlOut = html
            ' Find all file:// image URLs
            Dim rx As New System.Text.RegularExpressions.Regex("file:///[^""]+\.(png|jpg|jpeg|gif|bmp|webp)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim imgMatch As System.Text.RegularExpressions.Match = rx.Match(htmlOut)
            While imgMatch.Success
                Try
                    Dim fileUrl As String = imgMatch.Value
                    Dim fileUri As New Uri(fileUrl)
                    Dim localPath As String = fileUri.LocalPath
                    ' A missing file keeps its file URL. Errors for one image are logged and the
                    ' loop goes on.
                    If System.IO.File.Exists(localPath) Then
                        Dim imgBytes = System.IO.File.ReadAllBytes(localPath)
                        ' The MIME type comes from the extension: jpg becomes image/jpeg, and
                        ' other extensions are used as they are, e.g. .PNG gives image/png.
                        Dim fileExt = System.IO.Path.GetExtension(localPath).TrimStart("."c).ToLowerInvariant
                        Dim mime = "image/" & If(fileExt = "jpg", "jpeg", fileExt)
                        Dim dataUri = "data:" & mime & ";base64," & Convert.ToBase64String(imgBytes)
                        ' Replace swaps every occurrence of this URL at once; a later match of the
                        ' same URL reads the file again but finds nothing left to replace.
                        htmlOut = htmlOut.Replace(fileUrl, dataUri)
                    End If
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
                End Try
                imgMatch = imgMatch.NextMatch()
            End While
            Return htmlOut
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
            Return html
        End Try
    End Function
    ' --- Zeigt einen Popup mit dem Speicherort des Log-Files ---
    Private Sub ShowLogPopup(logPath As String)
        Try
            ' Modal window that shows the log path in a read-only, wrapping text box.
            Dim w As New Window() With {.Title = Strings.GetString("MenuOpenLog"), .Width = 600, .Height = 200}
            Dim tb As New TextBox() With {.Text = Strings.GetString("LogShowLogMsg") & Environment.NewLine & logPath, .IsReadOnly = True, .TextWrapping = TextWrapping.Wrap}
            w.Content = tb
            w.ShowDialog()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowLogPopup") & ex.ToString())
        End Try
    End Sub

    ' ShowTutorial: Zeigt das Tutorial-Fenster als Dialog; bricht bei Fehler still ab
    Private Sub ShowTutorial(Optional forceShow As Boolean = False)
        Try
            ' Owner Me keeps the tutorial above the main window. Errors while creating or showing
            ' it are only logged.
            Dim tw As New TutorialWindow() With {.Owner = Me}
            ' Modality als Dialog anzeigen
            tw.ShowDialog()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowTutorial") & ex.ToString())
        End Try
    End Sub
    Private Sub OpenSingleFile(xmlFilePath As String)
        Try
            ' Folder and name are set first for later dialogs, then the folder is stored as the
            ' last open folder, then the file is processed. Used for a single command-line file
            ' and for single drops.
            s_CURRENT_PATH = Path.GetDirectoryName(xmlFilePath)
            s_CURRENT_FILE = Path.GetFileName(xmlFilePath)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OpenSingleFile") & ex.ToString())
        End Try
        ' Track last open folder
        SaveLastOpenFolder(Path.GetDirectoryName(xmlFilePath))
        ProcessXML(xmlFilePath)
    End Sub
    ' Open Batch and optionally process the supplied file(s)
    Private Sub OpenBatchWithFiles(files As List(Of String), Optional exitAfterBatch As Boolean = False)
        ' hidSelf records whether Hide ran, so Finally only restores the window or shuts down when
        ' it was actually hidden. If creating the batch window fails, the main window stays
        ' visible.
        Dim hidSelf As Boolean = False
        Try
            Dim batchWin As New BatchWindow() With {.Owner = Me}
            ' Inform the Batch window about files to auto-start
            batchWin.SetFilesForAutoStart(files)
            ' Hide MainWindow to avoid interaction while batch runs
            Me.Hide()
            hidSelf = True
            ' Show as modal dialog (blocks until finished) - when owned, it's modal to MainWindow
            batchWin.ShowDialog()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OpenBatchWithFiles") & ex.ToString())
        Finally
            If hidSelf Then
                ' exitAfterBatch True (command-line start) ends the application after the batch
                ' window closes; False (drag and drop) shows the main window again.
                If exitAfterBatch Then
                    Try
                        System.Windows.Application.Current?.Shutdown()
                    Catch ex As Exception
                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "OpenBatchWithFiles") & ex.ToString())
                    End Try
                Else
                    Me.Show()
                End If
            End If
        End Try
    End Sub
    ' Nach dem Laden: ausstehenden Batch starten, Tutorial zeigen und nach Updates suchen
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Count > 1 matches the constructor, which stores only lists of two or more files.
        If _pendingBatchFiles IsNot Nothing AndAlso _pendingBatchFiles.Count > 1 Then
            Dim files = _pendingBatchFiles
            ' Cleared before scheduling, so a second Loaded event cannot start the batch twice.
            _pendingBatchFiles = Nothing
            ' BeginInvoke queues the batch until after Loaded returns, so the window is fully
            ' shown before OpenBatchWithFiles hides it. exitAfterBatch True ends the app
            ' afterwards.
            Dispatcher.BeginInvoke(New Action(Sub() OpenBatchWithFiles(files, True)))
        End If
        ' The tutorial shows on each start until the DontShowTutorial setting is true.
        If Not AppSettings.Default.DontShowTutorial Then
            ShowTutorial(False)
        End If
        ' The update check runs last and is awaited without blocking the UI thread. It passes
        ' False, while the menu's update entry passes True.
        Await UpdateCheck.CheckForUpdatesAsync(False)
    End Sub
End Class
