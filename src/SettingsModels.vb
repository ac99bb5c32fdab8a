' Defines two user-editable settings records: an XSLT sheet entry and a viewer profile that is
' written to and read back from one comma-separated line.
Imports System.Configuration

''' <summary>Represents a single FatturaPA XSLT sheet entry in the user-editable configuration.</summary>
Public Class FatturaSheetEntry
    Public Property Name As String = ""
    Public Property Xslt As String = ""

    Public Overrides Function ToString() As String
        ' Falls back to the XSLT value when no name is set.
        Return If(String.IsNullOrWhiteSpace(Name), Xslt, Name)
    End Function
End Class

''' <summary>Represents a viewer shortcut-icon profile (a named set of exe + file-type mappings).</summary>
Public Class ViewerProfileEntry
    Public Property Name As String = ""
    Public Property Description As String = ""
    Public Property Extensions As String = ""
    Public Property ViewerExe As String = ""
    Public Property ExtensionsIcon As String = ""
    Public Property Enabled As Boolean = False

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(Name), Description, Name)
    End Function

    Public Function ToConfigLine() As String
        ' No field may contain a comma, because FromConfigLine splits on every comma.
        Return Name & "," & Description & "," & Extensions & "," & ViewerExe & "," & ExtensionsIcon & "," & If(Enabled, "enabled", "disabled")
    End Function

    Public Shared Function FromConfigLine(line As String) As ViewerProfileEntry
        Dim p As String() = line.Split(","c)
        ' Fewer than six parts gives Nothing, and parts after the sixth are ignored. Each field is
        ' trimmed, so "A, B, .pdf, v.exe, i.ico, Enabled" enables the profile, and any other last
        ' value disables it.
        If p.Length < 6 Then Return Nothing
        Return New ViewerProfileEntry() With {
            .Name = p(0).Trim(),
            .Description = p(1).Trim(),
            .Extensions = p(2).Trim(),
            .ViewerExe = p(3).Trim(),
            .ExtensionsIcon = p(4).Trim(),
            .Enabled = p(5).Trim().ToLower() = "enabled"
        }
    End Function
End Class
