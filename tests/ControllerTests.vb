''' <summary>
''' Drives the slide-show controller end to end through the Deck helpers. Each test gets a new
''' controller and opens the four-slide deck where it needs to. It then presses buttons or sets
''' fields, found by name, and checks the status label, the slide buttons, the notes, the preview
''' and the saved settings. The constructor resets settings first, and Dispose closes whatever
''' controller the test left in ctrl.
''' </summary>
Public Class ControllerTests
    Implements IDisposable

    Private ctrl As FrmPptCtrl

    Public Sub New()
        DefaultSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If ctrl IsNot Nothing Then Deck.Close(ctrl)
    End Sub

    ''' <summary>
    ''' The controller's private list of slide buttons in slide order, read by field name, so index
    ''' 2 is slide 3.
    ''' </summary>
    Private ReadOnly Property SlideButtons As List(Of Button)
        Get
            Return Field(Of List(Of Button))(ctrl, "slideButtons")
        End Get
    End Property

    ''' <summary>
    ''' JPEG files in the Thumbnails folder under the application path; tests use them to see
    ''' whether slide images were written or deleted.
    ''' </summary>
    Private Shared Function Thumbnails() As String()
        Return Directory.GetFiles(Path.Combine(ModUtilities.AppPath, "Thumbnails"), "*.jpg")
    End Function

    <Fact>
    Public Sub OpenListsTheSlidesWithTheirStatusNotesAndPreview()
        ctrl = Deck.Opened()
        Assert.Equal(4, SlideButtons.Where(Function(b) b.Visible).Count())
        ' Slide 3 is the hidden slide in the deck, so its button is red while slide 2's is not.
        Assert.Equal(Color.Red, SlideButtons(2).ForeColor)
        Assert.NotEqual(Color.Red, SlideButtons(1).ForeColor)
        Assert.Equal("Slide 4", SlideButtons(3).Text)
        ' Status gives the file name, then the current and total slide numbers, here 1 of 4 right
        ' after opening.
        Assert.Equal("Nama Fail: deck.pptx" & vbCrLf & "Slide: 1 - 4", Status(ctrl))
        Dim statusLines As String() = Field(Of TextBox)(ctrl, "txtSlideStatus").Lines
        ' Each status line starts with its slide number: slide 3 reads as hidden and slide 4 as
        ' shown.
        Assert.Equal("[3]Status: Slide SEMBUNYI*", statusLines(2))
        Assert.Equal("[4]Status: Slide TAMPIL", statusLines(3))
        Dim notes As String() = Field(Of TextBox)(ctrl, "txtSlideNotes").Lines
        ' Only slides 1 and 2 have notes pages, so slide 3 gets the none marker.
        Assert.Equal("[2]Nota:Notes of slide 2", notes(1))
        Assert.Equal("[3]Nota: (tiada)", notes(2))
        Assert.NotNull(Field(Of PictureBox)(ctrl, "picPreview").Image)
        Assert.Equal("Seterusnya [1]", Field(Of Button)(ctrl, "btnNext").Text)
    End Sub

    <Fact>
    Public Sub WithoutPowerPointTheShellOpensTheFileAndAMessageSaysSo()
        Dim log As String = Path.Combine(ModUtilities.AppPath, "app_log.txt")
        File.Delete(log)
        ctrl = Deck.NewController()
        ' Moving this assembly aside makes starting PowerPoint fail; the Finally puts it back so
        ' later tests can still open the deck.
        Dim standIn As String = Path.Combine(ModUtilities.AppPath, "PowerPoint.StandIn.dll")
        File.Move(standIn, standIn & ".off")
        Try
            Using d As New Dialogs With {.FileToOpen = Deck.Write()}
                Click(ctrl, "btnOpen")
                Assert.Contains(ModLanguage.T("msgCannotStartPPT"), d.Messages.Single())
            End Using
        Finally
            File.Move(standIn & ".off", standIn)
        End Try
        ' The log gets an OpenDocument entry, showing the file went to the shell, and the
        ' controller stays empty.
        Assert.Contains("OpenDocument", File.ReadAllText(log))
        Assert.Equal(ModLanguage.T("lblStatusEmpty"), Status(ctrl))
    End Sub

    <Fact>
    Public Sub NextAndBackStayWithinTheVisibleSlidesAndCloseClearsAll()
        ctrl = Deck.Opened()
        ' From slide 1, three Next presses go to 2, then to 4 skipping hidden slide 3, then stay
        ' at 4 because Loop is off.
        For i As Integer = 1 To 3
            Click(ctrl, "btnNext")
        Next
        Assert.EndsWith("Slide: 4 - 4", Status(ctrl))
        ' The test expects no preview image on slide 4, the slide that holds the video.
        Assert.Null(Field(Of PictureBox)(ctrl, "picPreview").Image)
        ' Back also skips slide 3: 4 goes to 2, then 2 to 1, and a further press stays at 1.
        Click(ctrl, "btnPrev")
        Assert.EndsWith("Slide: 2 - 4", Status(ctrl))
        Click(ctrl, "btnPrev")
        Click(ctrl, "btnPrev")
        Assert.EndsWith("Slide: 1 - 4", Status(ctrl))
        ' A slide button jumps straight to its slide even when that slide is hidden.
        SlideButtons(2).PerformClick()
        Assert.EndsWith("Slide: 3 - 4", Status(ctrl))
        Click(ctrl, "btnClosePPTX")
        Assert.Equal(ModLanguage.T("lblStatusEmpty"), Status(ctrl))
        Assert.Empty(SlideButtons.Where(Function(b) b.Visible))
        Assert.Equal("", Field(Of TextBox)(ctrl, "txtSlideNotes").Text)
        Assert.Empty(Thumbnails())
        ' Next is forced on after closing, so the click reaches the no-presentation check and
        ' shows its message.
        Using d As New Dialogs()
            Field(Of Button)(ctrl, "btnNext").Enabled = True
            Click(ctrl, "btnNext")
            Assert.Equal(ModLanguage.T("msgNoPresentation"), d.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub EscapeClosesTheControllerAndDeletesTheThumbnails()
        ctrl = Deck.Opened()
        Click(ctrl, "btnNext")
        Assert.NotEmpty(Thumbnails())
        ' OnKeyDown is protected, so Escape is delivered through reflection rather than as a real
        ' key press.
        ctrl.GetType().GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(ctrl, {New KeyEventArgs(Keys.Escape)})
        Assert.True(ctrl.IsDisposed)
        Assert.Empty(Thumbnails())
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndComeBackInTheNextController()
        Dim sounds As String = Path.Combine(ModUtilities.AppPath, "sounds")
        ' A second sound file gives the combo box at least two entries, so 1 minus the index flips
        ' the choice between 0 and 1.
        File.WriteAllBytes(Path.Combine(sounds, "a.wav"), {0})
        ctrl = Deck.NewController()
        Dim sound As ComboBox = Field(Of ComboBox)(ctrl, "cmbSoundFile")
        Assert.Contains("notifications.wav", sound.Items.Cast(Of String)())
        Field(Of CheckBox)(ctrl, "chkSound").Checked = False
        Field(Of RadioButton)(ctrl, "rbModeApp").Checked = True
        Field(Of CheckBox)(ctrl, "chkLoop").Checked = True
        Field(Of NumericUpDown)(ctrl, "numAdvanceTime").Value = 7
        sound.SelectedIndex = 1 - sound.SelectedIndex
        Dim chosen As String = CStr(sound.SelectedItem)
        Click(ctrl, "btnTestSound")
        ' By now the monitor ini holds every changed setting: sound off as 0, mode app, loop 1,
        ' advance time 7 and the chosen file.
        Dim ini As New IniFile(ModConfig.MonitorFile())
        Assert.Equal({"0", "app", "1", "7", chosen},
                     {"EnableSound", "AdvanceMode", "Loop", "AdvanceTime", "SoundFile"}.Select(Function(k) ini.Read("Settings", k, "")))
        Deck.Close(ctrl)
        ' A new controller, made after the old one is closed, reads the same values back.
        ctrl = Deck.NewController()
        Assert.False(Field(Of CheckBox)(ctrl, "chkSound").Checked)
        Assert.True(Field(Of RadioButton)(ctrl, "rbModeApp").Checked)
        Assert.True(Field(Of CheckBox)(ctrl, "chkLoop").Checked)
        Assert.Equal(7D, Field(Of NumericUpDown)(ctrl, "numAdvanceTime").Value)
        Assert.Equal(chosen, Field(Of ComboBox)(ctrl, "cmbSoundFile").SelectedItem)
    End Sub

    <Fact>
    Public Sub AppModeAdvancesOnItsOwnAndLoopsOnlyWithLoopOn()
        ctrl = Deck.Opened()
        ' At one second per slide in app mode, the show reaches slide 4 from slide 1 through slide
        ' 2 within the wait.
        Field(Of NumericUpDown)(ctrl, "numAdvanceTime").Value = 1
        Field(Of RadioButton)(ctrl, "rbModeApp").Checked = True
        Assert.True(WaitFor(Function() Status(ctrl).EndsWith("4 - 4"), 8000))
        ' Another 2.5 seconds still leaves it on 4, because nothing follows the last visible slide
        ' without Loop; turning Loop on wraps the show to 1.
        Pump(2500)
        Assert.EndsWith("4 - 4", Status(ctrl))
        Field(Of CheckBox)(ctrl, "chkLoop").Checked = True
        Assert.True(WaitFor(Function() Status(ctrl).EndsWith("1 - 4"), 4000))
    End Sub

    <Fact>
    Public Sub PptModeFollowsTheSlideShowsOwnPosition()
        ctrl = Deck.Opened()
        ' The controller's own presentation object, used late-bound to move the running show the
        ' way PowerPoint itself would.
        Dim pres As Object = Field(Of Object)(ctrl, "pptPres")
        pres.SlideShowWindow.View.GotoSlide(2)
        ' In PowerPoint mode the controller follows the show's position within a few seconds and
        ' refreshes the preview.
        Assert.True(WaitFor(Function() Status(ctrl).EndsWith("2 - 4"), 3000))
        Assert.NotNull(Field(Of PictureBox)(ctrl, "picPreview").Image)
    End Sub

    <Fact>
    Public Sub TheClockReadsInMalayOrEnglish()
        Dim now As Date = Date.Now
        ctrl = Deck.NewController()
        Dim clock As Label = Field(Of Label)(ctrl, "lblTarikh")
        ' The array is indexed by DayOfWeek, where Sunday is 0, so AHAD comes first.
        Dim malayDays As String() = {"AHAD", "ISNIN", "SELASA", "RABU", "KHAMIS", "JUMAAT", "SABTU"}
        Assert.StartsWith(malayDays(now.DayOfWeek) & ", " & now.Day & " ", clock.Text)
        Assert.Contains(" " & now.Year & "  -  ", clock.Text)
        ' Changing LangCode and calling RefreshLanguage rewrites the clock with en-US day and
        ' month names and relabels the buttons.
        ModLanguage.LangCode = "en"
        ctrl.RefreshLanguage()
        Dim english As New Globalization.CultureInfo("en-US")
        Assert.StartsWith(now.ToString("dddd", english) & ", " & now.Day & " " & now.ToString("MMMM", english), clock.Text)
        Assert.Equal("Open PowerPoint", Field(Of Button)(ctrl, "btnOpen").Text)
    End Sub

    <Fact>
    Public Sub JoystickButtonsActOncePerPress()
        ' Points joystick input at JoystickFile; the Finally clears the variable so other tests
        ' see no joystick.
        Environment.SetEnvironmentVariable("WINMM_JOYSTICK", JoystickFile)
        Try
            ctrl = Deck.Opened()
            ' Each press writes both axes as 100 followed by the given button bits.
            Dim press = Sub(buttons As Integer) Joystick("100 100 " & buttons)
            ' Holding button 1 across two reads advances only once, from 1 to 2. Releasing with 0
            ' and pressing again moves on to 4.
            press(1)
            press(1)
            Assert.EndsWith("2 - 4", Status(ctrl))
            press(0)
            press(1)
            Assert.EndsWith("4 - 4", Status(ctrl))
            ' Bit 2 goes back from 4 to 2, bit 4 turns sound off and bit 8 turns Loop on.
            press(2)
            Assert.EndsWith("2 - 4", Status(ctrl))
            press(4)
            Assert.False(Field(Of CheckBox)(ctrl, "chkSound").Checked)
            press(8)
            Assert.True(Field(Of CheckBox)(ctrl, "chkLoop").Checked)
            ' With both axes at 0, button 1 is ignored and the show stays on slide 2.
            Joystick("0 0 1")
            Assert.EndsWith("2 - 4", Status(ctrl))
        Finally
            Environment.SetEnvironmentVariable("WINMM_JOYSTICK", Nothing)
        End Try
    End Sub
End Class
