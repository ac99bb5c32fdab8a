''' <summary>
''' Checks that Save really persists to the user store. Four settings of different types are changed
''' on the shared Default and saved, then read back through a separate new instance. The Finally
''' block puts back the earlier values and saves again, so the user's real settings survive the
''' test.
''' </summary>
Public Class AppSettingsTests
    <Fact>
    Public Sub Save_ValuesComeBackInAFreshInstance()
        Dim cfg = AppSettings.Default
        Dim saved = (cfg.Theme, cfg.SelectedXslSheet, cfg.WindowWidth, cfg.DontShowTutorial)
        Try
            cfg.Theme = "dark"
            cfg.SelectedXslSheet = "fepa.xsl"
            cfg.WindowWidth = 812.5
            cfg.DontShowTutorial = True
            cfg.Save()

            Dim fresh As New AppSettings()
            Assert.Equal("dark", fresh.Theme)
            Assert.Equal("fepa.xsl", fresh.SelectedXslSheet)
            Assert.Equal(812.5, fresh.WindowWidth)
            Assert.True(fresh.DontShowTutorial)
        Finally
            cfg.Theme = saved.Theme
            cfg.SelectedXslSheet = saved.SelectedXslSheet
            cfg.WindowWidth = saved.WindowWidth
            cfg.DontShowTutorial = saved.DontShowTutorial
            cfg.Save()
        End Try
    End Sub
End Class
