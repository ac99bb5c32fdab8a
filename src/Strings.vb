' Holds the interface text for English and Italian in two in-memory tables keyed by identifier
' strings, and returns the text for the language picked at start-up. Init must run before lookups
' return translated text. It reads the current UI culture, fills both tables, and then copies into
' the English table any key that exists only in the Italian one. GetString falls back from Italian
' to English to the key itself, so a lookup with a non-null key never fails and an unknown key
' shows up as its own name. The logging and temp-file helpers also take their message text from
' here.
Option Strict On
Option Explicit On

Module Strings
    ''' <summary>
    ''' Only "en" or "it" is ever stored here, and it starts as "en". Until Init runs, lookups take
    ''' the English path, and because both tables are still empty they return the key unchanged.
    ''' </summary>
    Private currentLang As String = "en"

    ''' <summary>
    ''' English table, which is the fallback for every language. Once the consolidation step at the
    ''' end of Init has run, it contains every Italian key as well.
    ''' </summary>
    Private dictEn As New Dictionary(Of String, String)
    ''' <summary>
    ''' Italian table, consulted only while currentLang is "it".
    ''' </summary>
    Private dictIt As New Dictionary(Of String, String)

    ''' <summary>
    ''' Fills both tables with indexer assignments, which overwrite an existing entry instead of
    ''' throwing on a duplicate key. Calling Init again therefore just re-reads the culture and
    ''' rewrites the same values.
    ''' </summary>
    Public Sub Init()
        ' TwoLetterISOLanguageName gives the neutral language code, so any Italian regional
        ' culture such as it-IT or it-CH maps to "it".
        Dim lang = Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        ' Every other culture, including the invariant one, falls back to English.
        If lang.ToLowerInvariant() = "it" Then
            currentLang = "it"
        Else
            currentLang = "en"
        End If

        ' ---------------------------------------------------------
        ' 1. INIZIALIZZAZIONE INGLESE (Traduzione Integrale)
        ' ---------------------------------------------------------
        dictEn("AppTitle") = "XML Invoice viewer & converter 1.0"
        ' vbCrLf splits this header text into two lines when it is displayed.
        dictEn("HeaderInfo") = "(c) 2026 Jane Doe" & vbCrLf & "http://apps.example"
        dictEn("HotkeysTitle") = "Hotkeys:"
        ' Hotkey entries are display text only. The part before the colon names the key
        ' combination, joined with "&" and padded with spaces, and the part after it describes the
        ' action.
        dictEn("HotkeyOpen") = "ctrl&o         : Open file"
        dictEn("HotkeySave") = "ctrl&s         : Save message"
        dictEn("HotkeySaveAs") = "ctrl&e         : Export with attachments"
        dictEn("HotkeyReload") = "F5             : Reload"
        dictEn("HotkeyHelp") = "F1             : Show info"
        dictEn("HotkeySavePdfDirect") = "ctrl&p         : Save PDF to source folder"
        dictEn("HotkeySaveHtmlDirect") = "ctrl&h         : Save HTML to source folder"
        dictEn("HotkeyExportPdfWithAttachments") = "ctrl&shift&p   : Export PDF with attachments into subfolder"
        dictEn("HotkeyExportHtmlWithAttachments") = "ctrl&shift&h   : Export HTML with attachments into subfolder"
        dictEn("HotkeyResetZoom") = "ctrl&0         : Reset zoom to default"
        dictEn("HotkeyToggleTheme") = "ctrl&t         : Toggle theme"
        dictEn("HotkeyPrev") = "ctrl&Left      : Previous file"
        dictEn("HotkeyNext") = "ctrl&Right     : Next file"
        dictEn("HotkeyZoomIn") = "ctrl&+         : Zoom in"
        dictEn("HotkeyZoomOut") = "ctrl&-         : Zoom out"
        dictEn("HotkeyBatch") = "ctrl&b         : Batch conversion"
        dictEn("HotkeyMenu") = "alt&F1         : Show menu"
        dictEn("HotkeyXslPrev") = "alt&Left      : Previous stylesheet"
        dictEn("HotkeyXslNext") = "alt&Right     : Next stylesheet"
        dictEn("MenuOpen") = "Open file..."
        dictEn("MenuSaveHtml") = "Save as HTML..."
        dictEn("MenuSaveXml") = "Save as .xml"
        dictEn("MenuSavePdf") = "Save as PDF..."
        dictEn("MenuInfo") = "Info"
        dictEn("MenuReload") = "Reload"
        dictEn("MenuExit") = "Exit"
        dictEn("MenuOpenLog") = "Open log"
        dictEn("ExportXml") = "Export as .xml"
        dictEn("ExportHtml") = "Export HTML"
        dictEn("ExportPdf") = "Export PDF"
        dictEn("AttachOpen") = "Open"
        dictEn("AttachSave") = "Save..."
        dictEn("AttachSaveAll") = "Save all..."
        dictEn("AttachmentName") = "attachment"
        dictEn("BtnOpen") = "Open"
        dictEn("BtnSave") = "Save"
        dictEn("BtnSaveAs") = "Save as"
        dictEn("BtnZoom") = "Zoom"
        dictEn("ThemeLight") = "Light"
        dictEn("ThemeDark") = "Dark"
        dictEn("AttachmentsTitle") = "Attachments"
        ' Keys whose text ends in a colon and a space are prefixes. Callers append the detail
        ' after them, such as a path or an exception message.
        dictEn("ErrorOpeningFile") = "Error opening file: "
        dictEn("NoMessageOpen") = "No file open."
        dictEn("PDFNotSupported") = "PDF generation not supported by the installed PdfSharp version."
        dictEn("ErrorSavingPDF") = "Error saving PDF: "
        dictEn("PdfNoPages") = "Generated PDF has no pages."
        dictEn("XslEmptyHtmlError") = "XSL transformation produced empty HTML."
        dictEn("SavedPdfMsg") = "PDF saved: "
        dictEn("SavedHtmlMsg") = "HTML saved: "
        dictEn("SavedXmlMsg") = "XML saved: "
        dictEn("CmdOpenMenu") = "Open menu"
        ' File-dialog filters use the standard pipe-separated pairs of label and pattern. This one
        ' has two pairs, so the dialog offers XML files first and all files second. A translation
        ' must keep the pipes and patterns exactly as they are.
        dictEn("FilterXmlAll") = "XML files (*.xml)|*.xml|All files (*.*)|*.*"
        dictEn("FilterXmlOnly") = "XML files (*.xml)|*.xml"
        dictEn("FilterHtml") = "HTML files (*.html)|*.html"
        dictEn("FilterPdf") = "PDF files (*.pdf)|*.pdf"
        ' Default file names are translated, while DefaultExportName is "export" in both
        ' languages.
        dictEn("DefaultHtmlName") = "message.html"
        dictEn("DefaultPdfName") = "message.pdf"
        dictEn("DefaultExportName") = "export"

        ' ---------------------------------------------------------
        ' 2. INIZIALIZZAZIONE ITALIANA (Traduzione Integrale)
        ' ---------------------------------------------------------
        dictIt("AppTitle") = "XML Invoice viewer & converter 1.0"
        ' The Italian section repeats the English keys. AppTitle and HeaderInfo are identical in
        ' both tables, so the language setting never changes them.
        dictIt("HeaderInfo") = "(c) 2026 Jane Doe" & vbCrLf & "http://apps.example"
        dictIt("HotkeysTitle") = "Tasti rapidi:"
        dictIt("HotkeyOpen") = "ctrl&o         : Apri file"
        dictIt("HotkeySave") = "ctrl&s         : Salva"
        dictIt("HotkeySaveAs") = "ctrl&e         : Esporta con allegati"
        dictIt("HotkeyReload") = "F5             : Ricarica"
        dictIt("HotkeyHelp") = "F1             : Mostra informazioni"
        dictIt("HotkeySavePdfDirect") = "ctrl&p         : Salva PDF nella cartella del file"
        dictIt("HotkeySaveHtmlDirect") = "ctrl&h         : Salva HTML nella cartella del file"
        dictIt("HotkeyExportPdfWithAttachments") = "ctrl&shift&p   : Esporta PDF con allegati in sottocartella"
        dictIt("HotkeyExportHtmlWithAttachments") = "ctrl&shift&h   : Esporta HTML con allegati in sottocartella"
        dictIt("HotkeyResetZoom") = "ctrl&0         : Reset zoom alla dimensione iniziale"
        dictIt("HotkeyToggleTheme") = "ctrl&t         : Cambia tema"
        dictIt("HotkeyPrev") = "ctrl&Left      : File precedente"
        dictIt("HotkeyNext") = "ctrl&Right     : File successivo"
        dictIt("HotkeyZoomIn") = "ctrl&+         : Zoom in"
        dictIt("HotkeyZoomOut") = "ctrl&-         : Zoom out"
        dictIt("HotkeyBatch") = "ctrl&b         : Conversione massiva"
        dictIt("HotkeyMenu") = "alt&F1         : Mostra menu"
        dictIt("HotkeyXslPrev") = "alt&Left      : Foglio di stile precedente"
        dictIt("HotkeyXslNext") = "alt&Right     : Foglio di stile successivo"
        dictIt("MenuOpen") = "Apri file..."
        dictIt("MenuSaveHtml") = "Salva come HTML..."
        dictIt("MenuSaveXml") = "Salva come .xml"
        dictIt("MenuSavePdf") = "Salva come PDF..."
        dictIt("MenuInfo") = "Info"
        dictIt("MenuReload") = "Ricarica"
        dictIt("MenuExit") = "Esci"
        dictIt("MenuOpenLog") = "Apri log"
        dictIt("ExportXml") = "Esporta come .xml"
        dictIt("ExportHtml") = "Esporta HTML"
        dictIt("ExportPdf") = "Esporta PDF"
        dictIt("AttachOpen") = "Apri"
        dictIt("AttachSave") = "Salva..."
        dictIt("AttachSaveAll") = "Salva tutti..."
        dictIt("AttachmentName") = "allegato"
        dictIt("BtnOpen") = "Apri"
        dictIt("BtnSave") = "Salva"
        dictIt("BtnSaveAs") = "Salva come"
        dictIt("BtnZoom") = "Zoom"
        dictIt("ThemeLight") = "Chiaro"
        ' BtnBatch and BtnExport are set for both tables here, inside the Italian block. The order
        ' does not matter because each assignment targets its own key in its own table.
        dictEn("BtnBatch") = "Batch"
        dictIt("BtnBatch") = "Batch"
        dictEn("BtnExport") = "Export"
        dictIt("BtnExport") = "Esporta"
        dictIt("ThemeDark") = "Scuro"
        dictIt("AttachmentsTitle") = "Allegati"
        dictIt("ErrorOpeningFile") = "Errore aprendo il file: "
        dictIt("NoMessageOpen") = "Nessun file aperto."
        dictIt("PDFNotSupported") = "Generazione PDF non supportata dalla versione di PdfSharp."
        dictIt("ErrorSavingPDF") = "Errore salvando PDF: "
        dictIt("PdfNoPages") = "Il PDF generato non contiene pagine."
        dictIt("XslEmptyHtmlError") = "La trasformazione XSL ha prodotto HTML vuoto."
        dictIt("SavedPdfMsg") = "PDF salvato: "
        dictIt("SavedHtmlMsg") = "HTML salvato: "
        dictIt("SavedXmlMsg") = "XML salvato: "
        dictIt("CmdOpenMenu") = "Apri menu"
        dictIt("FilterXmlAll") = "File XML (*.xml)|*.xml|Tutti i file (*.*)|*.*"
        dictIt("FilterXmlOnly") = "File XML (*.xml)|*.xml"
        dictIt("FilterHtml") = "File HTML (*.html)|*.html"
        dictIt("FilterPdf") = "File PDF (*.pdf)|*.pdf"
        dictIt("DefaultHtmlName") = "messaggio.html"
        dictIt("DefaultPdfName") = "messaggio.pdf"
        dictIt("DefaultExportName") = "export"

        ' ---------------------------------------------------------
        ' 3. BATCH 
        ' ---------------------------------------------------------
        dictEn("BatchWindowTitle") = "Batch conversion of XML invoices"

        ' D. Menu e Tastiera
        dictEn("BatchExportTo") = "Export to.."
        ' Batch-window entries follow the same two-table pattern. The format names PDF and HTML
        ' are the same in both languages.
        dictEn("BatchPdf") = "PDF"
        dictEn("BatchHtml") = "HTML"
        dictEn("BatchWithAttachments") = "with attachments"
        dictEn("BatchColFileName") = "file name"
        dictEn("BatchColProgress") = "%"
        dictEn("BatchBtnAdd") = "Add"
        dictEn("BatchBtnRemove") = "Remove"
        dictEn("BatchBtnExport") = "Export"
        dictEn("BatchMenuInfo") = "Info"
        dictEn("BatchMenuClose") = "Close"
        dictEn("MenuBatch") = "Batch conversion..."
        dictEn("BatchErrNoFiles") = "No files to export."
        ' Composite format string: {0} and {1} are filled by String.Format and end up on separate
        ' lines. For example, "a.xml" and "bad tag" give "Error on 'a.xml':" followed by "bad tag"
        ' on the next line. Passing fewer than two arguments makes String.Format throw a
        ' FormatException.
        dictEn("BatchErrFile") = "Error on '{0}':" & vbCrLf & "{1}"

        dictIt("BatchWindowTitle") = "Conversione massiva di fatture XML"
        dictIt("BatchExportTo") = "Esporta in.."
        dictIt("BatchPdf") = "PDF"
        dictIt("BatchHtml") = "HTML"
        dictIt("BatchWithAttachments") = "con allegati"
        dictIt("BatchColFileName") = "nome file"
        dictIt("BatchColProgress") = "%"
        dictIt("BatchBtnAdd") = "Aggiungi"
        dictIt("BatchBtnRemove") = "Rimuovi"
        dictIt("BatchBtnExport") = "Esporta"
        dictIt("BatchMenuInfo") = "Info"
        dictIt("BatchMenuClose") = "Chiudi"
        dictIt("MenuBatch") = "Conversione massiva..."
        dictIt("BatchErrNoFiles") = "Nessun file da esportare."
        ' A translation must keep the same placeholders as the English text, because callers pass
        ' the same arguments whatever the language.
        dictIt("BatchErrFile") = "Errore su '{0}':" & vbCrLf & "{1}"

        ' E. Menu Batch indipendente
        dictEn("BatchMenuAdd") = "Add"
        ' Batch menu labels are kept under their own keys, separate from the batch button labels,
        ' so the two can be worded differently without affecting each other.
        dictEn("BatchMenuRemove") = "Remove"
        dictEn("BatchMenuClear") = "Clear"
        dictEn("BatchMenuExport") = "Export"

        ' F. Scorciatoie Batch
        dictEn("BatchHotkeysTitle") = "Batch hotkeys:"
        ' Some batch hotkey lines name two alternative combinations separated by a slash.
        dictEn("BatchHotkeyAdd") = "ctrl&o / ctrl&+ : Add files"
        dictEn("BatchHotkeyRemove") = "ctrl&- / ctrl&R : Remove selection"
        dictEn("BatchHotkeyClear") = "ctrl&Delete     : Clear list"
        dictEn("BatchHotkeyExport") = "ctrl&e          : Export batch"
        dictEn("BatchHotkeyTheme") = "ctrl&t          : Toggle theme"
        dictEn("BatchHotkeyMenu") = "alt&F1          : Show menu"
        dictEn("BatchHotkeyInfo") = "F1              : Show info"

        dictIt("BatchMenuAdd") = "Aggiungi"
        dictIt("BatchMenuRemove") = "Rimuovi"
        dictIt("BatchMenuClear") = "Pulisci"
        dictIt("BatchMenuExport") = "Esporta"

        dictIt("BatchHotkeysTitle") = "Tasti rapidi batch:"
        dictIt("BatchHotkeyAdd") = "ctrl&o / ctrl&+ : Aggiungi file"
        dictIt("BatchHotkeyRemove") = "ctrl&- / ctrl&R : Rimuovi selezione"
        ' The Italian text names the Delete key by its Italian keyboard label, so this key name
        ' differs from the English line.
        dictIt("BatchHotkeyClear") = "ctrl&canc       : Pulisci lista"
        dictIt("BatchHotkeyExport") = "ctrl&e          : Esporta"
        dictIt("BatchHotkeyTheme") = "ctrl&t          : Cambia tema"
        dictIt("BatchHotkeyMenu") = "alt&F1          : Mostra menu"
        dictIt("BatchHotkeyInfo") = "F1              : Mostra informazioni"

        ' B3. Stato e Colonne
        dictEn("BatchColStatus") = "state"
        dictIt("BatchColStatus") = "stato"

        ' B2. Scheda Rinomina
        dictEn("BatchBtnStop") = "Stop"
        dictIt("BatchBtnStop") = "Stop"
        dictEn("BatchBtnClear") = "Clear"
        dictIt("BatchBtnClear") = "Pulisci"

        dictEn("BatchRenameFromSubject") = "rename from subject"
        dictIt("BatchRenameFromSubject") = "rinomina da oggetto"
        dictEn("BatchPrefixDate") = "prefix date"
        dictIt("BatchPrefixDate") = "prefissa data"

        dictEn("AssocXml") = "XML Invoice file"
        dictIt("AssocXml") = "File fattura XML"

        dictEn("XslSheetLabel") = "XSL:"
        dictIt("XslSheetLabel") = "XSL:"

        ' Errori vari e MessageDialogs rimasti hardcoded nel codice
        dictEn("ErrorOpenAttachment") = "Cannot open attachment: "
        dictIt("ErrorOpenAttachment") = "Impossibile aprire l'allegato: "

        dictEn("ErrorExportingFile") = "Export error: "
        dictIt("ErrorExportingFile") = "Errore durante l'export: "

        dictEn("ErrorSavingHtml") = "Error saving HTML: "
        dictIt("ErrorSavingHtml") = "Errore salvando HTML: "

        ' Unlike the error prefixes above, this text ends with a colon and no trailing space, so
        ' any detail shown after it needs its own separator.
        dictEn("LogShowLogMsg") = "An error occurred. The log has been saved to:"
        dictIt("LogShowLogMsg") = "Errore durante l'operazione. Il log è stato salvato in:"

        ' G. LogUtils Strings
        dictEn("LogErrExportXml") = "Export XML failed: "
        ' Log prefixes are translated too. Because log messages are built through GetString, log
        ' entries come out in the interface language.
        dictIt("LogErrExportXml") = "Errore esportazione XML: "
        dictEn("LogErrExportHtml") = "Export HTML failed: "
        dictIt("LogErrExportHtml") = "Errore esportazione HTML: "
        dictEn("LogErrExportPdf") = "Export PDF failed: "
        dictIt("LogErrExportPdf") = "Errore esportazione PDF: "
        dictEn("LogErrProcessXml") = "Error processing XML: "
        dictIt("LogErrProcessXml") = "Errore elaborazione XML: "
        dictEn("LogErrOpenAttachment") = "Error opening attachment: "
        dictIt("LogErrOpenAttachment") = "Errore apertura allegato: "
        dictEn("LogErrFileAssoc") = "Error registering file associations: "
        dictIt("LogErrFileAssoc") = "Errore registrazione associazioni file: "
        dictEn("LogErrBatchItem") = "Batch item error: "
        dictIt("LogErrBatchItem") = "Errore elemento batch: "
        dictEn("LogUnhandledException") = "Unhandled exception: "
        dictIt("LogUnhandledException") = "Eccezione non gestita: "
        ' {0} takes a context name. String.Format(GetString("LogErrInContext"), "Init") gives
        ' "Error in Init: " in English or "Errore in Init: " in Italian, and callers then append
        ' the exception text, as the catch block at the end of Init does.
        dictEn("LogErrInContext") = "Error in {0}: "
        dictIt("LogErrInContext") = "Errore in {0}: "

        ' Aggiornamento
        dictEn("MenuCheckUpdate") = "Check for updates..."
        dictIt("MenuCheckUpdate") = "Verifica aggiornamenti..."
        dictEn("UpdateAvailableTitle") = "Update available"
        dictIt("UpdateAvailableTitle") = "Aggiornamento disponibile"
        ' {0} receives the version text.
        dictEn("UpdateAvailableMsg") = "A new version {0} is available. Would you like to download it?"
        dictIt("UpdateAvailableMsg") = "È disponibile una nuova versione {0}. Vuoi scaricarla?"
        dictEn("UpdateUpToDateTitle") = "No updates available"
        dictIt("UpdateUpToDateTitle") = "Nessun aggiornamento disponibile"
        dictEn("UpdateUpToDateMsg") = "You already have the latest version ({0})."
        dictIt("UpdateUpToDateMsg") = "Stai già utilizzando la versione più recente ({0})."
        ' {0} receives the failure detail.
        dictEn("UpdateFetchErrorMsg") = "Could not check for updates: {0}"
        dictIt("UpdateFetchErrorMsg") = "Impossibile verificare gli aggiornamenti: {0}"

        ' Log di avvio
        dictEn("LogStartup") = "Application startup"
        dictIt("LogStartup") = "Avvio applicazione"
        dictEn("LogAppReady") = "Application ready"
        dictIt("LogAppReady") = "Applicazione pronta"

        ' Tutorial  
        dictEn("MenuTutorial") = "Tutorial..."
        dictIt("MenuTutorial") = "Tutorial..."
        dictEn("TutorialTitle") = "Tutorial"
        dictIt("TutorialTitle") = "Tutorial"
        dictEn("TutorialPrevious") = "Previous"
        dictIt("TutorialPrevious") = "Indietro"
        dictEn("TutorialNext") = "Next"
        dictIt("TutorialNext") = "Next"
        ' TutorialWindow shows this text on its Next button on the last page in place of
        ' TutorialNext.
        dictEn("TutorialStartUsing") = "Start using app"
        dictIt("TutorialStartUsing") = "Inizia ad usare l'app"
        dictEn("TutorialDontShow") = "Don't show at startup"
        dictIt("TutorialDontShow") = "Non mostrare all'avvio"

        ' ---------------------------------------------------------
        ' 4. CONSOLIDAMENTO: Inglese recepisce la Nuova Italiano
        ' ---------------------------------------------------------
        Try
            ' Copies each key that exists only in Italian into English, so English users see the
            ' Italian text for it instead of the raw key. Keys already present in English are left
            ' untouched. Looping over dictIt.Keys while writing to dictEn is allowed because the
            ' dictionary being enumerated is not modified.
            For Each key In dictIt.Keys
                If Not dictEn.ContainsKey(key) Then dictEn(key) = dictIt(key)
            Next
        Catch ex As Exception
            ' The log text itself comes from GetString. By this point LogErrInContext is already
            ' in both tables, so it resolves to translated text.
            LogUtils.Log(String.Format(GetString("LogErrInContext"), "Init") & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Lookup order is the Italian table when Italian is active, then English, then the key itself.
    ''' With currentLang "it", "BtnSave" gives "Salva", a key set only in English gives the English
    ''' text, and an unknown key gives back its own name. A Nothing key makes ContainsKey throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function GetString(key As String) As String
        If currentLang = "it" AndAlso dictIt.ContainsKey(key) Then Return dictIt(key)
        If dictEn.ContainsKey(key) Then Return dictEn(key)
        ' Returning the key keeps the interface readable and makes a missing entry visible as its
        ' identifier.
        Return key
    End Function

End Module
