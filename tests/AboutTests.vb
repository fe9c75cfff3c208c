''' <summary>
''' Checks the About form in English: the contact text types itself out until it ends with the phone
''' line, the version label carries the current year, the email button's failure is logged to
''' app_log.txt, and OK hides the form. Malay is saved back at the end.
''' </summary>
Public Class AboutTests
    <Fact>
    Public Sub AboutTypesTheContactTextInTheCurrentLanguageAndOkCloses()
        DefaultSettings()
        ModLanguage.SaveLanguageSetting("en")
        Dim log As String = Path.Combine(ModUtilities.AppPath, "app_log.txt")
        File.Delete(log)
        Using about As New FrmAbout()
            about.Show()
            Dim info As Label = Field(Of Label)(about, "lblInfo")
            ' Right after Show the text is still short, which shows it is typed out over time
            ' rather than set at once.
            Assert.True(info.Text.Length < 10)
            Assert.True(WaitFor(Function() info.Text.EndsWith("Phone: +000-0000000"), 10000))
            Assert.StartsWith("Programmer: Sample Developer" & vbCrLf & "Website: https://", info.Text)
            Assert.Equal("Version: 1.0.0  |  Updated: " & Date.Now.Year, Field(Of Label)(about, "lblVersion").Text)
            Assert.Equal("Exit", Field(Of Button)(about, "btnOK").Text)
            Click(about, "btnEmail")
            Assert.Contains("OpenUrl Error", File.ReadAllText(log))
            Click(about, "btnOK")
            Assert.False(about.Visible)
        End Using
        ModLanguage.SaveLanguageSetting("ms")
    End Sub
End Class
