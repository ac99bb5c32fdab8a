' Lets the user gather XML files into a list and turn each one, through a chosen XSL sheet, into
' an HTML or PDF file written next to the source. Files arrive from the open dialog, from drag and
' drop, or from a list handed over by SetFilesForAutoStart before the window loads.
' ExportBatchButton_Click then runs ProcessBatchItem for each item on a worker thread, one at a
' time, and stores the output path or the error on the item for its status icon. The format, XSL
' sheet, theme and window geometry are read from AppSettings at construction and written back on
' selection changes, theme toggles and closing. The isDarkTheme field is shared by the window
' colours, the menus, the notifications and the attachment box in the exported HTML.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class BatchWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Current theme flag. Besides the window colours, it decides the context menu colours, the
    ''' notification colours and whether the attachments box written into exported HTML is dark or
    ''' light.
    ''' </summary>
    Private isDarkTheme As Boolean = False
    ''' <summary>
    ''' Backing list of the ListView. Because it is observable, every Add, Remove or Clear shows up
    ''' in the list at once with no manual refresh.
    ''' </summary>
    Private batchFiles As New ObservableCollection(Of BatchFileItem)
    ''' <summary>
    ''' Set by the Stop button and reset at the start of every export. The export loop checks it
    ''' only before it starts an item, so the item in progress still finishes.
    ''' </summary>
    Private _stopRequested As Boolean = False
    ''' <summary>
    ''' Shared status bitmaps, loaded once and frozen, so every finished item can point at the same
    ''' instance.
    ''' </summary>
    Private _imgOk As System.Windows.Media.Imaging.BitmapImage
    Private _imgError As System.Windows.Media.Imaging.BitmapImage
    ''' <summary>
    ''' Files handed over before the window is shown. Window_Loaded consumes them once and then sets
    ''' this to Nothing, so a second Loaded event does not queue them again.
    ''' </summary>
    Private _autoStartFiles As List(Of String) = Nothing
    ''' <summary>
    ''' True only when a non-empty list was handed over. It makes the window close itself after the
    ''' export finishes.
    ''' </summary>
    Private _autoStartMode As Boolean = False

    Public Sub New()
        InitializeComponent()
        ' Ikona okna dialogu batch
        Try
            ' The icon is read from an embedded resource. When the stream is missing, the window
            ' keeps its default icon.
            Dim s As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("fxmlviewer.icon.ico")
            If s IsNot Nothing Then
                Me.Icon = System.Windows.Media.Imaging.BitmapFrame.Create(s)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
        End Try

        ' Załadowanie tekstów lokalizacyjnych (np. nazwy kolumn, przycisków)
        Strings.Init()

        ' Powiązanie listy plików z kontrolką wsadową
        BatchListView.ItemsSource = batchFiles

        ' Zastosowanie zlokalizowanych napisów i ustawień motywu
        InitializeStrings()
        ' The theme is applied after the strings, so both the labels and their colours are set
        ' before the window is shown.
        LoadTheme()

        ' Preload status images for use in async updates
        Try
            _imgOk = LoadPackImage("ok.png")
            _imgError = LoadPackImage("error.png")
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
        End Try

        ' Initialize export options from settings
        Try
            Try
                ' The stored Boolean maps straight onto the toggle, where checked means HTML. The
                ' label is refreshed right away so it matches the restored state.
                FormatToggle.IsChecked = AppSettings.Default.BatchExportHtml
                UpdateFormatLabel()
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
            End Try

            ' Falls back to the first sheet when no sheet has been saved yet. This relies on
            ' XmlLogic.XslSheets holding at least one entry.
            Dim xslToSelect As String = AppSettings.Default.SelectedXslSheet
            If String.IsNullOrEmpty(xslToSelect) Then
                xslToSelect = XmlLogic.XslSheets(0)
            End If

            ' Set up XSL combo box for batch processing (independent from main window)
            Try
                ' The combo is looked up by name, so the rest of the setup still runs if the
                ' element is not found.
                Dim xslCombo As ComboBox = TryCast(MyBase.FindName("XslComboBox"), ComboBox)
                If xslCombo IsNot Nothing Then
                    xslCombo.Items.Clear()
                    For Each p As String In XmlLogic.XslSheets
                        ' Only the file name without extension is shown, so combo index i matches
                        ' XslSheets(i). Every other method relies on this index match to map a
                        ' selection back to a full path.
                        xslCombo.Items.Add(System.IO.Path.GetFileNameWithoutExtension(p))
                    Next
                    ' Handle selection persistently in this window
                    AddHandler xslCombo.SelectionChanged, AddressOf XslComboBox_SelectionChanged
                    ' A saved path that is no longer in the list gives -1 and falls back to index
                    ' 0. For example, a removed sheet makes the combo show the first sheet, and
                    ' that sheet then becomes the saved one.
                    Dim idx As Integer = Array.IndexOf(XmlLogic.XslSheets, xslToSelect)
                    If idx < 0 Then idx = 0
                    xslCombo.SelectedIndex = idx
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
            End Try
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
        End Try

        ' Przywróć ostatnie położenie, rozmiar i stan maksymalizacji
        Try
            ' Zero or negative sizes and negative positions count as not saved and keep the
            ' defaults from the markup. A window last placed at a negative coordinate, such as a
            ' monitor left of the primary one, is therefore not restored there.
            If AppSettings.Default.BatchWindowWidth > 0 Then Me.Width = AppSettings.Default.BatchWindowWidth
            If AppSettings.Default.BatchWindowHeight > 0 Then Me.Height = AppSettings.Default.BatchWindowHeight
            If AppSettings.Default.BatchWindowLeft >= 0 Then Me.Left = AppSettings.Default.BatchWindowLeft
            If AppSettings.Default.BatchWindowTop >= 0 Then Me.Top = AppSettings.Default.BatchWindowTop
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow") & ex.ToString())
        End Try

        ' Loaded runs the column sizing and any auto-start export only once the layout has real
        ' sizes. Closing persists the options.
        AddHandler Me.Loaded, AddressOf Window_Loaded
        AddHandler Me.Closing, AddressOf BatchWindow_Closing
    End Sub

    ''' <summary>
    ''' Builds a bitmap from a resource at the application root. OnLoad decodes the pixels during
    ''' EndInit, and Freeze makes the image read-only and usable from any thread.
    ''' </summary>
    Private Shared Function LoadPackImage(ByVal name As String) As System.Windows.Media.Imaging.BitmapImage
        Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
        bmp.BeginInit()
        bmp.UriSource = New Uri("pack://application:,,,/" & name)
        bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
        bmp.EndInit()
        bmp.Freeze()
        Return bmp
    End Function

    ''' <summary>
    ''' Pushes localized texts into the header, labels, column headers and buttons. On failure the
    ''' error is logged and the remaining texts keep their markup values.
    ''' </summary>
    Private Sub InitializeStrings()
        Try
            ' Nagłówki i etykiety
            Me.TitleTextBlock.Text = Strings.GetString("BatchWindowTitle")
            Me.ExportToLabel.Text = Strings.GetString("BatchExportTo")
            Me.XslLabel.Text = Strings.GetString("XslSheetLabel")
            Me.ColFileName.Header = Strings.GetString("BatchColFileName")
            Me.ColStatus.Header = Strings.GetString("BatchColStatus")
            Me.StopButtonText.Text = Strings.GetString("BatchBtnStop")

            ' Przyciski w dolnym pasku
            SetButtonText(AddButton, "BatchBtnAdd")
            SetButtonText(RemoveButton, "BatchBtnRemove")
            SetButtonText(ClearButton, "BatchBtnClear")
            SetButtonText(ExportBatchButton, "BatchBtnExport")

            ' Etykieta formatu
            UpdateFormatLabel()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "InitializeStrings") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Persists the sheet as soon as it changes, so ProcessBatchItem, which reads AppSettings
    ''' rather than the combo, picks it up. Indices outside XslSheets are ignored, including -1 when
    ''' nothing is selected.
    ''' </summary>
    Private Sub XslComboBox_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Try
            Dim combo As ComboBox = TryCast(sender, ComboBox)
            If combo Is Nothing Then Return
            Dim idx As Integer = combo.SelectedIndex
            If idx >= 0 AndAlso idx < XmlLogic.XslSheets.Length Then
                AppSettings.Default.SelectedXslSheet = XmlLogic.XslSheets(idx)
                AppSettings.Default.Save()
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "XslComboBox_SelectionChanged") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Buttons carry a StackPanel holding an icon and a text. Only the first TextBlock found in
    ''' that panel is changed, and buttons with any other content are left untouched.
    ''' </summary>
    Private Sub SetButtonText(ByVal btn As Button, ByVal key As String)
        Try
            If btn Is Nothing Then Return
            Dim sp As StackPanel = TryCast(btn.Content, StackPanel)
            If sp IsNot Nothing Then
                For Each child In sp.Children
                    Dim tb As TextBlock = TryCast(child, TextBlock)
                    If tb IsNot Nothing Then
                        tb.Text = Strings.GetString(key)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SetButtonText") & ex.ToString())
        End Try
    End Sub

    Private Sub LoadTheme()
        Try
            Dim themeName As String = AppSettings.Default.Theme
            ' Any value other than the exact lowercase "dark", including empty or Nothing, selects
            ' the light theme.
            isDarkTheme = (themeName = "dark")
            If isDarkTheme Then
                ApplyDarkTheme()
            Else
                ApplyLightTheme()
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "LoadTheme") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set here too, so it stays consistent when this method is called directly, as the
    ''' Ctrl+T shortcut does.
    ''' </summary>
    Private Sub ApplyDarkTheme()
        isDarkTheme = True
        Me.Background = New SolidColorBrush(Color.FromRgb(34, 34, 34))
        Try
            TopBar.Background = New SolidColorBrush(Color.FromRgb(20, 20, 20))
            OptionsBar.Background = New SolidColorBrush(Color.FromRgb(20, 20, 20))
            BottomBar.Background = New SolidColorBrush(Color.FromRgb(20, 20, 20))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyDarkTheme") & ex.ToString())
        End Try
        Try
            TitleTextBlock.Foreground = Brushes.White
            ExportToLabel.Foreground = Brushes.White
            FormatLabel.Foreground = Brushes.White
            AddButton.Foreground = Brushes.White
            RemoveButton.Foreground = Brushes.White
            ClearButton.Foreground = Brushes.White
            ExportBatchButton.Foreground = Brushes.White
            BatchListView.Foreground = Brushes.White
            BatchListView.Background = New SolidColorBrush(Color.FromRgb(30, 30, 30))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyDarkTheme") & ex.ToString())
        End Try
    End Sub

    Private Sub ApplyLightTheme()
        isDarkTheme = False
        ' The light window background follows the system window brush, while the bars and the list
        ' use fixed colours.
        Me.Background = SystemColors.WindowBrush
        Try
            TopBar.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
            OptionsBar.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
            BottomBar.Background = New SolidColorBrush(Color.FromRgb(240, 240, 240))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyLightTheme") & ex.ToString())
        End Try
        Try
            TitleTextBlock.Foreground = Brushes.Black
            ExportToLabel.Foreground = Brushes.Black
            FormatLabel.Foreground = Brushes.Black
            AddButton.Foreground = Brushes.Black
            RemoveButton.Foreground = Brushes.Black
            ClearButton.Foreground = Brushes.Black
            ExportBatchButton.Foreground = Brushes.Black
            BatchListView.Foreground = Brushes.Black
            BatchListView.Background = Brushes.White
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyLightTheme") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Colours are copied onto each MenuItem by hand because the menu opens in its own popup. Other
    ''' entries, such as the Separator, keep their default look.
    ''' </summary>
    Private Sub ApplyContextMenuTheme(ByVal cm As ContextMenu)
        If cm IsNot Nothing Then
            Try
                If isDarkTheme Then
                    cm.Background = New SolidColorBrush(Color.FromRgb(34, 34, 34))
                    cm.Foreground = Brushes.White
                Else
                    cm.Background = Brushes.White
                    cm.Foreground = Brushes.Black
                End If
                ' Ensure menu subitems and submenus inherit theme colors explicitly
                For Each obj As Object In cm.Items
                    Dim mi As MenuItem = TryCast(obj, MenuItem)
                    If mi IsNot Nothing Then
                        mi.Foreground = cm.Foreground
                        mi.Background = cm.Background
                        mi.BorderBrush = cm.Background
                    End If
                Next
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ApplyContextMenuTheme") & ex.ToString())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Columns are sized here because ActualWidth is still zero before layout.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        AdjustColumns()

        ' Auto start processing if launched from context menu
        If _autoStartFiles IsNot Nothing AndAlso _autoStartFiles.Count > 0 Then
            For Each p In _autoStartFiles
                ' Auto-start paths go through the same duplicate check as other adds. Unlike drag
                ' and drop, they are not filtered by extension or existence, so a bad file shows
                ' up as an error item after the export.
                AddFileToBatch(p)
            Next
            _autoStartFiles = Nothing
            ' The click handler is called directly with Nothing arguments, which it never reads.
            ExportBatchButton_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub Window_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        AdjustColumns()
    End Sub

    ''' <summary>
    ''' Splits the list width: 30 px is kept for the scrollbar, 40 px goes to the icon column, and
    ''' the rest is split 82/18 between name and status. With an ActualWidth of 530: available is
    ''' 500, remaining is 460, name gets 377.2 and status gets 82.8. Before layout, or below 30 px,
    ''' nothing changes. The GridView must have at least three columns.
    ''' </summary>
    Private Sub AdjustColumns()
        Try
            If BatchGridView Is Nothing Then Return
            Dim w As Double = BatchListView.ActualWidth
            ' Leave small margin for vertical scrollbar and padding
            Dim available As Double = w - 30
            If available <= 0 Then Return
            ' Fixed width for the first (icon) column
            BatchGridView.Columns(0).Width = 40
            Dim remaining As Double = available - 40
            BatchGridView.Columns(1).Width = remaining * 0.82
            BatchGridView.Columns(2).Width = remaining * 0.18
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "AdjustColumns") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' A new menu is built on every open, so texts, theme and the export item's enabled state are
    ''' always current. The export item mirrors the button and is therefore greyed out while an
    ''' export runs.
    ''' </summary>
    Private Sub MenuButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim cm As New ContextMenu()

        Dim addItem As New MenuItem With {.Header = Strings.GetString("BatchMenuAdd")}
        With addItem
            .Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/plus.png")), .Width = 16, .Height = 16}
        End With
        AddHandler addItem.Click, AddressOf AddButton_Click

        Dim removeItem As New MenuItem With {.Header = Strings.GetString("BatchMenuRemove")}
        With removeItem
            .Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/minus.png")), .Width = 16, .Height = 16}
        End With
        AddHandler removeItem.Click, AddressOf RemoveButton_Click

        Dim clearItem As New MenuItem With {.Header = Strings.GetString("BatchMenuClear")}
        With clearItem
            .Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/clear.png")), .Width = 16, .Height = 16}
        End With
        AddHandler clearItem.Click, AddressOf ClearButton_Click

        Dim exportItem As New MenuItem With {.Header = Strings.GetString("BatchMenuExport")}
        With exportItem
            .Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/export.png")), .Width = 16, .Height = 16}
            .IsEnabled = ExportBatchButton.IsEnabled
        End With
        AddHandler exportItem.Click, AddressOf ExportBatchButton_Click

        Dim infoItem As New MenuItem With {.Header = Strings.GetString("BatchMenuInfo")}
        With infoItem
            .Icon = New Image With {.Source = New BitmapImage(New Uri("pack://application:,,,/icon.png")), .Width = 16, .Height = 16}
        End With
        ' The lambda drops the click arguments, since ShowBatchInfoWindow takes none.
        AddHandler infoItem.Click, Sub() ShowBatchInfoWindow()

        Dim closeItem As New MenuItem With {.Header = Strings.GetString("BatchMenuClose")}
        AddHandler closeItem.Click, Sub(s, ea) Me.Close()

        ' Dodanie pozycji do menu kontekstowego
        cm.Items.Add(addItem)
        cm.Items.Add(removeItem)
        cm.Items.Add(clearItem)
        cm.Items.Add(exportItem)
        cm.Items.Add(New Separator())
        cm.Items.Add(infoItem)
        cm.Items.Add(closeItem)
        ApplyContextMenuTheme(cm)
        ' When the keyboard handler calls this, it passes the menu button as sender, so the menu
        ' drops down beneath that button.
        cm.PlacementTarget = TryCast(sender, UIElement)
        cm.Placement = Controls.Primitives.PlacementMode.Bottom
        cm.IsOpen = True
    End Sub

    Private Sub InfoButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ShowBatchInfoWindow()
    End Sub

    ''' <summary>
    ''' Builds a read-only help text from localized lines and shows it in a modal child window.
    ''' ShowDialog blocks until the window is closed.
    ''' </summary>
    Private Sub ShowBatchInfoWindow()
        Try
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine(Strings.GetString("BatchWindowTitle"))
            sb.AppendLine(Strings.GetString("HeaderInfo"))
            sb.AppendLine()
            sb.AppendLine(Strings.GetString("BatchHotkeysTitle"))
            sb.AppendLine(Strings.GetString("BatchHotkeyAdd"))
            sb.AppendLine(Strings.GetString("BatchHotkeyRemove"))
            sb.AppendLine(Strings.GetString("BatchHotkeyClear"))
            sb.AppendLine(Strings.GetString("BatchHotkeyExport"))
            sb.AppendLine(Strings.GetString("BatchHotkeyTheme"))
            sb.AppendLine(Strings.GetString("BatchHotkeyMenu"))
            sb.AppendLine(Strings.GetString("BatchHotkeyInfo"))
            sb.AppendLine()
            sb.AppendLine(Strings.GetString("HotkeyXslPrev"))
            sb.AppendLine(Strings.GetString("HotkeyXslNext"))

            Dim infoWin As New Window()
            infoWin.Title = Strings.GetString("BatchMenuInfo")
            infoWin.Owner = Me
            infoWin.Width = 420
            infoWin.Height = 250
            infoWin.WindowStartupLocation = WindowStartupLocation.CenterOwner
            infoWin.ResizeMode = ResizeMode.NoResize
            infoWin.ShowInTaskbar = False

            Dim tb As New TextBox With {
                .Text = sb.ToString(),
                .FontFamily = New System.Windows.Media.FontFamily("Consolas"),
                .IsReadOnly = True,
                .TextWrapping = TextWrapping.Wrap,
                .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
            }
            infoWin.Content = tb

            infoWin.ShowDialog()
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowBatchInfoWindow") & ex.ToString())
        End Try
    End Sub

    Private Sub BatchListView_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Only file drops get the copy cursor; any other drag data is refused.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
        e.Handled = True
    End Sub

    Private Sub BatchListView_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Only existing files with an .xml extension, compared case-insensitively, are added.
        ' Dropped folders and other files are skipped without a message.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            Dim paths As String() = CType(e.Data.GetData(DataFormats.FileDrop), String())
            For Each path In paths
                If System.IO.File.Exists(path) AndAlso System.IO.Path.GetExtension(path).ToLowerInvariant() = ".xml" Then
                    AddFileToBatch(path)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Paths are compared without regard to case, so the same file dropped twice, or given once in
    ''' upper and once in lower case, is listed once. The check is a linear scan over the whole
    ''' list.
    ''' </summary>
    Private Sub AddFileToBatch(ByVal fullPath As String)
        For Each existing In batchFiles
            If String.Equals(existing.FullPath, fullPath, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If
        Next
        Dim item As New BatchFileItem() With {
            .FileName = System.IO.Path.GetFileName(fullPath),
            .FullPath = fullPath
        }
        ' Initial icon source (loading)
        Try
            ' Placeholder icon until an export sets StatusImage. If it fails to load, the item is
            ' still added, just without an icon.
            item.IconSource = New BitmapImage(New Uri("pack://application:,,,/afile.png"))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "AddFileToBatch") & ex.ToString())
        End Try
        batchFiles.Add(item)
    End Sub

    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dlg As New Microsoft.Win32.OpenFileDialog
        dlg.Filter = Strings.GetString("FilterXmlOnly")
        dlg.Multiselect = True
        ' ShowDialog returns Nothing or False on cancel, and GetValueOrDefault turns both into
        ' False.
        Dim result? As Boolean = dlg.ShowDialog()
        If result.GetValueOrDefault() Then
            For Each f In dlg.FileNames
                AddFileToBatch(f)
            Next
        End If
    End Sub

    Private Sub RemoveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The selected items are copied first, because removing from batchFiles shrinks
        ' SelectedItems and would break an enumeration over it.
        Dim toRemove As New List(Of BatchFileItem)
        For Each obj In BatchListView.SelectedItems
            Dim item As BatchFileItem = TryCast(obj, BatchFileItem)
            If item IsNot Nothing Then toRemove.Add(item)
        Next
        For Each item In toRemove
            batchFiles.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Runs the whole batch from the UI thread. Each item goes to Task.Run in turn and is awaited,
    ''' so files are processed one after another, and every update after the Await happens back on
    ''' the UI thread. An exception from an item is caught and recorded on that item, so one bad
    ''' file does not stop the rest.
    ''' </summary>
    Private Async Sub ExportBatchButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' A snapshot, so the loop works on a fixed list even if the collection changes.
        Dim items As List(Of BatchFileItem) = batchFiles.ToList()
        If items.Count = 0 Then
            ShowBatchNotification(Strings.GetString("BatchErrNoFiles"), True)
            Return
        End If

        ' A checked toggle means HTML, so PDF is its negation.
        Dim exportPdf As Boolean? = Not FormatToggle.IsChecked
        ' These options are fixed to False here. Each output therefore goes straight next to its
        ' XML, under the XML's own base name.
        Dim renameFromInvoice As Boolean = False
        Dim prefixDate As Boolean = False
        Dim withAttachments As Boolean = False
        _stopRequested = False

        ' Zablokowanie kontrolek na czas eksportu
        BatchListView.IsEnabled = False
        AddButton.IsEnabled = False
        RemoveButton.IsEnabled = False
        ClearButton.IsEnabled = False
        ExportBatchButton.IsEnabled = False
        FormatToggle.IsEnabled = False
        XslComboBox.IsEnabled = False

        BatchProgressBar.Minimum = 0
        ' One step per file. For example, 4 files give a 0 to 4 bar, advanced once per attempted
        ' file whether it succeeded or failed.
        BatchProgressBar.Maximum = items.Count
        BatchProgressBar.Value = 0
        ExportOverlay.Visibility = Visibility.Visible

        ' Items are processed in list order. Once the stop flag is set, the remaining items keep
        ' their placeholder icon and get no output.
        For Each batchItem As BatchFileItem In items
            If _stopRequested Then Exit For
            ' Copied into a local so the lambda and the catch blocks use this iteration's item.
            Dim current As BatchFileItem = batchItem
            Try
                Dim outPath As String = Await Task.Run(Function() ProcessBatchItem(current, exportPdf.Value, withAttachments, renameFromInvoice, prefixDate))
                current.OutputFullPath = outPath
                current.ErrorMessage = Nothing
                current.StatusImage = _imgOk
            Catch ex As MissingMethodException
                LogUtils.Log(Strings.GetString("PDFNotSupported") & ": " & ex.ToString())
                current.ErrorMessage = String.Format(Strings.GetString("BatchErrFile"), current.FileName, Strings.GetString("PDFNotSupported"))
                current.StatusImage = _imgError
            Catch ex As Exception
                LogUtils.Log(Strings.GetString("LogErrBatchItem") & current.FileName & ": " & ex.ToString())
                current.ErrorMessage = String.Format(Strings.GetString("BatchErrFile"), current.FileName, ex.Message)
                current.StatusImage = _imgError
            End Try
            ' Counted for failures too, so the bar advances once per file attempted.
            BatchProgressBar.Value += 1
        Next

        ' Controls are restored after the loop in every case, since per-item errors are caught
        ' inside it.
        ExportOverlay.Visibility = Visibility.Collapsed
        BatchListView.IsEnabled = True
        AddButton.IsEnabled = True
        RemoveButton.IsEnabled = True
        ClearButton.IsEnabled = True
        ExportBatchButton.IsEnabled = True
        FormatToggle.IsEnabled = True
        XslComboBox.IsEnabled = True

        ' Window opened for automatic processing closes itself when done
        If _autoStartMode Then
            ' Closing is queued on the dispatcher rather than done inline, so this handler
            ' finishes first.
            Me.Dispatcher.BeginInvoke(New Action(Sub() Me.Close()))
        End If
    End Sub

    ''' <summary>
    ''' Turns one XML file into an HTML or PDF file and returns the path it wrote. It reads the
    ''' sheet from AppSettings, transforms the XML, extracts attachments and builds a full HTML page
    ''' with the body and an attachment box. The page is written next to the source under the
    ''' source's base name, or inside a subfolder of that name when attachments are exported too.
    ''' This runs on a worker thread, and any exception propagates to the export loop.
    ''' </summary>
    Private Function ProcessBatchItem(ByVal item As BatchFileItem, ByVal exportPdf As Boolean, ByVal withAttachments As Boolean, ByVal renameFromInvoice As Boolean, ByVal prefixDate As Boolean) As String
        Dim xmlPath As String = item.FullPath
        Dim outDir As String = System.IO.Path.GetDirectoryName(xmlPath)
        Dim baseName As String = System.IO.Path.GetFileNameWithoutExtension(xmlPath)
        ' The sheet comes from the settings, which the combo handler keeps in step with the
        ' visible choice.
        Dim xslPath As String = AppSettings.Default.SelectedXslSheet
        If String.IsNullOrEmpty(xslPath) Then
            xslPath = XmlLogic.XslSheets(0)
        End If
        Dim htmlBody As String
        Try
            htmlBody = XmlLogic.TransformXmlToHtml(xmlPath, xslPath)
        Catch ex As Exception
            LogUtils.Log(Strings.GetString("LogErrProcessXml") & ex.ToString())
            ' The original error is wrapped with a localized prefix, and the export loop shows
            ' this message on the item.
            Throw New Exception(Strings.GetString("ErrorOpeningFile") & ex.Message)
        End Try
        Dim attachments = XmlLogic.ExtractAttachments(xmlPath)
        Dim fileBase As String = baseName
        ' Optionally rename file based on invoice number and payee
        If renameFromInvoice Then
            Try
                Dim info = XmlLogic.ExtractInvoiceInfo(xmlPath)
                ' Underscores are trimmed so a missing part leaves no dangling separator. Number
                ' "12" with an empty payee gives "12_", then "12". If both are empty the result is
                ' empty, and the XML's own base name stays.
                Dim nameFromInvoice As String = (info.Numero & "_" & info.Cedente).Trim("_"c)
                If nameFromInvoice.Length > 0 Then
                    fileBase = SanitizeFilename(nameFromInvoice)
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ProcessBatchItem") & ex.ToString())
            End Try
        End If
        ' Optionally prepend issue date to filename base
        If prefixDate Then
            Dim datePart As String
            Try
                Dim info = XmlLogic.ExtractInvoiceInfo(xmlPath)
                ' The issue date is used as ExtractInvoiceInfo returns it. Today's date in
                ' yyyy-MM-dd form stands in when it is empty or the read fails, and the result is
                ' prefixed as "date_base".
                datePart = If(String.IsNullOrEmpty(info.Data), DateTime.Now.ToString("yyyy-MM-dd"), info.Data)
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ProcessBatchItem") & ex.ToString())
                datePart = DateTime.Now.ToString("yyyy-MM-dd")
            End Try
            fileBase = datePart & "_" & fileBase
        End If
        ' The attachment box follows the window's current theme, so the look of the exported HTML
        ' depends on the theme at export time.
        Dim attHtml As String = XmlLogic.GenerateAttachmentsBoxHtml(attachments, isDarkTheme)
        ' Wrap body and attachments to keep consistent with viewer
        Dim wrappedBody As String = "<div id='une_body'>" & htmlBody & "</div>"
        Dim wrappedAttachments As String = "<div id='une_attachments'>" & attHtml & "</div>"
        ' A complete UTF-8 page is built so the HTML file opens on its own, and so SaveAsPdf finds
        ' a head to put its style block into.
        Dim fullHtml As String = "<!DOCTYPE html><html><head><meta charset='utf-8'></head><body>" & wrappedBody & wrappedAttachments & "</body></html>"

        ' Always use a subdirectory with the same name as the file when attachments are included
        Dim targetOut As String = Nothing
        If withAttachments Then
            ' The subfolder is named after the final base name, so it also carries any date prefix
            ' or invoice-derived name.
            Dim subDir As String = System.IO.Path.Combine(outDir, fileBase)
            If Not System.IO.Directory.Exists(subDir) Then System.IO.Directory.CreateDirectory(subDir)
            If exportPdf Then
                targetOut = System.IO.Path.Combine(subDir, fileBase & ".pdf")
                SaveAsPdf(fullHtml, targetOut)
            Else
                targetOut = System.IO.Path.Combine(subDir, fileBase & ".html")
                ' WriteAllText replaces any existing file of the same name, so re-exporting
                ' overwrites earlier HTML output.
                System.IO.File.WriteAllText(targetOut, fullHtml, System.Text.Encoding.UTF8)
            End If
            ' Attachments are written only in the subfolder case, after the main output.
            For Each att In attachments
                Try
                    ' GetFileName drops any directory part of the stored attachment name, and the
                    ' prefix check below skips any path that still resolves outside the subfolder.
                    ' A separator is appended to the base first, so a sibling folder whose name
                    ' merely starts with the same text does not pass.
                    Dim attName As String = System.IO.Path.GetFileName(att.Name)
                    If String.IsNullOrEmpty(attName) Then Continue For
                    Dim baseFull As String = System.IO.Path.GetFullPath(subDir)
                    If Not baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar) Then baseFull &= System.IO.Path.DirectorySeparatorChar
                    Dim attPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(baseFull, attName))
                    If Not attPath.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' An existing file is never overwritten; a numbered name is chosen instead.
                    attPath = EnsureUniqueFilePath(attPath)
                    Using fs As System.IO.FileStream = System.IO.File.Create(attPath)
                        XmlLogic.SaveAttachmentToStream(att, fs)
                    End Using
                Catch ex As Exception
                    ' A failure on one attachment is logged, and the remaining attachments are
                    ' still written.
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ProcessBatchItem") & ex.ToString())
                End Try
            Next
        Else
            If exportPdf Then
                targetOut = System.IO.Path.Combine(outDir, fileBase & ".pdf")
                SaveAsPdf(fullHtml, targetOut)
            Else
                targetOut = System.IO.Path.Combine(outDir, fileBase & ".html")
                System.IO.File.WriteAllText(targetOut, fullHtml, System.Text.Encoding.UTF8)
            End If
        End If
        Return targetOut
    End Function

    ''' <summary>
    ''' Renders the HTML page into an A4 portrait PDF. It adds a print style block, inlines local
    ''' images as data URIs, then passes the result to HtmlRenderer's PdfSharp generator and saves
    ''' it to outFile.
    ''' </summary>
    Private Sub SaveAsPdf(ByVal html As String, ByVal outFile As String)
        ' Ensure legacy encodings used in some XML/XSL are available for PdfSharp
        Try
            ' Registering the code-page provider lets encodings outside the default .NET set be
            ' resolved while rendering.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SaveAsPdf") & ex.ToString())
        End Try

        ' Inject style similar to viewer
        Dim safeHtmlForPdf As String = html

        ' Build PDF-specific CSS for proper page width
        Dim pdfFix As String = "<style>" & Environment.NewLine &
            "@page { size: A4 portrait; margin: 10mm; }" & Environment.NewLine &
            "body { width: 100%; margin: 0; padding: 0; }" & Environment.NewLine &
            "table { width: 100% !important; max-width: 100% !important; table-layout: auto; word-wrap: break-word; border-collapse: collapse; margin-bottom: 10px; }" & Environment.NewLine &
            "td, th { padding: 4px 6px; word-wrap: break-word; overflow-wrap: break-word; }" & Environment.NewLine &
            "* { box-sizing: border-box; }" & Environment.NewLine &
            "img { max-width: 100%; height: auto; }" & Environment.NewLine &
            "</style>"

        ' The style goes just before </head> when the page has one, as pages from ProcessBatchItem
        ' do. Otherwise it goes right before "<body", or at the very start as a last resort.
        If safeHtmlForPdf.ToLowerInvariant().Contains("</head>") Then
            safeHtmlForPdf = safeHtmlForPdf.Replace("</head>", pdfFix & "</head>")
        ElseIf safeHtmlForPdf.ToLowerInvariant().Contains("<body") Then
            safeHtmlForPdf = safeHtmlForPdf.Insert(safeHtmlForPdf.ToLowerInvariant().IndexOf("<body"), pdfFix)
        Else
            safeHtmlForPdf = pdfFix & safeHtmlForPdf
        End If

        ' Try to inline local images to "data:" blocks to avoid issues with local file paths.
        Dim embeddedHtml As String = EmbedLocalImagesAsDataUri(safeHtmlForPdf)

        ' Always use Portrait and A4 for PDF. A4 portrait in points at 72 per inch: 210 x 297 mm
        ' is about 595 x 842.
        Dim config As New TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerateConfig With {
            .PageOrientation = PdfSharp.PageOrientation.Portrait,
            .ManualPageSize = New PdfSharp.Drawing.XSize(595, 842),
            .MarginLeft = 15,
            .MarginRight = 15,
            .MarginTop = 15,
            .MarginBottom = 15
        }
        ' The generator lays the HTML out over as many pages as it needs at the fixed page size.
        ' The document is then saved to outFile and closed.
        Dim pdfDoc As PdfSharp.Pdf.PdfDocument = TheArtOfDev.HtmlRenderer.PdfSharp.PdfGenerator.GeneratePdf(embeddedHtml, config)
        pdfDoc.Save(outFile)
        pdfDoc.Close()
    End Sub

    ' Jak na stronie głównej: usuwa style, by PDF był poprawny kolorystycznie
    Private Function GetLightHtml(ByVal original As String) As String
        If String.IsNullOrEmpty(original) Then Return original

        Try
            Dim r As String = System.Text.RegularExpressions.Regex.Replace(original, "<style.*?</style>", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Singleline)
            r = System.Text.RegularExpressions.Regex.Replace(r, "style\s*=\s*""[^""]*""", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            r = System.Text.RegularExpressions.Regex.Replace(r, "style\s*=\s*'[^']*'", String.Empty, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Return r
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetLightHtml") & ex.ToString())
            ' Jeżeli coś pójdzie nie tak – zwracamy oryginał.
            Return original
        End Try
    End Function

    ' Replace file:///... image references with data:...;base64,... URIs so PdfSharp (System.Drawing based)
    ' can load images without the external URL loader.
    Private Function EmbedLocalImagesAsDataUri(ByVal html As String) As String
        ' Empty or Nothing input is returned unchanged.
        If String.IsNullOrEmpty(html) Then Return html

        Try
            Dim r As New System.Text.RegularExpressions.Regex("file:///[^""]+\.(png|jpg|jpeg|gif|bmp|webp)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            ' Matches come from the original text, so replacing inside html during the loop does
            ' not disturb the iteration. Each Replace swaps every copy of the same URL at once.
            Dim m = r.Match(html)
            While m.Success
                Try
                    Dim fileUri As String = m.Value
                    Dim parsedUri = New System.Uri(fileUri)
                    Dim localPath As String = parsedUri.LocalPath
                    ' Files that do not exist keep their file URL. An image that cannot be read is
                    ' logged, and the others are still processed.
                    If System.IO.File.Exists(localPath) Then
                        Dim bytes As Byte() = System.IO.File.ReadAllBytes(localPath)
                        Dim ext As String = System.IO.Path.GetExtension(localPath).TrimStart("."c).ToLowerInvariant()
                        ' The MIME type is image/ plus the extension, with jpg mapped to jpeg. For
                        ' example, photo.JPG gives image/jpeg and logo.png gives image/png.
                        Dim mime As String = "image/" & If(ext = "jpg", "jpeg", ext)
                        Dim dataUri As String = "data:" & mime & ";base64," & Convert.ToBase64String(bytes)
                        html = html.Replace(fileUri, dataUri)
                    End If
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
                End Try

                m = m.NextMatch()
            End While

            Return html
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EmbedLocalImagesAsDataUri") & ex.ToString())
            Return html
        End Try
    End Function

    ''' <summary>
    ''' Appends a counter in parentheses before the extension until the name is free. With a.png and
    ''' a(1).png present, the result is a(2).png. On any error the original path is returned.
    ''' </summary>
    Private Function EnsureUniqueFilePath(ByVal path As String) As String
        Try
            Dim dir As String = System.IO.Path.GetDirectoryName(path)
            Dim name As String = System.IO.Path.GetFileNameWithoutExtension(path)
            Dim ext As String = System.IO.Path.GetExtension(path)
            Dim candidate As String = path
            Dim counter As Integer = 1
            While System.IO.File.Exists(candidate)
                candidate = System.IO.Path.Combine(dir, name & "(" & counter.ToString() & ")" & ext)
                counter += 1
            End While
            Return candidate
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "EnsureUniqueFilePath") & ex.ToString())
            Return path
        End Try
    End Function

    ''' <summary>
    ''' Checked shows the HTML label. Unchecked, and an indeterminate Nothing, show the PDF label.
    ''' </summary>
    Private Sub UpdateFormatLabel()
        Try
            If FormatToggle IsNot Nothing Then
                FormatLabel.Text = If(FormatToggle.IsChecked, Strings.GetString("BatchHtml"), Strings.GetString("BatchPdf"))
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "UpdateFormatLabel") & ex.ToString())
        End Try
    End Sub

    Private Sub FormatToggle_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UpdateFormatLabel()
    End Sub

    Private Sub ClearButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        batchFiles.Clear()
    End Sub

    ''' <summary>
    ''' Persists the format, the XSL choice and the geometry. It then asks the owning window, if it
    ''' is a MainWindow, to select the same sheet. That update is queued on the main window's
    ''' dispatcher, so it runs after this close handler.
    ''' </summary>
    Private Sub BatchWindow_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Try
            ' Save export options
            AppSettings.Default.BatchExportHtml = FormatToggle.IsChecked
            ' Save XSL selection from combo (if present)
            Try
                Dim xslCombo As ComboBox = TryCast(MyBase.FindName("XslComboBox"), ComboBox)
                If xslCombo IsNot Nothing AndAlso xslCombo.SelectedIndex >= 0 Then
                    AppSettings.Default.SelectedXslSheet = XmlLogic.XslSheets(xslCombo.SelectedIndex)
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow_Closing") & ex.ToString())
            End Try

            ' Save geometry and state
            AppSettings.Default.BatchWindowLeft = Me.Left
            AppSettings.Default.BatchWindowTop = Me.Top
            AppSettings.Default.BatchWindowWidth = Me.Width
            AppSettings.Default.BatchWindowHeight = Me.Height
            AppSettings.Default.Save()

            ' Notify main window to sync its XSL combo with the chosen batch XSL
            Try
                If Me.Owner IsNot Nothing Then
                    Dim main As MainWindow = TryCast(Me.Owner, MainWindow)
                    If main IsNot Nothing Then
                        Dim xslPath As String = AppSettings.Default.SelectedXslSheet
                        If Not String.IsNullOrEmpty(xslPath) Then
                            ' Only a path found in XslSheets is synced, and the same index is then
                            ' applied to the main window's combo.
                            Dim idx As Integer = Array.IndexOf(XmlLogic.XslSheets, xslPath)
                            If idx >= 0 Then
                                main.Dispatcher.BeginInvoke(New Action(Sub()
                                    Try
                                        main.XslComboBox.SelectedIndex = idx
                                    Catch ex As Exception
                                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow_Closing") & ex.ToString())
                                    End Try
                                End Sub))
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow_Closing") & ex.ToString())
            End Try
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "BatchWindow_Closing") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' With Alt held, WPF reports the pressed key in SystemKey and sets Key to System, so every Alt
    ''' check tests both. Alt+F1 opens the menu under the menu button, F1 shows help, Alt+Left and
    ''' Alt+Right cycle the XSL sheet, and Ctrl combinations mirror the buttons.
    ''' </summary>
    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        ' Shortcuts consistent with MainWindow, adapted for BatchWindow actions
        If e.KeyboardDevice.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Alt) Then
            If e.Key = System.Windows.Input.Key.F1 OrElse e.SystemKey = System.Windows.Input.Key.F1 Then
                e.Handled = True
                Try
                    MenuButton_Click(MenuButton, Nothing)
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_KeyDown") & ex.ToString())
                End Try
                Return
            End If
        End If

        ' Plain F1 is reached only after the Alt+F1 case has returned.
        If e.Key = System.Windows.Input.Key.F1 Then
            e.Handled = True
            ShowBatchInfoWindow()
            Return
        ElseIf e.KeyboardDevice.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Alt) AndAlso (e.Key = System.Windows.Input.Key.Left OrElse e.SystemKey = System.Windows.Input.Key.Left) Then
            Try
                Dim xslCombo As ComboBox = TryCast(MyBase.FindName("XslComboBox"), ComboBox)
                If xslCombo IsNot Nothing AndAlso xslCombo.IsEnabled Then
                    Dim idx = xslCombo.SelectedIndex
                    If idx > 0 Then
                        xslCombo.SelectedIndex = idx - 1
                    Else
                        xslCombo.SelectedIndex = xslCombo.Items.Count - 1
                    End If
                    e.Handled = True
                    Return
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_KeyDown") & ex.ToString())
            End Try
        ElseIf e.KeyboardDevice.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Alt) AndAlso (e.Key = System.Windows.Input.Key.Right OrElse e.SystemKey = System.Windows.Input.Key.Right) Then
            Try
                Dim xslCombo As ComboBox = TryCast(MyBase.FindName("XslComboBox"), ComboBox)
                If xslCombo IsNot Nothing AndAlso xslCombo.IsEnabled Then
                    Dim idx = xslCombo.SelectedIndex
                    If idx < xslCombo.Items.Count - 1 Then
                        xslCombo.SelectedIndex = idx + 1
                    Else
                        xslCombo.SelectedIndex = 0
                    End If
                    e.Handled = True
                    Return
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_KeyDown") & ex.ToString())
            End Try
        End If

        ' Each shortcut acts only while its button is enabled, so during an export the Add,
        ' Remove, Clear and Export keys do nothing. Ctrl+T flips the theme at any time.
        If e.KeyboardDevice.Modifiers.HasFlag(System.Windows.Input.ModifierKeys.Control) Then
            Select Case e.Key
                Case System.Windows.Input.Key.Add, System.Windows.Input.Key.OemPlus
                    If AddButton.IsEnabled Then
                        e.Handled = True
                        AddButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.O
                    If AddButton.IsEnabled Then
                        e.Handled = True
                        AddButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.Subtract, System.Windows.Input.Key.OemMinus
                    If RemoveButton.IsEnabled Then
                        e.Handled = True
                        RemoveButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.R
                    If RemoveButton.IsEnabled Then
                        e.Handled = True
                        RemoveButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.Delete
                    If ClearButton.IsEnabled Then
                        e.Handled = True
                        ClearButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.E
                    If ExportBatchButton.IsEnabled Then
                        e.Handled = True
                        ExportBatchButton_Click(Nothing, Nothing)
                    End If
                    Exit Sub
                Case System.Windows.Input.Key.T
                    e.Handled = True
                    ' The flag is flipped first, and then the matching Apply method repaints. The
                    ' new theme is saved so the next window opens with it.
                    isDarkTheme = Not isDarkTheme
                    If isDarkTheme Then
                        ApplyDarkTheme()
                    Else
                        ApplyLightTheme()
                    End If
                    Try
                        AppSettings.Default.Theme = If(isDarkTheme, "dark", "light")
                        AppSettings.Default.Save()
                    Catch ex As Exception
                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "Window_KeyDown") & ex.ToString())
                    End Try
                    Exit Sub
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Replaces each character that is invalid in a file name with an underscore, trims, cuts the
    ''' result to 100 characters, and falls back to a localized default when it is empty. For
    ''' example, "A/B:C" becomes "A_B_C".
    ''' </summary>
    Private Shared Function SanitizeFilename(ByVal name As String) As String
        Dim invalid As Char() = System.IO.Path.GetInvalidFileNameChars()
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In name
            If Array.IndexOf(invalid, ch) >= 0 Then
                sb.Append("_"c)
            Else
                sb.Append(ch)
            End If
        Next
        Dim s As String = sb.ToString().Trim()
        If s.Length > 100 Then s = s.Substring(0, 100)
        If s.Length = 0 Then s = Strings.GetString("DefaultExportName")
        Return s
    End Function

    ''' <summary>
    ''' Only raises the flag; the export loop sees it before the next file.
    ''' </summary>
    Private Sub StopButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        _stopRequested = True
    End Sub

    ''' <summary>
    ''' A double click on a status icon shows the item's error in a notification. When there is no
    ''' error, it opens the produced file in its default application. Items with no status image
    ''' yet, meaning not yet exported, are ignored. The item is taken from the image's Tag.
    ''' </summary>
    Private Sub StatusImage_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If e.ClickCount >= 2 Then
            Try
                Dim img As Image = TryCast(sender, Image)
                If img Is Nothing Then Return
                Dim item As BatchFileItem = TryCast(img.Tag, BatchFileItem)
                If item Is Nothing OrElse item.StatusImage Is Nothing Then
                    Return
                End If
                If Not String.IsNullOrEmpty(item.ErrorMessage) Then
                    ShowBatchNotification(item.ErrorMessage, True)
                ElseIf Not String.IsNullOrEmpty(item.OutputFullPath) Then
                    ' Open file in default application
                    Try
                        ' UseShellExecute lets the shell pick the program registered for the file
                        ' type.
                        Dim info As New System.Diagnostics.ProcessStartInfo(item.OutputFullPath)
                        info.UseShellExecute = True
                        System.Diagnostics.Process.Start(info)
                    Catch ex As Exception
                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "StatusImage_MouseLeftButtonDown") & ex.ToString())
                    End Try
                End If
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "StatusImage_MouseLeftButtonDown") & ex.ToString())
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Injects a list of files to be processed automatically when the window is loaded.
    ''' Intended to be used when launching BatchWindow from a context menu with selected files.
    ''' </summary>
    Public Sub SetFilesForAutoStart(ByVal files As IEnumerable(Of String))
        ' Nothing becomes an empty list, so Window_Loaded can test Count, and auto-start mode
        ' stays off for an empty list. This has effect only when called before the window loads.
        If files Is Nothing Then
            _autoStartFiles = New List(Of String)()
        Else
            _autoStartFiles = files.ToList()
        End If
        ' Enable auto-start behavior: files were supplied from context menu
        _autoStartMode = (_autoStartFiles IsNot Nothing AndAlso _autoStartFiles.Count > 0)
    End Sub

    ''' <summary>
    ''' Shows a borderless, topmost notice near the window's bottom-right corner for 3.5 seconds.
    ''' The notice is built inside Dispatcher.BeginInvoke, so it is always created on this window's
    ''' UI thread.
    ''' </summary>
    Private Sub ShowBatchNotification(ByVal text As String, Optional ByVal isError As Boolean = False)
        Try
            Me.Dispatcher.BeginInvoke(New Action(Sub()
                Try
                    ' Prepare small notification window
                    Dim iconFile As String = If(isError, "error.png", "ok.png")
                    Dim notif As New Window()
                    notif.Width = 440
                    notif.Height = 90
                    notif.WindowStyle = WindowStyle.None
                    notif.AllowsTransparency = True
                    notif.Background = Brushes.Transparent
                    notif.Topmost = True
                    notif.ShowInTaskbar = False

                    Dim border As New Border()
                    border.CornerRadius = New CornerRadius(6)
                    border.Padding = New Thickness(10)
                    ' Theme-aware background: red for errors, otherwise dark/light theme
                    border.Background = If(isError, New SolidColorBrush(Color.FromArgb(230, 200, 40, 40)),
                                           If(isDarkTheme, New SolidColorBrush(Color.FromArgb(220, 34, 34, 34)),
                                               New SolidColorBrush(Color.FromArgb(230, 255, 255, 255))))

                    Dim sp As New StackPanel()
                    sp.Orientation = Orientation.Horizontal

                    Dim img As New Image()
                    Try
                        img.Width = 32
                        img.Height = 32
                        img.Margin = New Thickness(0, 0, 8, 0)
                        img.VerticalAlignment = VerticalAlignment.Center
                        Dim bmp As New System.Windows.Media.Imaging.BitmapImage()
                        bmp.BeginInit()
                        bmp.UriSource = New Uri("pack://application:,,,/" & iconFile)
                        bmp.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad
                        bmp.EndInit()
                        img.Source = bmp
                        sp.Children.Add(img)
                    Catch ex As Exception
                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowBatchNotification") & ex.ToString())
                    End Try

                    Dim tb As New TextBlock() With {
                        .Text = text
                    }
                    ' Adjust text color depending on theme/status
                    tb.Foreground = If(isError, Brushes.White, If(isDarkTheme, Brushes.White, Brushes.Black))
                    tb.TextWrapping = TextWrapping.Wrap
                    tb.VerticalAlignment = VerticalAlignment.Center
                    tb.MaxWidth = 370

                    sp.Children.Add(tb)
                    border.Child = sp
                    notif.Content = border

                    ' Position near bottom-right of this window
                    Dim notifLeft As Double = Me.Left + Me.Width - notif.Width - 20
                    Dim notifTop As Double = Me.Top + Me.Height - notif.Height - 40
                    notif.Left = If(Double.IsNaN(notifLeft), SystemParameters.WorkArea.Width - notif.Width - 20, notifLeft)
                    notif.Top = If(Double.IsNaN(notifTop), SystemParameters.WorkArea.Height - notif.Height - 40, notifTop)

                    notif.Show()

                    ' System.Timers.Timer fires on a thread-pool thread, so the close is
                    ' marshalled to the notice's dispatcher. The timer is stopped and disposed
                    ' first, so it fires only once.
                    Dim timer As New System.Timers.Timer(3500)
                    AddHandler timer.Elapsed, Sub(s, ev)
                        timer.Stop()
                        timer.Dispose()
                        notif.Dispatcher.Invoke(Sub() notif.Close())
                    End Sub
                    timer.Start()
                Catch ex As Exception
                    LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowBatchNotification") & ex.ToString())
                End Try
            End Sub))
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ShowBatchNotification") & ex.ToString())
        End Try
    End Sub

End Class
