Imports System.Net.Http
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows

Public Module UpdateCheck

    ' Remote URL that returns the latest available version number as plain text (e.g. "2026.02.15").
    Private Const RemoteVersionUrl As String = "https://apps.vendor.example/versions/fxmlviewer.latest"

    ' URL opened when the user chooses to download the update.
    Private Const DownloadUrl As String = "https://apps.vendor.example/"

    ''' <summary>
    ''' Returns the local application version in format Major.Minor.Build (e.g. "1.1.0").
    ''' </summary>
    Private Function GetAppVersion() As String
        Try
            Dim v = Assembly.GetExecutingAssembly().GetName().Version
            Return $"{v.Major}.{v.Minor}.{v.Build}"
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "GetAppVersion") & ex.ToString())
            ' With "0.0.0", any remote version that has a non-zero part counts as newer.
            Return "0.0.0"
        End Try
    End Function

    ''' <summary>
    ''' Parses a version string (e.g. "2026.02.15") into an array of three integers.
    ''' Returns {0, 0, 0} on parse failure.
    ''' </summary>
    Private Function ParseVersion(v As String) As Integer()
        Try
            Dim parts = v.Trim().Split("."c)
            Dim result(2) As Integer
            ' Only the first three parts are read. Missing or non-numeric parts stay 0, for
            ' example "1.2" gives {1,2,0} and "2026.02.15" gives {2026,2,15}.
            For i = 0 To Math.Min(2, parts.Length - 1)
                Integer.TryParse(parts(i), result(i))
            Next
            Return result
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "ParseVersion") & ex.ToString())
            Return New Integer() {0, 0, 0}
        End Try
    End Function

    ''' <summary>
    ''' Returns True if <paramref name="candidate"/> is a strictly higher version than <paramref name="current"/>.
    ''' </summary>
    Private Function IsNewerVersion(candidate As String, current As String) As Boolean
        Try
            Dim c = ParseVersion(candidate)
            Dim l = ParseVersion(current)
            ' Parts are compared from most to least significant. Equal versions return False,
            ' so only a strictly higher remote version triggers the offer.
            If c(0) <> l(0) Then Return c(0) > l(0)
            If c(1) <> l(1) Then Return c(1) > l(1)
            Return c(2) > l(2)
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "IsNewerVersion") & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Random sampling check.
    ''' Returns True roughly once every <paramref name="x"/> calls.
    ''' For X = 10, the probability that the startup update check is performed is exactly 10%.
    ''' </summary>
    Private Function Chance_OneOfX(x As Integer) As Boolean
        ' An x of 1 or less always returns True.
        If x <= 1 Then Return True
        Dim rnd As New Random()
        ' Next's upper bound is exclusive, so this picks from 1 to x and matches once in x.
        Return rnd.Next(1, x + 1) = 1
    End Function

    ''' <summary>
    ''' Checks for a newer version of the application.
    ''' </summary>
    ''' <param name="force">
    ''' When True (manual check from menu) the 10% random sampling is skipped,
    ''' the version check always goes through, and the user always sees feedback:
    ''' either the download offer (new version) or an "already up to date" message.
    ''' When False (automatic startup check) the 10% sampling is applied to avoid
    ''' hammering the server on every launch.
    ''' </param>
    ''' <returns>True if an update is available.</returns>
    Public Async Function CheckForUpdatesAsync(Optional force As Boolean = False) As Task(Of Boolean)
        Try
            ' 10% chance only for automatic startup checks (bypassed for manual checks)
            If Not force AndAlso Not Chance_OneOfX(10) Then
                LogUtils.Log("Update: startup check skipped (sampling)")
                Return False
            End If

            Dim localVersion = GetAppVersion()
            Dim remoteVersion As String = String.Empty

            Try
                Dim handler As New HttpClientHandler
                ' Certificates with no policy errors are accepted. On any error the chain
                ' subjects are logged and the certificate is rejected, so the request throws
                ' into the catch below.
                handler.ServerCertificateCustomValidationCallback =
                Function(msg, cert, chain, errors)
                    If errors = Net.Security.SslPolicyErrors.None Then Return True
                    LogUtils.Log("Update: SSL Policy Error - " & errors.ToString())
                    If chain IsNot Nothing Then
                        For Each status In chain.ChainElements
                            LogUtils.Log("Update: Cert Subject: " & status.Certificate.Subject)
                        Next
                    End If
                    Return False
                End Function

                Using client As New HttpClient(handler)
                    ' A timeout also surfaces as an exception in the catch below.
                    client.Timeout = TimeSpan.FromSeconds(10)
                    ' Trimming removes trailing newlines from the plain-text response before
                    ' parsing.
                    remoteVersion = (Await client.GetStringAsync(RemoteVersionUrl)).Trim()
                End Using
            Catch ex As Exception
                ' Log more detailed info for connection failures
                LogUtils.Log("Update: could not fetch remote version: " & ex.Message)
                If ex.InnerException IsNot Nothing Then
                    LogUtils.Log("Update: inner exception: " & ex.InnerException.Message)
                    If ex.InnerException.InnerException IsNot Nothing Then
                        LogUtils.Log("Update: nested inner exception: " & ex.InnerException.InnerException.Message)
                    End If
                End If
                LogUtils.Log("Update: full stack: " & ex.ToString())

                ' Only manual checks show fetch errors. Automatic checks leave them only in
                ' the log.
                If force Then
                    MessageBox.Show(String.Format(Strings.GetString("UpdateFetchErrorMsg"), ex.Message),
                                    Strings.GetString("UpdateAvailableTitle"),
                                    MessageBoxButton.OK, MessageBoxImage.Warning)
                End If
                Return False
            End Try

            LogUtils.Log($"Update: local={localVersion} remote={remoteVersion}")

            ' A remote reply that does not parse becomes 0.0.0 and is never newer.
            If IsNewerVersion(remoteVersion, localVersion) Then
                LogUtils.Log("Update: new version found, showing dialog")

                Dim msg = String.Format(Strings.GetString("UpdateAvailableMsg"), remoteVersion)
                Dim title = Strings.GetString("UpdateAvailableTitle")
                Dim result = MessageBox.Show(msg, title, MessageBoxButton.YesNo, MessageBoxImage.Information)

                If result = MessageBoxResult.Yes Then
                    LogUtils.Log("Update: user accepted, opening download URL: " & DownloadUrl)
                    Try
                        ' On .NET 8 UseShellExecute defaults to False, and a URL only opens in
                        ' the default browser when it is True.
                        Dim psi As New ProcessStartInfo(DownloadUrl) With {.UseShellExecute = True}
                        Process.Start(psi)
                    Catch ex As Exception
                        LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "CheckForUpdatesAsync") & ex.ToString())
                    End Try
                Else
                    LogUtils.Log("Update: user declined download")
                End If
                ' True means an update exists, whether the user accepted the download or
                ' declined it.
                Return True
            Else
                ' For manual checks give the user feedback even when already up to date
                If force Then
                    LogUtils.Log("Update: already up to date, showing info dialog (manual check)")
                    Dim upToDateMsg = String.Format(Strings.GetString("UpdateUpToDateMsg"), localVersion)
                    Dim upToDateTitle = Strings.GetString("UpdateUpToDateTitle")
                    MessageBox.Show(upToDateMsg, upToDateTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End If
                Return False
            End If
        Catch ex As Exception
            LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), "CheckForUpdatesAsync") & ex.ToString())
            ' Any other failure is logged and reported as no update, so callers never get an
            ' exception from this method.
            Return False
        End Try
    End Function

End Module
