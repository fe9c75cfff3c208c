''' <summary>
''' Covers ModLanguage's lookups and its saved setting. T falls back to the key for an unknown key
''' and to Malay for an unknown language, and TFormat fills only numbered placeholders. A saved
''' language that isn't supported loads back as ms, and tests set the shared LangCode back to ms.
''' </summary>
Public Class LanguageTests
    Public Sub New()
        DefaultSettings()
    End Sub

    <Fact>
    Public Sub TReadsTheCurrentLanguageAndFallsBackToTheKey()
        Assert.Equal("Seterusnya", ModLanguage.T("cmdNext"))
        ModLanguage.LangCode = "en"
        Assert.Equal("Next", ModLanguage.T("cmdNext"))
        Assert.Equal("noSuchKey", ModLanguage.T("noSuchKey"))
        ModLanguage.LangCode = "fr"
        Assert.Equal("Seterusnya", ModLanguage.T("cmdNext"))
        ModLanguage.LangCode = "ms"
    End Sub

    <Fact>
    Public Sub TFormatReplacesNumberedPlaceholdersOnly()
        Assert.Equal("Balik [7]", ModLanguage.TFormat("cmdPrevBracket", 7))
        Assert.Equal("Slide 3", ModLanguage.TFormat("lblSlideIndex", 3, "unused"))
        ' A Nothing argument fills the placeholder with nothing, and with no arguments {0} stays
        ' as written.
        Assert.Equal("Balik []", ModLanguage.TFormat("cmdPrevBracket", New Object() {Nothing}))
        Assert.Equal("Balik [{0}]", ModLanguage.TFormat("cmdPrevBracket"))
    End Sub

    <Fact>
    Public Sub TheLanguageIsSavedAndLoadedBack()
        ModLanguage.SaveLanguageSetting("en")
        Assert.Equal("en", New IniFile(ModConfig.LangFile()).Read("Settings", "lang", ""))
        ModLanguage.LangCode = "ms"
        Assert.Equal("en", ModLanguage.LoadLanguageSetting())
        Assert.Equal("en", ModLanguage.LangCode)
        ModLanguage.SaveLanguageSetting("de")
        Assert.Equal("ms", ModLanguage.LoadLanguageSetting())
        Assert.Equal("ms", ModLanguage.LangCode)
    End Sub
End Class
