Option Strict On
Option Explicit On

Imports System.IO
Public Module TempUtils

    Public tempImagesDir As String = Path.Combine(Path.GetTempPath(), "fxmlviewer_images")
    ' Cartella temporanea usata dal drag & drop
    Public dragTempDir As String = Path.Combine(Path.GetTempPath(), "fxmlviewer_drops")

    ''' <summary>
    ''' Clears leftovers from earlier runs before this run creates new temp files.
    ''' </summary>
    Public Sub CleanupTempOnStartup()
        Try
            SafeDeleteDirectory(dragTempDir)
            SafeDeleteDirectory(tempImagesDir)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "CleanupTempOnStartup") & ex.ToString())
        End Try
    End Sub

    ' ----------- GESTIONE FILE TEMPORANEI -----------

    Public Sub SafeDeleteFile(filePath As String)
        Try
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SafeDeleteFile") & filePath & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Removes only top-level files. A file that cannot be deleted is logged and skipped, and the
    ''' directory then stays in place. A subfolder makes the non-recursive Delete throw, which is
    ''' logged here.
    ''' </summary>
    Public Sub SafeDeleteDirectory(dirPath As String)
        Try
            If Directory.Exists(dirPath) Then
                ' Cancella i file dentro la directory
                For Each filePath As String In Directory.GetFiles(dirPath)
                    SafeDeleteFile(filePath)
                Next
                ' Rimuove la directory se è rimasta vuota
                If Directory.GetFiles(dirPath).Length = 0 Then
                    Directory.Delete(dirPath)
                End If
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "SafeDeleteDirectory") & dirPath & " - " & ex.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Scrive bytes in una directory temporale dedicata, evitando collisioni di nomi.
    ''' </summary>
    ''' <param name="name">Nome di visualizzazione dell'allegato (può includere estensione)</param>
    ''' <param name="bytes">Contenuto binario da scrivere su file</param>
    ''' <returns>Percorso del file scritto, oppure Nothing in caso di errore</returns>
    Public Function CreateTempFileForBytes(name As String, bytes As Byte()) As String
        Try
            ' Crea SEMPRE la cartella se non esiste
            If Not Directory.Exists(dragTempDir) Then
                Directory.CreateDirectory(dragTempDir)
            End If

            ' Usa solo il nome del file, senza eventuali parti di percorso
            Dim fileName = Path.GetFileName(name)
            Dim targetPath = Path.Combine(dragTempDir, fileName)

            ' Evita collisioni: se il file esiste già con lo stesso nome, aggiunge numeri
            Dim n = 1
            ' Picks the first free name. For example, "a.pdf" becomes "a(1).pdf", then "a(2).pdf".
            ' Existing files are never overwritten.
            While File.Exists(targetPath)
                targetPath = Path.Combine(dragTempDir,
                                    Path.GetFileNameWithoutExtension(fileName) &
                                    "(" & n.ToString() & ")" &
                                    Path.GetExtension(fileName))
                n += 1
            End While

            ' An empty name leaves targetPath equal to the folder itself. The write then fails and
            ' the function returns Nothing.
            File.WriteAllBytes(targetPath, bytes)
            Return targetPath
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "CreateTempFileForBytes") & name & " - " & ex.ToString())
            Return Nothing
        End Try
    End Function

End Module
