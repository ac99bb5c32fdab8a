' Registers .xml files under the current user's Software\Classes so the shell opens them with the
' running executable. EnsureFileAssociations resolves the process path, tries to load localized
' strings, and then passes the extension, a fixed ProgId, a localized description and the path to
' RegisterExt. RegisterExt writes four default values in order: extension to ProgId, ProgId
' description, open command, then icon. Each value is written only when it differs, so repeated
' runs leave matching values untouched. Failures are logged and reported as False rather than
' thrown.
Option Strict On
Option Explicit On

Imports Microsoft.Win32

Module FileAssociations
    ''' <summary>
    ''' Registers the running executable (on .NET 8 the assembly's Location is the .dll, which the
    ''' shell cannot start). Returns False when there is no such path, so nothing is registered
    ''' with an empty command path.
    ''' </summary>
    Public Function EnsureFileAssociations() As Boolean
        Try
            Dim exePath As String = Environment.ProcessPath
            If String.IsNullOrEmpty(exePath) Then Return False

            Try
                ' A failure here is only logged, so registration still goes ahead.
                Strings.Init()
            Catch ex As Exception
                LogUtils.Log(String.Format(Strings.GetString("LogErrInContext"), NameOf(EnsureFileAssociations)) & ex.ToString())
            End Try

            Dim desc As String = Strings.GetString("AssocXml")
            Return RegisterExt(".xml", "fxmlviewer.XMLfile", desc, exePath)
        Catch ex As Exception
            LogUtils.Log(Strings.GetString("LogErrFileAssoc") & ex.ToString())
            Return False
        End Try
    End Function

    Private Function RegisterExt(ext As String, progId As String, friendlyName As String, exePath As String) As Boolean
        Try
            ' Associate extension with ProgId
            Using keyExt = Registry.CurrentUser.CreateSubKey("Software\\Classes\\" & ext)
                ' Any early Return False leaves the keys written by earlier steps in place.
                If keyExt Is Nothing Then Return False
                ' Convert.ToString turns a missing default value into an empty string, so a
                ' freshly created key compares unequal and gets written.
                Dim cur = Convert.ToString(keyExt.GetValue(String.Empty))
                If cur <> progId Then
                    keyExt.SetValue(String.Empty, progId, RegistryValueKind.String)
                End If
            End Using

            'Create ProgId key
            Using keyProg = Registry.CurrentUser.CreateSubKey("Software\\Classes\\" & progId)
                If keyProg Is Nothing Then Return False
                Dim curProg = Convert.ToString(keyProg.GetValue(String.Empty))
                If curProg <> friendlyName Then
                    keyProg.SetValue(String.Empty, friendlyName, RegistryValueKind.String)
                End If
            End Using

            ' Set Command Open
            Using keyCommand = Registry.CurrentUser.CreateSubKey("Software\\Classes\\" & progId & "\\shell\\open\\command")
                If keyCommand Is Nothing Then Return False
                ' For exePath C:\App\viewer.exe this gives "C:\App\viewer.exe" "%1". Quoting both
                ' parts keeps paths with spaces intact, and the shell puts the opened file in
                ' place of %1.
                Dim cmd As String = $"""{exePath}"" ""%1"""
                Dim curCmd = Convert.ToString(keyCommand.GetValue(String.Empty))
                If curCmd <> cmd Then
                    keyCommand.SetValue(String.Empty, cmd, RegistryValueKind.String)
                End If
            End Using

            'Set DefaultIcon to the EXE icon
            Using keyIcon = Registry.CurrentUser.CreateSubKey("Software\\Classes\\" & progId & "\\DefaultIcon")
                If keyIcon Is Nothing Then Return False
                ' The ",0" suffix selects the first icon resource inside the executable.
                Dim iconVal As String = exePath & ",0"
                Dim curIcon = Convert.ToString(keyIcon.GetValue(String.Empty))
                If curIcon <> iconVal Then
                    keyIcon.SetValue(String.Empty, iconVal, RegistryValueKind.String)
                End If
            End Using

            Return True
        Catch ex As Exception
            LogUtils.Log(Strings.GetString("LogErrFileAssoc") & ex.ToString())
            Return False
        End Try
    End Function
End Module
