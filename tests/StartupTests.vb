Imports System.Globalization
Imports System.IO

' Strings and LogUtils hold process-wide state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartupTests
    <Fact>
    Public Sub Startup_LoadsStringsLogsAndClearsLeftoverTempFiles()
        ' Leftover files are seeded first, so the cleanup has whole directories to remove.
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(TempUtils.dragTempDir).FullName, "a.pdf"), "x")
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(TempUtils.tempImagesDir).FullName, "b.png"), "x")

        ' Strings.Init runs before LogUtils.Initialize because the startup entry is looked up as
        ' LogStartup in the loaded strings.
        Strings.Init()
        LogUtils.Initialize()
        TempUtils.CleanupTempOnStartup()

        Assert.Contains(Strings.GetString("LogStartup"), File.ReadAllLines(LogUtils.LogFilePath).Last())
        Assert.False(Directory.Exists(TempUtils.dragTempDir))
        Assert.False(Directory.Exists(TempUtils.tempImagesDir))
    End Sub

    <Fact>
    Public Sub Init_PicksItalianForEveryItalianCultureAndEnglishOtherwise()
        Dim saved = CultureInfo.CurrentUICulture
        Try
            ' it-CH rather than it-IT shows that any Italian culture selects Italian, while de-DE
            ' shows that other languages fall back to English.
            CultureInfo.CurrentUICulture = New CultureInfo("it-CH")
            Strings.Init()
            Assert.Equal("Apri", Strings.GetString("BtnOpen"))
            CultureInfo.CurrentUICulture = New CultureInfo("de-DE")
            Strings.Init()
            Assert.Equal("Open", Strings.GetString("BtnOpen"))
        Finally
            CultureInfo.CurrentUICulture = saved
            ' Init is run again after the culture is restored, so later tests get the strings for
            ' the machine's own language.
            Strings.Init()
        End Try
    End Sub

    <Fact>
    Public Sub GetString_ReturnsAMissingKeyUnchanged()
        Strings.Init()
        ' An unknown key comes back unchanged rather than as null or an exception.
        Assert.Equal("NoSuchKey", Strings.GetString("NoSuchKey"))
    End Sub
End Class
