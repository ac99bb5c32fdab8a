Option Strict On
Option Explicit On

Public Module LogUtils

    Public ReadOnly Property LogFile As String
        Get
            ' Recomputed on every call from the temp folder and the configured name, so a settings
            ' change takes effect on the next write.
            Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), AppSettings.Default.LogFile)
        End Get
    End Property

    ''' <summary>
    ''' Appends one timestamped message line and one memory line. Any failure is swallowed so that
    ''' logging can never break the caller.
    ''' </summary>
    Public Sub Log(message As String)
        Try  ' <--- Inizio blocco protetto
            Dim stamp = DateTime.Now.ToString().Split("."c),
                sw As System.IO.StreamWriter
            sw = System.IO.File.AppendText(LogFile)
            sw.WriteLine($"[{stamp(0)}] {message}")

            ' Snapshot memoria fisica e commit (in MB, 1 decimale)
            Dim proc = System.Diagnostics.Process.GetCurrentProcess()
            ' Bytes to MB as a Double. For example, 52428800 / 1048576 = 50.0, which prints as
            ' "50.0".
            Dim wsMB = proc.WorkingSet64 / (1024 * 1024)
            Dim privMB = proc.PrivateMemorySize64 / (1024 * 1024)
            sw.WriteLine(
            $"[{stamp(0)}] [MEM] WorkingSet={wsMB.ToString("0.0")}MB  Private={privMB.ToString("0.0")}MB")

            sw.Flush()
            sw.Close()
        Catch
            ' Impossibile scrivere il log: non fare nulla, non lanciare eccezioni.
        End Try
    End Sub

End Module
