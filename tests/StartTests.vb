''' <summary>
''' Checks how start-up files are rebuilt. The language and config files are deleted and the monitor
''' file is left holding only LastMonitor=3; EnsureExternalFiles must then show one message naming
''' just the two rebuilt files. The rebuilt language file selects Malay and carries Malay and
''' English texts, including the keys the controller and the remote dialog read. The config file has
''' the remote server off on port 8181. The existing monitor file is left as it was, the Thumbnails
''' folder exists, and DefaultSettings afterwards writes AdvanceMode ppt.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub EnsureExternalFilesRebuildsOnlyTheMissingFilesAndNamesThem()
        DefaultSettings()
        File.Delete(ModConfig.LangFile())
        File.Delete(ModConfig.ConfigFile())
        File.WriteAllText(ModConfig.MonitorFile(), "[Settings]" & vbCrLf & "LastMonitor=3" & vbCrLf)
        Using d As New Dialogs()
            ModConfig.EnsureExternalFiles()
            Dim message As String = d.Messages.Single()
            Assert.Contains("- language.ini", message)
            Assert.Contains("- config.ini", message)
            Assert.DoesNotContain("monitor_config.ini", message)
        End Using
        Dim lang As New IniFile(ModConfig.LangFile())
        Assert.Equal("ms", lang.Read("Settings", "lang", ""))
        Assert.Equal("Buka PowerPoint", lang.Read("ms", "cmdOpenPowerPoint", ""))
        Assert.Equal("Open PowerPoint", lang.Read("en", "cmdOpenPowerPoint", ""))
        ' The keys that the controller and the remote dialog read.
        For Each key In {"lblSettingSlide", "lblSlideIndex", "lblStatusPrefix", "cmdTutup", "rbModePpt"}
            Assert.NotEqual("", lang.Read("ms", key, ""))
            Assert.NotEqual("", lang.Read("en", key, ""))
        Next
        Dim config As New IniFile(ModConfig.ConfigFile())
        Assert.Equal("0", config.Read("Remote", "Enable", ""))
        Assert.Equal("8181", config.Read("Remote", "Port", ""))
        Dim monitor As New IniFile(ModConfig.MonitorFile())
        Assert.Equal("3", monitor.Read("Settings", "LastMonitor", ""))
        Assert.Equal("", monitor.Read("Settings", "EnableSound", ""))
        Assert.True(Directory.Exists(Path.Combine(ModUtilities.AppPath, "Thumbnails")))
        DefaultSettings()
        Assert.Equal("ppt", New IniFile(ModConfig.MonitorFile()).Read("Settings", "AdvanceMode", ""))
    End Sub
End Class
