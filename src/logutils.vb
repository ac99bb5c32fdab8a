Option Explicit On
Imports System.IO

Public Module LogUtils
    ''' <summary>
    ''' The log is capped at 64 KiB, checked after every append.
    ''' </summary>
    Private Const MaxLogBytes As Integer = 65536
    Private logFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "fxmlviewer", "fxmlviewer.log")

    Public ReadOnly Property LogFilePath As String
        Get
            Return logFile
        End Get
    End Property

    Public Sub Initialize()
        Try
            Dim folder = Path.GetDirectoryName(logFile)
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            ' The "s" format gives a sortable yyyy-MM-ddTHH:mm:ss timestamp.
            File.AppendAllText(logFile, DateTime.Now.ToString("s") & " " & Strings.GetString("LogStartup") & Environment.NewLine)
            TrimLog()
        Catch ex As Exception
            'No logging possible the best LOG is one without errors
            Try
                ' Falls back to the temp folder, and any error there is swallowed so logging never
                ' throws to the caller.
                File.AppendAllText(Path.Combine(Path.GetTempPath(), "fxmlviewer.log"), DateTime.Now.ToString("s") & " " & String.Format(Strings.GetString("LogErrInContext"), NameOf(Initialize)) & ex.ToString() & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Appends one timestamped message line and one memory line. Creates the folder on each
    ''' call, so logging works even if Initialize was never run.
    ''' </summary>
    Public Sub Log(msg As String)
        Try
            Dim folder = Path.GetDirectoryName(logFile)
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If

            File.AppendAllText(logFile, DateTime.Now.ToString("s") & " " & msg & Environment.NewLine)

            ' Snapshot memoria fisica e commit (in MB, 1 decimale)
            Dim proc = System.Diagnostics.Process.GetCurrentProcess()
            ' Bytes to MB as a Double. For example, 52428800 / 1048576 = 50.0, which prints as
            ' "50.0".
            Dim wsMB = proc.WorkingSet64 / (1024 * 1024)
            Dim privMB = proc.PrivateMemorySize64 / (1024 * 1024)
            File.AppendAllText(logFile, DateTime.Now.ToString("s") & $" [MEM] WorkingSet={wsMB.ToString("0.0")}MB  Private={privMB.ToString("0.0")}MB" & Environment.NewLine)
            ' Trimming after each append keeps the file bounded.
            TrimLog()
        Catch ex As Exception
            'No logging possible the best LOG is one without errors
            Try
                File.AppendAllText(Path.Combine(Path.GetTempPath(), "fxmlviewer.log"), DateTime.Now.ToString("s") & " " & msg & " " & String.Format(Strings.GetString("LogErrInContext"), NameOf(Log)) & ex.ToString() & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing until the file exceeds MaxLogBytes, then keeps only the tail and rewrites the
    ''' file.
    ''' </summary>
    Private Sub TrimLog()
        Try
            If Not File.Exists(logFile) Then Return
            Dim fi As New FileInfo(logFile)
            If fi.Length <= MaxLogBytes Then Return
            ' keep last MaxLogBytes bytes
            Dim all As Byte() = File.ReadAllBytes(logFile)
            Dim keep As String = System.Text.Encoding.UTF8.GetString(all, all.Length - MaxLogBytes, MaxLogBytes)
            ' Try to trim at line boundary
            Dim idx As Integer = keep.IndexOf(Environment.NewLine)
            If idx >= 0 Then
                keep = keep.Substring(idx + Environment.NewLine.Length)
            End If
            File.WriteAllText(logFile, keep)
        Catch ex As Exception
            'No logging possible the best LOG is one without errors
            Try
                File.AppendAllText(Path.Combine(Path.GetTempPath(), "fxmlviewer.log"), DateTime.Now.ToString("s") & " " & String.Format(Strings.GetString("LogErrInContext"), NameOf(TrimLog)) & ex.ToString() & Environment.NewLine)
            Catch
            End Try
        End Try
    End Sub
End Module
