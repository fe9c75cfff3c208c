''' <summary>
''' Pins down IniFile's reading and saving rules. Section and key names match regardless of case,
''' and comment, blank, keyless and section-less lines give nothing. A repeated key keeps its last
''' value, and the text after = keeps its leading space. A saved file starts directly with a section
''' header and reads back with empty values intact.
''' </summary>
Public Class IniFileTests
    <Fact>
    Public Sub LoadFollowsTheFileRules()
        Dim p As String = Path.Combine(ModUtilities.AppPath, "rules.ini")
        File.WriteAllText(p, "orphan=1" & vbCrLf & "; comment" & vbCrLf & "# other" & vbCrLf & vbCrLf &
                          "[Remote]" & vbCrLf & "Port = 8181" & vbCrLf & "=nokey" & vbCrLf & "noequals" & vbCrLf &
                          "Token=a" & vbCrLf & "token=b" & vbCrLf)
        Dim ini As New IniFile(p)
        Assert.Equal(" 8181", ini.Read("remote", "PORT", ""))
        Assert.Equal("b", ini.Read("Remote", "Token", ""))
        Assert.Equal("none", ini.Read("Remote", "noequals", "none"))
        Assert.Equal("none", ini.Read("", "orphan", "none"))
        ' A missing file only yields the defaults.
        Assert.Equal("none", New IniFile(p & ".missing").Read("Remote", "Port", "none"))
    End Sub

    <Fact>
    Public Sub SaveWritesEverySectionBackWithoutByteOrderMark()
        Dim p As String = Path.Combine(ModUtilities.AppPath, "saved.ini")
        Dim ini As New IniFile(p)
        ini.Write("A", "x", "1")
        ini.Write("a", "Y", "2")
        ini.Write("B", "z", "")
        ini.Save()
        Assert.Equal(AscW("["c), File.ReadAllBytes(p)(0))
        Dim again As New IniFile(p)
        Assert.Equal("1", again.Read("A", "x", ""))
        Assert.Equal("2", again.Read("A", "y", ""))
        Assert.Equal("", again.Read("B", "z", "default"))
    End Sub
End Class
