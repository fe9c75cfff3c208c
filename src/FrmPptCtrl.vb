' Runs a full-screen WinForms controller that opens a PowerPoint file through late-bound COM
' automation, starts its slide show and steers it from on-screen buttons, a polled joystick, a
' one-second timer and commands that arrive through ModRemoteServer. Navigation goes through
' GotoSlide or the show's Next and Previous, then through SetCurrentSlide, which clamps the
' number, refreshes captions and buttons and broadcasts a JSON status; ExportCurrentSlidePreview
' then shows a cached JPEG thumbnail. The shared state is the presentation in pptPres, the cached
' currentSlideNumber used when the live show cannot be read, and _notesCache, which is filled once
' per opened file. Settings are read from the INI file by SettingsLoad and written back by each
' control's change handler, which _initializing silences while loading.
Imports System.Text.Json

Public Class FrmPptCtrl

    ''' <summary>
    ''' Holds one slide's row from ReadNotesAndStatusInner: Idx is the 1-based SlideIndex, Hidden
    ''' mirrors the slide's hidden flag and NotesText is the first text found on its notes page, or
    ''' an empty string.
    ''' </summary>
    Private Class NoteEntry
        Public Idx As Integer
        Public Hidden As Boolean
        Public NotesText As String
    End Class

    ''' <summary>
    ''' Both PowerPoint objects are held as Object and used late-bound, so member calls resolve at
    ''' run time and a failing call surfaces as an exception; that is why most calls below sit
    ''' inside Try. pptApp is kept across files, while ClosePresentation clears pptPres.
    ''' </summary>
    Private pptApp As Object = Nothing
    Private pptPres As Object = Nothing
    ''' <summary>
    ''' Last known 1-based slide number. GetCurrentSlideIndex falls back to it whenever the live
    ''' slide show cannot be read, and 0 means no slide is selected.
    ''' </summary>
    Private currentSlideNumber As Integer = 0
    ''' <summary>
    ''' Set while GetOrLaunchPowerPoint runs. The DoEvents calls during the launch let clicks
    ''' through, and this flag makes a second Open click or a nested launch return at once.
    ''' </summary>
    Private pptLaunching As Boolean = False

    ''' <summary>
    ''' Pool of slide buttons that only grows. Button i (0-based, stored in Tag) stands for slide i
    ''' + 1, and visibility decides which buttons are in use.
    ''' </summary>
    Private slideButtons As New List(Of Button)
    ''' <summary>
    ''' Previous pressed state of each of the 14 joystick buttons tested in timerJoystick_Tick, used
    ''' so that an action fires only on the press edge.
    ''' </summary>
    Private lastButtonState() As Boolean = New Boolean(13) {}
    Private lastConnected As Boolean = False
    ''' <summary>
    ''' Time of the last automatic advance. DateTime.MinValue means the countdown has not started,
    ''' which keeps timerClock_Tick from advancing until a file has been opened.
    ''' </summary>
    Private _autoAdvanceLast As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Per-slide notes and hidden flags for the open file. ReadNotesAndStatusInner rebuilds it, and
    ''' rendering, button marking and status pushes read it.
    ''' </summary>
    Private _notesCache As New List(Of NoteEntry)
    Private Const THUMBNAIL_DIR As String = "Thumbnails"
    Private Const CONFIG_FILE As String = "monitor_config.ini"
    ''' <summary>
    ''' COM HRESULT that ReadNotesAndStatus treats as a busy server worth retrying.
    ''' </summary>
    Private Const RPC_E_CALL_REJECTED As Integer = -2147418111
    ''' <summary>
    ''' Stays True until OnLoad finishes, so the values applied by SettingsLoad do not fire the
    ''' change handlers that would write the same values back to the INI file.
    ''' </summary>
    Private _initializing As Boolean = True

    Public Sub New()
        Me.InitializeUi()
    End Sub

    ''' <summary>
    ''' Builds the whole interface in code: a 400-pixel left panel with preview, navigation and
    ''' settings at fixed positions, and a filling main panel with the clock, the slide button grid
    ''' and two read-only boxes for per-slide status and notes.
    ''' </summary>
    Private Sub InitializeUi()
        Me.Text = ModLanguage.T("titleController")
        Me.FormBorderStyle = FormBorderStyle.None
        Me.WindowState = FormWindowState.Maximized
        Me.KeyPreview = True
        Me.BackColor = ModTheme.BackColor

        ' Shifts every control in the left panel 10 pixels up; each Top below is written as its
        ' layout position plus this offset.
        Const TOP_ADJ As Integer = -10

        Dim pnlLeft As New Panel() With {
            .Dock = DockStyle.Left,
            .Width = 400,
            .BackColor = ModTheme.PanelColor,
            .Padding = New Padding(10)
        }

        picPreview = New PictureBox() With {
            .Left = 12, .Top = 12 + TOP_ADJ, .Width = 376, .Height = 210,
            .BackColor = Color.Black,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BorderStyle = BorderStyle.FixedSingle
        }

        lblCurrentSlide = New Label() With {
            .Left = 12, .Top = 236 + TOP_ADJ, .Width = 376, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }

        btnOpen = ModTheme.AccentButton(ModLanguage.T("cmdOpenPowerPoint"))
        btnOpen.Left = 12 : btnOpen.Top = 274 + TOP_ADJ : btnOpen.Width = 184 : btnOpen.Height = 44
        btnOpen.IconImage = ModTheme.LoadIcon("open-folder.png")

        btnClosePPTX = ModTheme.NeutralButton(ModLanguage.T("cmdClosePPTX"))
        btnClosePPTX.Left = 204 : btnClosePPTX.Top = 274 + TOP_ADJ : btnClosePPTX.Width = 184 : btnClosePPTX.Height = 44
        btnClosePPTX.IconImage = ModTheme.LoadIcon("folder.png")

        btnPrev = ModTheme.NeutralButton(ModLanguage.T("cmdPrev"))
        btnPrev.Left = 12 : btnPrev.Top = 332 + TOP_ADJ : btnPrev.Width = 184 : btnPrev.Height = 52
        btnPrev.IconImage = ModTheme.LoadIcon("previous.png")

        btnNext = ModTheme.AccentButton(ModLanguage.T("cmdNext"))
        btnNext.Left = 204 : btnNext.Top = 332 + TOP_ADJ : btnNext.Width = 184 : btnNext.Height = 52
        btnNext.IconImage = ModTheme.LoadIcon("next.png")

        lblSettingSlide = New Label() With {
            .Text = ModLanguage.T("lblSettingSlide"),
            .Left = 12, .Top = 402 + TOP_ADJ, .Width = 376, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 10, FontStyle.Bold)
        }

        chkSound = New CheckBox() With {
            .Text = ModLanguage.T("chkSound"),
            .Left = 12, .Top = 448 + TOP_ADJ, .Width = 376,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 10)
        }
        rbModePpt = New RadioButton() With {
            .Text = ModLanguage.T("rbModePpt"),
            .Left = 12, .Top = 478 + TOP_ADJ, .Width = 376, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 9)
        }
        rbModeApp = New RadioButton() With {
            .Text = ModLanguage.T("rbModeApp"),
            .Left = 12, .Top = 502 + TOP_ADJ, .Width = 376, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 9)
        }
        chkLoop = New CheckBox() With {
            .Text = ModLanguage.T("chkLoop"),
            .Left = 12, .Top = 526 + TOP_ADJ, .Width = 376,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 9)
        }
        lblAdvanceTime = New Label() With {
            .Text = ModLanguage.T("lblAdvanceTime"),
            .Left = 12, .Top = 552 + TOP_ADJ, .Width = 200, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 9)
        }
        numAdvanceTime = New NumericUpDown() With {
            .Left = 216, .Top = 550 + TOP_ADJ, .Width = 80,
            .Minimum = 1, .Maximum = 999,
            .Font = New Font("Segoe UI", 10)
        }
        ' Assigned after Minimum and Maximum are set, so the 5 falls inside the 1 to 999 range
        ' when it is applied.
        numAdvanceTime.Value = 5

        lblSound = New Label() With {
            .Text = ModLanguage.T("lblSound"),
            .Left = 12, .Top = 580 + TOP_ADJ, .Width = 376, .Height = 22,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 9)
        }
        cmbSoundFile = New ComboBox() With {
            .Left = 12, .Top = 606 + TOP_ADJ, .Width = 280,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        btnTestSound = ModTheme.NeutralButton(ModLanguage.T("cmdTestSound"))
        btnTestSound.Left = 300 : btnTestSound.Top = 605 + TOP_ADJ : btnTestSound.Width = 88 : btnTestSound.Height = 30

        lblStatus = New Label() With {
            .Left = 12, .Top = 636 + TOP_ADJ, .Width = 376, .Height = 60,
            .ForeColor = Color.LightGreen,
            .BackColor = ModTheme.PanelDarkColor,
            .Font = New Font("Segoe UI", 9)
        }

        btnExit = ModTheme.NeutralButton(ModLanguage.T("cmdExit"))
        btnExit.Left = 12 : btnExit.Top = 688 + TOP_ADJ : btnExit.Width = 376 : btnExit.Height = 44
        ' The exit button replaces the neutral colors with red shades for its up, hover and
        ' pressed states.
        btnExit.ColorUp = ModTheme.DangerColor
        btnExit.ColorHover = Color.FromArgb(235, 100, 100)
        btnExit.ColorDown = Color.FromArgb(180, 60, 60)
        btnExit.IconImage = ModTheme.LoadIcon("exit.png")

        pnlLeft.Controls.Add(picPreview)
        pnlLeft.Controls.Add(lblCurrentSlide)
        pnlLeft.Controls.Add(btnOpen)
        pnlLeft.Controls.Add(btnClosePPTX)
        pnlLeft.Controls.Add(btnPrev)
        pnlLeft.Controls.Add(btnNext)
        pnlLeft.Controls.Add(lblSettingSlide)
        pnlLeft.Controls.Add(chkSound)
        pnlLeft.Controls.Add(rbModePpt)
        pnlLeft.Controls.Add(rbModeApp)
        pnlLeft.Controls.Add(chkLoop)
        pnlLeft.Controls.Add(lblAdvanceTime)
        pnlLeft.Controls.Add(numAdvanceTime)
        pnlLeft.Controls.Add(lblSound)
        pnlLeft.Controls.Add(cmbSoundFile)
        pnlLeft.Controls.Add(btnTestSound)
        pnlLeft.Controls.Add(lblStatus)
        pnlLeft.Controls.Add(btnExit)

        Dim pnlMain As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(30, 30, 30),
            .Padding = New Padding(10)
        }

        lblTarikh = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 36,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 13, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(6, 0, 0, 0)
        }

        pnlSlides = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .BackColor = Color.Transparent,
            .Padding = New Padding(4),
            .FlowDirection = FlowDirection.LeftToRight
        }

        Dim pnlStatus As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 200
        }

        txtSlideStatus = New TextBox() With {
            .Dock = DockStyle.Left,
            .Width = 500,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .Font = New Font("Consolas", 9),
            .BackColor = ModTheme.PanelDarkColor,
            .ForeColor = ModTheme.TextColor
        }
        txtSlideNotes = New TextBox() With {
            .Dock = DockStyle.Fill,
            .Multiline = True,
            .ReadOnly = True,
            .ScrollBars = ScrollBars.Vertical,
            .Font = New Font("Consolas", 9),
            .BackColor = ModTheme.PanelDarkColor,
            .ForeColor = ModTheme.TextColor
        }
        ' Within each parent the Fill control is added before the edge-docked ones. WinForms docks
        ' the last-added control first, so the edges are laid out before the Fill control takes
        ' the remaining space: here the notes box fills beside the 500-pixel status box.
        pnlStatus.Controls.Add(txtSlideNotes)
        pnlStatus.Controls.Add(txtSlideStatus)

        ' Same ordering: lblTarikh docks at the top, pnlStatus at the bottom, and the slide grid
        ' fills the space between them.
        pnlMain.Controls.Add(pnlSlides)
        pnlMain.Controls.Add(pnlStatus)
        pnlMain.Controls.Add(lblTarikh)

        ' pnlLeft is added last so it claims the left edge before pnlMain fills the rest of the
        ' form.
        Me.Controls.Add(pnlMain)
        Me.Controls.Add(pnlLeft)

        ' Creates the slide buttons before the timers start, so the grid exists before any
        ' presentation sets their visibility.
        CreateSlideButtons()

        ' The one-second timer drives the clock, app-mode auto advance and syncing with the show;
        ' the 200 ms timer polls the joystick.
        timerClock = New Timer() With {.Interval = 1000}

        timerJoystick = New Timer() With {.Interval = 200}
        timerClock.Start()
        timerJoystick.Start()
    End Sub

    Private Sub CreateSlideButtons()
        ' Builds 72 buttons up front; EnableSlideButtons adds more later if a file has more
        ' slides.
        EnsureSlideButtons(72)
    End Sub

    Private Sub EnsureSlideButtons(count As Integer)
        ' Adds buttons until the pool has count entries, so a count at or below the current size
        ' does nothing. New buttons start hidden and share SlideButton_Click, which reads the
        ' slide from Tag.
        While slideButtons.Count < count
            Dim idx As Integer = slideButtons.Count
            Dim btn As New CandyButton()
            btn.Text = ModLanguage.TFormat("lblSlideIndex", idx + 1)
            btn.Width = 150
            btn.Height = 64
            btn.Margin = New Padding(6)
            btn.Font = New Font("Segoe UI", 11, FontStyle.Bold)
            btn.Visible = False
            btn.Tag = idx
            btn.VerticalLayout = True
            btn.IconImage = ModTheme.LoadIcon("Icon-Powerpoint.png")
            btn.ColorUp = ModTheme.NeutralColor
            btn.ColorHover = ModTheme.NeutralHover
            btn.ColorDown = ModTheme.NeutralDown
            AddHandler btn.Click, AddressOf SlideButton_Click
            slideButtons.Add(btn)
            pnlSlides.Controls.Add(btn)
        End While
    End Sub

    ''' <summary>
    ''' Settings are loaded before the remote server starts and before the handler is attached, so
    ''' the first commands see the saved state. OnFormClosed removes the handler again.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        _initializing = True
        Me.lastConnected = False
        Me.SettingsLoad()
        ModRemoteServer.TryStartFromConfig()
        AddHandler ModRemoteServer.CommandReceived, AddressOf RemoteCommandReceived
        Me.DisableAllSlideButtons()
        ApplyLanguage()
        UpdateClock()
        _initializing = False
    End Sub

    ''' <summary>
    ''' Public entry point for re-applying translated texts after the language changes.
    ''' </summary>
    Public Sub RefreshLanguage()
        ApplyLanguage()
    End Sub

    ''' <summary>
    ''' Resets all fixed captions, then rebuilds the texts that include live values: the status
    ''' label, the notes and status boxes when a file is loaded, and the clock, whose day and month
    ''' names depend on the language code.
    ''' </summary>
    Private Sub ApplyLanguage()
        Me.Text = ModLanguage.T("titleController")
        btnOpen.Text = ModLanguage.T("cmdOpenPowerPoint")
        btnClosePPTX.Text = ModLanguage.T("cmdClosePPTX")
        btnExit.Text = ModLanguage.T("cmdExit")
        btnNext.Text = ModLanguage.T("cmdNext")
        btnPrev.Text = ModLanguage.T("cmdPrev")
        chkSound.Text = ModLanguage.T("chkSound")
        rbModePpt.Text = ModLanguage.T("rbModePpt")
        rbModeApp.Text = ModLanguage.T("rbModeApp")
        chkLoop.Text = ModLanguage.T("chkLoop")
        lblAdvanceTime.Text = ModLanguage.T("lblAdvanceTime")
        lblSound.Text = ModLanguage.T("lblSound")
        btnTestSound.Text = ModLanguage.T("cmdTestSound")
        lblSettingSlide.Text = ModLanguage.T("lblSettingSlide")
        UpdateStatusLabel()
        If _notesCache.Count > 0 Then RenderNotesAndStatus()
        UpdateClock()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' KeyPreview lets the form see Escape even when a child control has focus. Thumbnails are
        ' deleted before closing, as the exit button does.
        If e.KeyCode = Keys.Escape Then
            ClearOldThumbnails()
            Me.Close()
        End If
    End Sub

    Private Sub chkSound_CheckedChanged(sender As Object, e As EventArgs) Handles chkSound.CheckedChanged
        If _initializing Then Return
        ' Each settings handler writes one key in the Settings section of the INI file in the
        ' application folder and saves it at once.
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))
        iniFile.Write("Settings", "EnableSound", If(chkSound.Checked, "1", "0"))
        iniFile.Save()
    End Sub

    Private Sub ModeRadio_CheckedChanged(sender As Object, e As EventArgs) Handles rbModePpt.CheckedChanged, rbModeApp.CheckedChanged
        ' The time box is enabled or disabled before the guard, so it follows the radio state even
        ' while settings load. Both radio buttons share this handler, so one switch runs it once
        ' for each button.
        numAdvanceTime.Enabled = rbModeApp.Checked
        If _initializing Then Return
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))
        iniFile.Write("Settings", "AdvanceMode", If(rbModeApp.Checked, "app", "ppt"))
        iniFile.Save()
    End Sub

    Private Sub chkLoop_CheckedChanged(sender As Object, e As EventArgs) Handles chkLoop.CheckedChanged
        If _initializing Then Return
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))
        iniFile.Write("Settings", "Loop", If(chkLoop.Checked, "1", "0"))
        iniFile.Save()
        ' A loop change is pushed into the open presentation's show settings right away.
        If pptPres IsNot Nothing Then
            ApplyAutoLoop()
        End If
    End Sub

    Private Sub numAdvanceTime_ValueChanged(sender As Object, e As EventArgs) Handles numAdvanceTime.ValueChanged
        If _initializing Then Return
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))
        ' The value is stored as a whole number of seconds.
        iniFile.Write("Settings", "AdvanceTime", Convert.ToInt32(numAdvanceTime.Value).ToString())
        iniFile.Save()
    End Sub

    Private Sub cmbSoundFile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSoundFile.SelectedIndexChanged
        If _initializing Then Return
        ' Nothing is saved when the list is empty or has no selection.
        If cmbSoundFile.SelectedItem Is Nothing Then Return
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))
        iniFile.Write("Settings", "SoundFile", cmbSoundFile.SelectedItem.ToString())
        iniFile.Save()
    End Sub

    Private Sub btnTestSound_Click(sender As Object, e As EventArgs) Handles btnTestSound.Click
        ' Plays the selected file even when sound is switched off, unlike PlaySoundSafe; a missing
        ' file is skipped.
        If cmbSoundFile.SelectedItem Is Nothing Then Return
        Dim soundPath As String = System.IO.Path.Combine(ModUtilities.AppPath, "sounds\" & cmbSoundFile.SelectedItem.ToString())
        If IO.File.Exists(soundPath) Then
            NativeMethods.PlaySound(soundPath, IntPtr.Zero, &H20001)
        End If
    End Sub

    ''' <summary>
    ''' Copies the loop choice into the presentation's show settings, -1 when looping and 0
    ''' otherwise, and sets the show type. In app mode it clears AdvanceOnTime on every slide, which
    ''' leaves timed advancing to timerClock_Tick. Each slide has its own Try, so one failing slide
    ''' does not stop the rest; any other failure is only logged.
    ''' </summary>
    Private Sub ApplyAutoLoop()
        If pptPres Is Nothing Then Return
        Try
            pptPres.SlideShowSettings.LoopUntilStopped = If(chkLoop.Checked, -1, 0)
            pptPres.SlideShowSettings.ShowType = 1
            If rbModeApp.Checked Then
                For Each s In pptPres.Slides
                    Try
                        s.SlideShowTransition.AdvanceOnTime = 0
                    Catch
                    End Try
                Next
            End If
        Catch ex As Exception
            ModUtilities.LogMessage("ApplyAutoLoop Error: " & ex.Message)
        End Try
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ClearOldThumbnails()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs once a second. It updates the clock, performs app-mode auto advance, then compares the
    ''' live slide index with currentSlideNumber so that slides changed directly in PowerPoint show
    ''' up here too.
    ''' </summary>
    Private Sub timerClock_Tick(sender As Object, e As EventArgs) Handles timerClock.Tick
        UpdateClock()

        If pptPres IsNot Nothing Then
            If rbModeApp.Checked AndAlso _autoAdvanceLast <> DateTime.MinValue Then
                ' Example: with 5 seconds set and the last advance at time T, the first tick at T
                ' plus 5 seconds or later moves one slide and restarts the countdown from that
                ' moment.
                Dim advanceSec As Double = Convert.ToDouble(numAdvanceTime.Value)
                If (DateTime.Now - _autoAdvanceLast).TotalSeconds >= advanceSec Then
                    AdvanceOneSlide()
                    _autoAdvanceLast = DateTime.Now
                End If
            End If

            Dim currIdx As Integer = GetCurrentSlideIndex()
            ' An index of 0 means the show could not be read and nothing was cached, so no update
            ' is made; the preview is refreshed only when the slide actually changed.
            If currIdx > 0 AndAlso currIdx <> currentSlideNumber Then
                SetCurrentSlide(currIdx)
                ExportCurrentSlidePreview()
            End If
        End If
    End Sub

    Private Sub UpdateClock()
        Dim dtNow As DateTime = DateTime.Now
        Dim hari, bulan As String
        ' Malay day and month names come from the two lookup functions, and any other language
        ' code uses en-US names. The text is the day name, day of month, month, year and a 12-hour
        ' time with an AM/PM designator.
        If ModLanguage.LangCode = "ms" Then
            hari = GetHari(dtNow)
            bulan = GetBulan(dtNow, "ms")
        Else
            hari = dtNow.ToString("dddd", New Globalization.CultureInfo("en-US"))
            bulan = GetBulan(dtNow, "en")
        End If
        lblTarikh.Text = hari & ", " & dtNow.Day & " " & bulan & " " & dtNow.Year & "  -  " & dtNow.ToString("hh:mm:ss tt")
    End Sub

    ''' <summary>
    ''' Maps each DayOfWeek to its Malay name in upper case.
    ''' </summary>
    Private Function GetHari(dt As DateTime) As String
        Select Case dt.DayOfWeek
            Case DayOfWeek.Sunday : Return "AHAD"
            Case DayOfWeek.Monday : Return "ISNIN"
            Case DayOfWeek.Tuesday : Return "SELASA"
            Case DayOfWeek.Wednesday : Return "RABU"
            Case DayOfWeek.Thursday : Return "KHAMIS"
            Case DayOfWeek.Friday : Return "JUMAAT"
            Case DayOfWeek.Saturday : Return "SABTU"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' For "ms" it maps months 1 to 12 to Malay names; any other lang value gets the en-US month
    ''' name.
    ''' </summary>
    Private Function GetBulan(dt As DateTime, lang As String) As String
        If lang = "ms" Then
            Select Case dt.Month
                Case 1 : Return "Januari"
                Case 2 : Return "Februari"
                Case 3 : Return "Mac"
                Case 4 : Return "April"
                Case 5 : Return "Mei"
                Case 6 : Return "Jun"
                Case 7 : Return "Julai"
                Case 8 : Return "Ogos"
                Case 9 : Return "September"
                Case 10 : Return "Oktober"
                Case 11 : Return "November"
                Case 12 : Return "Disember"
                Case Else : Return ""
            End Select
        Else
            Return dt.ToString("MMMM", New Globalization.CultureInfo("en-US"))
        End If
    End Function

    ''' <summary>
    ''' Restores all settings from the INI file. It runs while _initializing is True, so the Checked
    ''' and Value assignments here do not write back.
    ''' </summary>
    Private Sub SettingsLoad()
        Dim iniFile As New IniFile(System.IO.Path.Combine(ModUtilities.AppPath, CONFIG_FILE))

        Dim val As String = iniFile.Read("Settings", "EnableSound", "1")
        Dim numVal As Integer = 1
        ' Integer.TryParse sets numVal to 0 when the text is not a number, so an unreadable
        ' EnableSound value turns sound off rather than keeping the default of 1.
        Integer.TryParse(val, numVal)
        chkSound.Checked = (numVal <> 0)

        val = iniFile.Read("Settings", "AdvanceMode", "ppt")
        ' Only the exact text app selects app mode; any other value, including an empty one,
        ' selects PowerPoint mode.
        rbModeApp.Checked = (val = "app")
        rbModePpt.Checked = (val <> "app")

        val = iniFile.Read("Settings", "Loop", "0")
        numVal = 0
        Integer.TryParse(val, numVal)
        chkLoop.Checked = (numVal <> 0)
        numAdvanceTime.Enabled = rbModeApp.Checked

        val = iniFile.Read("Settings", "AdvanceTime", "5")
        Dim advVal As Decimal = 5
        ' A non-numeric value parses to 0 and is then raised to the minimum of 1. Likewise 2000 is
        ' lowered to 999 and 0.5 is raised to 1.
        Decimal.TryParse(val, advVal)
        If advVal < numAdvanceTime.Minimum Then advVal = numAdvanceTime.Minimum
        If advVal > numAdvanceTime.Maximum Then advVal = numAdvanceTime.Maximum
        numAdvanceTime.Value = advVal

        ' The sound list holds the file names of the .wav files in the sounds folder. The saved
        ' name is selected only if that file is still listed; otherwise the first file is
        ' selected, and with no files nothing is.
        cmbSoundFile.Items.Clear()
        Dim soundDir As String = System.IO.Path.Combine(ModUtilities.AppPath, "sounds")
        If System.IO.Directory.Exists(soundDir) Then
            For Each file As String In System.IO.Directory.GetFiles(soundDir, "*.wav")
                cmbSoundFile.Items.Add(System.IO.Path.GetFileName(file))
            Next
        End If
        Dim savedFile As String = iniFile.Read("Settings", "SoundFile", "")
        If savedFile.Length > 0 AndAlso cmbSoundFile.Items.Contains(savedFile) Then
            cmbSoundFile.SelectedItem = savedFile
        ElseIf cmbSoundFile.Items.Count > 0 Then
            cmbSoundFile.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Returns the selected sound's full path when that file exists, otherwise the path of
    ''' notifications.wav in the sounds folder; PlaySoundSafe still checks that this file exists.
    ''' </summary>
    Private Function GetSelectedSoundPath() As String
        If cmbSoundFile IsNot Nothing AndAlso cmbSoundFile.SelectedItem IsNot Nothing Then
            Dim soundPath As String = System.IO.Path.Combine(ModUtilities.AppPath, "sounds\" & cmbSoundFile.SelectedItem.ToString())
            If System.IO.File.Exists(soundPath) Then Return soundPath
        End If
        Return System.IO.Path.Combine(ModUtilities.AppPath, "sounds\notifications.wav")
    End Function

    ''' <summary>
    ''' Plays only when the sound box is checked and the file exists; callers pass
    ''' GetSelectedSoundPath.
    ''' </summary>
    Private Sub PlaySoundSafe(fileName As String)
        If chkSound.Checked AndAlso System.IO.File.Exists(fileName) Then
            NativeMethods.PlaySound(fileName, IntPtr.Zero, &H20001)
        End If
    End Sub

    ''' <summary>
    ''' Returns the form to its empty state: closes the presentation if one is open, resets the
    ''' slide number, hides all slide buttons, clears notes, captions and preview, and shows the
    ''' empty status. PowerPoint itself stays in pptApp for the next file. Because timerClock_Tick
    ''' requires pptPres, auto advance stops here as well.
    ''' </summary>
    Private Sub ClosePresentation()
        If pptPres IsNot Nothing Then
            ' Close is wrapped because the presentation may already have been closed inside
            ' PowerPoint.
            Try : pptPres.Close() : Catch : End Try
            pptPres = Nothing
        End If
        currentSlideNumber = 0
        btnClosePPTX.Enabled = False
        DisableAllSlideButtons()
        _notesCache.Clear()
        txtSlideStatus.Clear()
        txtSlideNotes.Clear()
        lblCurrentSlide.Text = String.Empty
        btnPrev.Text = ModLanguage.T("cmdPrev")
        btnNext.Text = ModLanguage.T("cmdNext")
        If picPreview.Image IsNot Nothing Then
            picPreview.Image.Dispose()
            picPreview.Image = Nothing
        End If
        lblStatus.Text = ModLanguage.T("lblStatusEmpty")
    End Sub

    Private Sub btnClosePPTX_Click(sender As Object, e As EventArgs) Handles btnClosePPTX.Click
        ClosePresentation()
        ClearOldThumbnails()
    End Sub

    Private Sub btnOpen_Click(sender As Object, e As EventArgs) Handles btnOpen.Click
        ' Ignored while a launch is running. The previous file's thumbnails are removed first, so
        ' cached images of old slides cannot appear for the new file.
        If pptLaunching Then Return
        ClearOldThumbnails()

        Using dlg As New OpenFileDialog()
            dlg.Title = If(ModLanguage.LangCode = "en", "Select PowerPoint File", "Pilih Fail PowerPoint")
            dlg.Filter = "PowerPoint Files (*.pptx)|*.pptx|All Files (*.*)|*.*"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Dim filePath As String = dlg.FileName
            ' The current file is closed only after a new file has been chosen; cancelling the
            ' dialog keeps it open.
            ClosePresentation()

            Cursor = Cursors.WaitCursor
            Dim savedLabel As String = lblStatus.Text
            lblStatus.Text = ModLanguage.T("msgLoadingPPT")
            ' Lets the wait cursor and loading text paint before the possibly long launch blocks
            ' the UI thread.
            Application.DoEvents()

            Dim launchError As String = GetOrLaunchPowerPoint()

            Cursor = Cursors.Default
            lblStatus.Text = savedLabel

            If pptApp Is Nothing Then
                ' Without automation the file is still handed to ModUtilities.OpenDocument, and
                ' the user sees the startup error plus any launch detail.
                ModUtilities.OpenDocument(filePath)
                Dim msgErr As String = ModLanguage.T("msgCannotStartPPT")
                If launchError.Length > 0 Then msgErr &= vbCrLf & vbCrLf & launchError
                msgErr &= vbCrLf & vbCrLf & ModLanguage.T("msgOpenWithoutControl")
                ModUtilities.LogMessage("cmdOpenPowerPoint_Click " & msgErr)
                MessageBox.Show(msgErr, ModLanguage.T("titleError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            Try
                pptPres = pptApp.Presentations.Open(filePath)
                If pptPres Is Nothing Then
                    MessageBox.Show(ModLanguage.T("msgOpenFailPPT"), ModLanguage.T("titleError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                btnClosePPTX.Enabled = True
                ModUtilities.LogMessage("PP:6 Before SlideShowSettings.Run")
                ' Loop and mode settings are applied before Run, so the show starts with them.
                ApplyAutoLoop()
                pptPres.SlideShowSettings.Run()
                ModUtilities.LogMessage("PP:7 SlideShowSettings.Run OK")
                Me.WindowState = FormWindowState.Maximized
                ActivateSlideShowWindow()

                ' Order matters below. Buttons are shown for the slide count, slide 1 is selected
                ' and previewed, and the auto-advance countdown starts. Notes are read before
                ' MarkHiddenSlideButtons, which colors the buttons from the notes cache.
                DisableAllSlideButtons()
                EnableSlideButtons(pptPres.Slides.Count)

                currentSlideNumber = 1
                SetCurrentSlide(1)
                ExportCurrentSlidePreview()
                _autoAdvanceLast = DateTime.Now
                ReadNotesAndStatus()
                MarkHiddenSlideButtons()
                PushRemoteStatus()
            Catch ex As Exception
                ModUtilities.LogMessage("cmdOpenPowerPoint_Click Error " & ex.Message)
                MessageBox.Show("Error " & ex.Message, ModLanguage.T("titleError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Any failure during opening resets the form through ClosePresentation.
                ClosePresentation()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Obtains a PowerPoint automation object in stages and returns an error text, empty on
    ''' success. It first attaches to a running instance. If there is none, it kills any
    ''' POWERPNT.EXE processes and tries CreateObject. If that fails too, it starts the executable
    ''' by path and polls GetObject every 500 ms up to 240 times, about two minutes, pumping
    ''' messages each time. An instance it finds is made visible and its window state is set.
    ''' </summary>
    Private Function GetOrLaunchPowerPoint() As String
        Dim errMsg As String = ""

        If pptLaunching Then
            ModUtilities.LogMessage("PP:busy skip (re-entry)")
            ' The empty return on re-entry leaves pptApp as it is, so the caller decides from
            ' pptApp alone.
            Return ""
        End If
        pptLaunching = True

        ModUtilities.LogMessage("PP:0 diag IsElevated=" & If(ModUtilities.IsElevated(), "1", "0"))

        Try
            ' GetObject with an empty path only attaches to an instance that is already running
            ' and throws when there is none.
            pptApp = GetObject(, "PowerPoint.Application")
        Catch
            pptApp = Nothing
        End Try

        If pptApp IsNot Nothing Then
            ModUtilities.LogMessage("PP:1 GetObject OK")
        End If

        If pptApp Is Nothing Then
            ModUtilities.LogMessage("PP:2 cleanup zombie POWERPNT.EXE")
            ClosePowerPointProcesses()
        End If

        If pptApp Is Nothing Then
            Try
                pptApp = CreateObject("PowerPoint.Application")
                ModUtilities.LogMessage("PP:3 CreateObject OK")
            Catch ex As Exception
                errMsg = ex.Message
                ModUtilities.LogMessage("PP:3 CreateObject FAIL " & errMsg)
                pptApp = Nothing
            End Try
        End If

        If pptApp Is Nothing Then
            Dim exePath As String = GetPowerPointExePath()
            ModUtilities.LogMessage("PP:4 Shell fallback path=" & exePath)
            If exePath.Length > 0 Then
                Try
                    ' The executable is started through the shell; the loop below then waits for
                    ' it to register so that GetObject can attach.
                    Process.Start(New ProcessStartInfo(exePath) With {.UseShellExecute = True})
                Catch ex As Exception
                    ModUtilities.LogMessage("PP:4 Shell error " & ex.Message)
                End Try
            End If

            For t As Integer = 1 To 240
                Threading.Thread.Sleep(500)
                Application.DoEvents()
                Try
                    pptApp = GetObject(, "PowerPoint.Application")
                Catch
                    pptApp = Nothing
                End Try
                If pptApp IsNot Nothing Then Exit For
            Next
        End If

        If pptApp IsNot Nothing Then
            Try
                pptApp.Visible = True
                pptApp.WindowState = 2
            Catch
            End Try
            ModUtilities.LogMessage("PP:5 pptApp Visible + Maximized")
        Else
            ModUtilities.LogMessage("PP:ERROR pptApp is Nothing")
            ' When CreateObject left no message, a fixed error text is returned, so the caller has
            ' detail to show whenever pptApp is Nothing after a launch.
            If errMsg.Length = 0 Then errMsg = "Error 0x80080005 (CO_E_SERVER_EXEC_FAILURE)"
        End If

        pptLaunching = False
        Return errMsg
    End Function

    ''' <summary>
    ''' Asks POWERPNT.EXE processes to end, waits 2 seconds, then force-kills any that remain and
    ''' waits 2 more. This blocks the UI thread for at least 4 seconds, and taskkill failures are
    ''' ignored.
    ''' </summary>
    Private Sub ClosePowerPointProcesses()
        Try
            Dim psi As New ProcessStartInfo("taskkill", "/IM POWERPNT.EXE")
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.UseShellExecute = False
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
            End Using
        Catch
        End Try
        Threading.Thread.Sleep(2000)

        Try
            Dim psi As New ProcessStartInfo("taskkill", "/F /IM POWERPNT.EXE")
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.UseShellExecute = False
            Using p As Process = Process.Start(psi)
                p.WaitForExit()
            End Using
        Catch
        End Try
        Threading.Thread.Sleep(2000)
    End Sub

    ''' <summary>
    ''' Reads the default value of PowerPoint's App Paths key in HKLM, then falls back to one fixed
    ''' install path, but only if that file exists. Returns an empty string when neither gives a
    ''' path.
    ''' </summary>
    Private Function GetPowerPointExePath() As String
        Dim exePath As String = ""

        Try
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\POWERPNT.EXE")
            If key IsNot Nothing Then
                exePath = Convert.ToString(key.GetValue(""))
                key.Close()
            End If
        Catch
        End Try

        If String.IsNullOrEmpty(exePath) Then
            Dim fallback As String = "C:\Program Files\Microsoft Office\Root\Office16\POWERPNT.EXE"
            If IO.File.Exists(fallback) Then exePath = fallback
        End If

        Return exePath
    End Function

    ''' <summary>
    ''' Grows the pool to at least count buttons and shows exactly the first count. For example, 80
    ''' slides adds 8 buttons to the initial 72 and shows all 80.
    ''' </summary>
    Private Sub EnableSlideButtons(count As Integer)
        EnsureSlideButtons(count)

        For i As Integer = 0 To slideButtons.Count - 1
            slideButtons(i).Visible = (i < count)
        Next
    End Sub

    Private Sub DisableAllSlideButtons()
        For Each btn As Button In slideButtons
            btn.Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Colors a button red for a hidden slide and with the normal text color otherwise; Idx values
    ''' outside the pool are skipped.
    ''' </summary>
    Private Sub MarkHiddenSlideButtons()
        For Each e In _notesCache
            If e.Idx >= 1 AndAlso e.Idx <= slideButtons.Count Then
                slideButtons(e.Idx - 1).ForeColor = If(e.Hidden, Color.Red, ModTheme.TextColor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tag holds the 0-based index, so button 0 goes to slide 1; the sound plays after the move.
    ''' </summary>
    Private Sub SlideButton_Click(sender As Object, e As EventArgs)
        Dim btn As Button = DirectCast(sender, Button)
        Dim idx As Integer = CInt(btn.Tag)
        If btn.Visible Then
            GotoSlide(idx + 1)
            ExportCurrentSlidePreview()
            PlaySoundSafe(GetSelectedSoundPath())
        End If
    End Sub

    Private Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        If pptPres Is Nothing Then
            MessageBox.Show(ModLanguage.T("msgNoPresentation"), "Info", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' At or past the last visible slide, the loop option wraps to slide 1 (both calls on that
        ' line depend on it); otherwise nothing moves. Either way the buttons are refreshed and no
        ' sound plays.
        If GetCurrentSlideIndex() >= GetLastVisibleSlideIndex() Then
            If chkLoop.Checked Then GotoSlide(1) : ExportCurrentSlidePreview()
            UpdateNavButtons()
            Return
        End If

        PlaySoundSafe(GetSelectedSoundPath())

        If HasSlideShowView() Then
            Try : pptPres.SlideShowWindow.View.Next() : Catch : End Try
        End If

        ' The new position is read back from the show instead of being incremented, so the form
        ' follows whatever slide PowerPoint lands on; with no show it keeps the cached number.
        currentSlideNumber = GetSlideIndex()
        SetCurrentSlide(currentSlideNumber)

        ExportCurrentSlidePreview()
        ActivateSlideShowWindow()
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        If pptPres Is Nothing Then
            MessageBox.Show(ModLanguage.T("msgNoPresentation"), "Info", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Slide 1, or an unreadable index with nothing cached, counts as the start, so nothing
        ' moves.
        If GetCurrentSlideIndex() <= 1 Then
            UpdateNavButtons()
            Return
        End If

        PlaySoundSafe(GetSelectedSoundPath())

        If HasSlideShowView() Then
            Try : pptPres.SlideShowWindow.View.Previous() : Catch : End Try
        End If

        currentSlideNumber = GetSlideIndex()
        SetCurrentSlide(currentSlideNumber)

        ExportCurrentSlidePreview()
        ActivateSlideShowWindow()
    End Sub

    ''' <summary>
    ''' Timer-driven counterpart of btnNext_Click without sound. When looping it wraps to slide 1 at
    ''' the last visible slide, otherwise it stops there. It advances only when a slide show view
    ''' exists and swallows all errors, so a tick never throws.
    ''' </summary>
    Private Sub AdvanceOneSlide()
        Try
            If GetCurrentSlideIndex() >= GetLastVisibleSlideIndex() Then
                If chkLoop.Checked Then
                    GotoSlide(1)
                    ExportCurrentSlidePreview()
                End If
                Return
            End If

            If HasSlideShowView() Then
                pptPres.SlideShowWindow.View.Next()
                currentSlideNumber = GetSlideIndex()
                SetCurrentSlide(currentSlideNumber)
                ExportCurrentSlidePreview()
                ActivateSlideShowWindow()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Moves the show when it exists and records the requested number either way; SetCurrentSlide
    ''' then clamps it to the slide count.
    ''' </summary>
    Private Sub GotoSlide(slideNumber As Integer)
        If pptPres Is Nothing Then
            MessageBox.Show(ModLanguage.T("msgNoPresentation"), "Info", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If HasSlideShowView() Then
            Try : pptPres.SlideShowWindow.View.GotoSlide(slideNumber) : Catch : End Try
        End If
        currentSlideNumber = slideNumber
        SetCurrentSlide(currentSlideNumber)
        ActivateSlideShowWindow()
    End Sub

    Private Sub ActivateSlideShowWindow()
        If pptPres Is Nothing Then Return
        ' Focuses the slide show window; failures are ignored because the window may not exist.
        Try : pptPres.SlideShowWindow.Activate() : Catch : End Try
    End Sub

    ''' <summary>
    ''' True only when a presentation is open and both its SlideShowWindow and View can be read; any
    ''' COM error counts as no view.
    ''' </summary>
    Private Function HasSlideShowView() As Boolean
        If pptPres Is Nothing Then Return False
        Try
            Return pptPres.SlideShowWindow IsNot Nothing AndAlso pptPres.SlideShowWindow.View IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Prefers the live index from the running show. When the show is gone or reports 0 or less, it
    ''' returns the cached currentSlideNumber, which may be 0.
    ''' </summary>
    Private Function GetCurrentSlideIndex() As Integer
        If HasSlideShowView() Then
            Try
                Dim idx As Integer = pptPres.SlideShowWindow.View.Slide.SlideIndex
                If idx > 0 Then Return idx
            Catch
            End Try
        End If
        Return currentSlideNumber
    End Function

    ''' <summary>
    ''' Same as GetCurrentSlideIndex but never below 1, for use as the slide to show after
    ''' navigation.
    ''' </summary>
    Private Function GetSlideIndex() As Integer
        Dim idx As Integer = GetCurrentSlideIndex()
        If idx <= 0 Then idx = 1
        Return idx
    End Function

    ' Cari slide visible terakhir supaya Prev/Next skip slides yang hidden.
    Private Function GetLastVisibleSlideIndex() As Integer
        ' Tracks the highest SlideIndex whose Hidden flag is 0. For example, five slides with 4
        ' and 5 hidden give 3, so Next on slide 3 counts as the end. When no visible slide is
        ' found, including when all slides are hidden or the loop failed, the slide count is used;
        ' with no presentation the result is 0.
        Dim maxVisible As Integer = 0

        If pptPres IsNot Nothing Then
            Try
                For Each s In pptPres.Slides
                    If CInt(s.SlideShowTransition.Hidden) = 0 Then
                        Dim idx As Integer = s.SlideIndex
                        If idx > maxVisible Then maxVisible = idx
                    End If
                Next
            Catch
            End Try
        End If

        If maxVisible = 0 AndAlso pptPres IsNot Nothing Then
            Try
                maxVisible = pptPres.Slides.Count
            Catch
            End Try
        End If

        Return maxVisible
    End Function

    ''' <summary>
    ''' Single refresh point after navigation. When a file is open it clamps n to the range 1 to the
    ''' slide count, and a count of 0 skips the upper bound; for example, 9 with 7 slides becomes 7.
    ''' It then stores n and updates captions, status label, navigation buttons and remote clients.
    ''' </summary>
    Private Sub SetCurrentSlide(n As Integer)
        If pptPres IsNot Nothing Then
            Dim count As Integer = 0
            Try
                count = pptPres.Slides.Count
            Catch
            End Try
            If n < 1 Then n = 1
            If count > 0 AndAlso n > count Then n = count
        End If

        currentSlideNumber = n
        UpdateSlideCaptions()
        UpdateStatusLabel()
        UpdateNavButtons()
        PushRemoteStatus()
    End Sub

    ''' <summary>
    ''' Prev is enabled above slide 1. Next stays enabled while looping because btnNext_Click wraps;
    ''' otherwise it is enabled only before the last visible slide.
    ''' </summary>
    Private Sub UpdateNavButtons()
        If pptPres Is Nothing Then
            btnPrev.Enabled = False
            btnNext.Enabled = False
            Return
        End If

        Dim idx As Integer = GetCurrentSlideIndex()
        btnPrev.Enabled = (idx > 1)
        If chkLoop.Checked Then
            btnNext.Enabled = True
        Else
            btnNext.Enabled = (idx < GetLastVisibleSlideIndex())
        End If
    End Sub

    ''' <summary>
    ''' Captions use the stored number, not the live show index.
    ''' </summary>
    Private Sub UpdateSlideCaptions()
        lblCurrentSlide.Text = ModLanguage.T("lblCurrentSlide") & " " & currentSlideNumber
        btnPrev.Text = ModLanguage.TFormat("cmdPrevBracket", currentSlideNumber)
        btnNext.Text = ModLanguage.TFormat("cmdNextBracket", currentSlideNumber)
    End Sub

    ''' <summary>
    ''' Shows the file name with "slide n - total", or only the total when the index is 0; a COM
    ''' failure leaves the previous text in place.
    ''' </summary>
    Private Sub UpdateStatusLabel()
        If pptPres IsNot Nothing Then
            Try
                Dim idx As Integer = GetCurrentSlideIndex()
                Dim total As Integer = pptPres.Slides.Count
                Dim fileName As String = pptPres.Name
                If idx > 0 Then
                    lblStatus.Text = ModLanguage.T("lblFilePrefix") & " " & fileName & vbCrLf & ModLanguage.T("lblSlideOf") & " " & idx & " - " & total
                Else
                    lblStatus.Text = ModLanguage.T("lblFilePrefix") & " " & fileName & vbCrLf & ModLanguage.T("lblTotalSlides") & " " & total
                End If
            Catch
            End Try
        Else
            lblStatus.Text = ModLanguage.T("lblStatusEmpty")
        End If
    End Sub

    ''' <summary>
    ''' Thumbnails go in the same Thumbnails folder that ClearOldThumbnails empties, and the file
    ''' name carries the 1-based slide index.
    ''' </summary>
    Private Function GetThumbnailPath(slideIndex As Integer) As String
        Return System.IO.Path.Combine(ModUtilities.AppPath, "Thumbnails\slide_" & slideIndex & ".jpg")
    End Function

    ''' <summary>
    ''' Loads through an in-memory copy and a new Bitmap, so the displayed image holds neither the
    ''' file nor the stream and ClearOldThumbnails can delete the JPEG later. An unreadable file
    ''' leaves no image.
    ''' </summary>
    Private Sub SetPreviewImage(path As String)
        Try
            If picPreview.Image IsNot Nothing Then
                picPreview.Image.Dispose()
                picPreview.Image = Nothing
            End If
            Using ms As New IO.MemoryStream(IO.File.ReadAllBytes(path))
                Using tmp As Image = Image.FromStream(ms)
                    picPreview.Image = New Bitmap(tmp)
                End Using
            End Using
        Catch
            picPreview.Image = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Shows the current slide's thumbnail and exports it at 350 by 220 only when no cached file
    ''' exists, so each slide is rendered once per opened file. Slides that contain media get an
    ''' empty preview and no export. Export failures are ignored, in which case nothing is shown.
    ''' </summary>
    Private Sub ExportCurrentSlidePreview()
        If pptPres Is Nothing Then Return
        Dim idx As Integer = GetCurrentSlideIndex()
        If idx = 0 Then Return

        If SlideHasMedia(idx) Then
            If picPreview.Image IsNot Nothing Then
                picPreview.Image.Dispose()
                picPreview.Image = Nothing
            End If
            Return
        End If

        Dim thumbPath As String = GetThumbnailPath(idx)

        If Not IO.File.Exists(thumbPath) Then
            Try
                pptPres.Slides(idx).Export(thumbPath, "JPG", 350, 220)
            Catch
            End Try
        End If

        If IO.File.Exists(thumbPath) Then SetPreviewImage(thumbPath)
    End Sub

    ''' <summary>
    ''' Out-of-range indexes and COM errors give False; the first media shape found ends the search.
    ''' </summary>
    Private Function SlideHasMedia(slideIndex As Integer) As Boolean
        If pptPres Is Nothing Then Return False
        Try
            If slideIndex < 1 OrElse slideIndex > CInt(pptPres.Slides.Count) Then Return False
            For Each shp In pptPres.Slides(slideIndex).Shapes
                If ShapeIsMedia(shp) Then Return True
            Next
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Type 16 counts as media. Type 6 is searched through its GroupItems recursively, so media
    ''' nested in groups at any depth is found.
    ''' </summary>
    Private Function ShapeIsMedia(shp As Object) As Boolean
        If shp Is Nothing Then Return False
        Try
            If CInt(shp.Type) = 16 Then Return True
            If CInt(shp.Type) = 6 Then
                For Each c In shp.GroupItems
                    If ShapeIsMedia(c) Then Return True
                Next
            End If
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Releases the preview image before deleting, and removes only .jpg files in the thumbnail
    ''' folder. A failure silently stops the deletion and leaves the remaining files in place.
    ''' </summary>
    Private Sub ClearOldThumbnails()
        Try
            If picPreview.Image IsNot Nothing Then
                picPreview.Image.Dispose()
                picPreview.Image = Nothing
            End If

            Dim folder As String = System.IO.Path.Combine(ModUtilities.AppPath, THUMBNAIL_DIR)
            If System.IO.Directory.Exists(folder) Then
                For Each f As String In System.IO.Directory.GetFiles(folder, "*.jpg")
                    System.IO.File.Delete(f)
                Next
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Retries ReadNotesAndStatusInner while PowerPoint rejects calls or a NullReferenceException
    ''' occurs, waiting 250 ms and pumping messages each time. After 20 retries (21 attempts, about
    ''' 5 seconds) or on any other error, it logs the error and shows a message.
    ''' </summary>
    Private Sub ReadNotesAndStatus()
        If pptPres Is Nothing Then Return
        Dim retryCount As Integer = 0
        Do
            Try
                ReadNotesAndStatusInner()
                Exit Do
            Catch ex As Exception
                If (ex.HResult = RPC_E_CALL_REJECTED OrElse TypeOf ex Is NullReferenceException) AndAlso retryCount < 20 Then
                    retryCount += 1
                    Threading.Thread.Sleep(250)
                    Application.DoEvents()
                Else
                    ModUtilities.LogMessage("ReadNotesAndStatus Error: " & ex.Message)
                    MessageBox.Show(ModLanguage.T("msgReadNotesError"), ModLanguage.T("titleError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Do
                End If
            End Try
        Loop
    End Sub

    Private Sub ReadNotesAndStatusInner()
        ' The cache is cleared first, so each retry rebuilds it from scratch instead of adding
        ' duplicate rows.
        _notesCache.Clear()
        For Each s In pptPres.Slides
            Dim notesText As String = ""
            Try
                If s.NotesPage IsNot Nothing Then
                    ' Takes the text of the first notes-page shape that has text. A failure while
                    ' reading notes leaves that slide's notes empty but still records the slide.
                    For Each shp In s.NotesPage.Shapes
                        If shp.HasTextFrame AndAlso shp.TextFrame.HasText Then
                            notesText = shp.TextFrame.TextRange.Text
                            Exit For
                        End If
                    Next
                End If
            Catch
            End Try

            Dim isHidden As Boolean = False
            ' An unreadable hidden flag counts as visible.
            Try : isHidden = (CInt(s.SlideShowTransition.Hidden) <> 0) : Catch : End Try

            Dim idx As Integer = s.SlideIndex
            _notesCache.Add(New NoteEntry With {.Idx = idx, .Hidden = isHidden, .NotesText = notesText})
        Next

        RenderNotesAndStatus()
    End Sub

    ''' <summary>
    ''' Rewrites both text boxes from the cache, one line per slide, using the current language's
    ''' labels. ApplyLanguage calls it again after a language change.
    ''' </summary>
    Private Sub RenderNotesAndStatus()
        txtSlideStatus.Clear()
        txtSlideNotes.Clear()
        For Each e In _notesCache
            Dim prefix As String = ModLanguage.TFormat("lblStatusPrefix", e.Idx)
            txtSlideStatus.AppendText(prefix & If(e.Hidden, ModLanguage.T("statusHidden"), ModLanguage.T("statusVisible")) & vbCrLf)

            If Not String.IsNullOrEmpty(e.NotesText) Then
                txtSlideNotes.AppendText(prefix & ModLanguage.T("notesLabel") & e.NotesText & vbCrLf)
            Else
                txtSlideNotes.AppendText(prefix & ModLanguage.T("notesNone") & vbCrLf)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Polls joystick 0 every 200 ms, where a return of 0 from joyGetPos means a reading was
    ''' obtained. The device counts as connected when either axis reads non-zero; when it is not
    ''' connected, button states are left as they were.
    ''' </summary>
    Private Sub timerJoystick_Tick(sender As Object, e As EventArgs) Handles timerJoystick.Tick
        Dim js As NativeMethods.JOYINFO
        If NativeMethods.joyGetPos(0, js) = 0 Then
            Dim connected As Boolean = (js.wXpos <> 0 OrElse js.wYpos <> 0)
            lastConnected = connected

            If connected Then
                ' Each entry is the mask tested against wButtons for button i + 1; this table and
                ' lastButtonState both have 14 entries.
                Dim buttonValues() As UInteger = {1, 2, 4, 8, 272, 544, 1024, 2048, 4096, 8192, 16384, 32768, 64, 128}

                For i As Integer = 0 To 13
                    Dim btnDown As Boolean = (js.wButtons And buttonValues(i)) <> 0

                    ' Acts only when a button goes from up to down, so holding it does not repeat
                    ' every tick. Buttons 1 and 2 click Next and Prev while a file is open, and 3
                    ' and 4 toggle sound and loop, whose change handlers save the setting. Other
                    ' buttons only update lastButtonState.
                    If btnDown AndAlso Not lastButtonState(i) Then
                        Select Case i + 1
                            Case 1
                                If pptPres IsNot Nothing Then btnNext.PerformClick()
                            Case 2
                                If pptPres IsNot Nothing Then btnPrev.PerformClick()
                            Case 3
                                chkSound.Checked = Not chkSound.Checked
                            Case 4
                                chkLoop.Checked = Not chkLoop.Checked
                        End Select
                    End If

                    lastButtonState(i) = btnDown
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Posts each command to the UI thread with BeginInvoke because it touches controls and COM
    ''' objects; without a handle BeginInvoke cannot be used, so the method returns early. Commands
    ''' are case-insensitive and unknown ones are ignored. Setting changes go through the controls,
    ''' so their handlers save to the INI file, and each change is answered with a settings
    ''' broadcast.
    ''' </summary>
    Private Sub RemoteCommandReceived(cmd As String, slide As Integer, value As String)
        If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
        Try
            Me.BeginInvoke(New Action(Sub()
                                          Select Case cmd.ToLowerInvariant()
                                              Case "next" : If pptPres IsNot Nothing Then btnNext.PerformClick()
                                              Case "prev" : If pptPres IsNot Nothing Then btnPrev.PerformClick()
                                              Case "goto" : RemoteGotoSlide(slide)
                                              Case "stop" : ClosePresentation()
                                              Case "status" : PushRemoteStatus()
                                              Case "getsettings" : PushRemoteSettings()
                                              Case "setsound"
                                                  ' Only the exact lower-case text true turns sound
                                                  ' on; anything else turns it off.
                                                  chkSound.Checked = (value = "true")
                                                  PushRemoteSettings()
                                              Case "setmode"
                                                  rbModeApp.Checked = (value = "app")
                                                  rbModePpt.Checked = (value <> "app")
                                                  numAdvanceTime.Enabled = rbModeApp.Checked
                                                  If pptPres IsNot Nothing Then ApplyAutoLoop()
                                                  PushRemoteSettings()
                                              Case "setloop"
                                                  chkLoop.Checked = (value = "true")
                                                  If pptPres IsNot Nothing Then ApplyAutoLoop()
                                                  PushRemoteSettings()
                                              Case "setadvancetime"
                                                  RemoteSetAdvanceTime(value)
                                                  PushRemoteSettings()
                                              Case "setsoundfile"
                                                  RemoteSetSoundFile(value)
                                                  PushRemoteSettings()
                                          End Select
                                      End Sub))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ignores numbers below 1 and lowers numbers past the last slide to the last one; for example,
    ''' 12 on a 10-slide file goes to slide 10.
    ''' </summary>
    Private Sub RemoteGotoSlide(slide As Integer)
        If pptPres Is Nothing Then Return
        If slide < 1 Then Return
        Dim count As Integer = 0
        Try : count = pptPres.Slides.Count : Catch : End Try
        If count > 0 AndAlso slide > count Then slide = count
        GotoSlide(slide)
        ExportCurrentSlidePreview()
    End Sub

    ''' <summary>
    ''' Broadcasts the current slide, total, that slide's notes, file name and thumbnail as JSON.
    ''' With no file open, slide and total are 0 and the strings are empty. Does nothing when the
    ''' remote server is not running, which also skips reading the preview file.
    ''' </summary>
    Private Sub PushRemoteStatus()
        If Not ModRemoteServer.IsRunning Then Return
        Dim slide As Integer = 0
        Dim total As Integer = 0
        Dim filename As String = ""
        If pptPres IsNot Nothing Then
            slide = GetCurrentSlideIndex()
            Try
                total = pptPres.Slides.Count
                filename = pptPres.Name
            Catch
            End Try
        End If
        Dim notes As String = ""
        For Each e In _notesCache
            If e.Idx = slide Then notes = e.NotesText : Exit For
        Next
        ' The preview is empty when no thumbnail file exists yet, as for media slides.
        Dim preview As String = GetSlidePreviewBase64(slide)
        ModRemoteServer.Broadcast(BuildStatusJson(slide, total, notes, filename, preview))
    End Sub

    Private Function GetSlidePreviewBase64(slide As Integer) As String
        If slide < 1 Then Return ""
        Try
            Dim path As String = GetThumbnailPath(slide)
            If IO.File.Exists(path) Then
                Return Convert.ToBase64String(IO.File.ReadAllBytes(path))
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Writes an object like
    ''' {"type":"status","slide":3,"total":10,"notes":"...","filename":"...","preview":"..."} with
    ''' Nothing replaced by empty strings. The writer's Using block ends before ToArray because
    ''' disposing the writer flushes its buffered output into the stream.
    ''' </summary>
    Private Function BuildStatusJson(slide As Integer, total As Integer, notes As String, filename As String, preview As String) As String
        Using ms As New IO.MemoryStream()
            Using writer As New Utf8JsonWriter(ms)
                writer.WriteStartObject()
                writer.WriteString("type", "status")
                writer.WriteNumber("slide", slide)
                writer.WriteNumber("total", total)
                writer.WriteString("notes", If(notes Is Nothing, "", notes))
                writer.WriteString("filename", If(filename Is Nothing, "", filename))
                writer.WriteString("preview", If(preview Is Nothing, "", preview))
                writer.WriteEndObject()
            End Using
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Unparseable text is ignored. Parsed values are clamped to 1 to 999, so 0 becomes 1, and the
    ''' ValueChanged handler saves the result.
    ''' </summary>
    Private Sub RemoteSetAdvanceTime(value As String)
        Dim v As Decimal = 0
        If Decimal.TryParse(value, v) Then
            If v < numAdvanceTime.Minimum Then v = numAdvanceTime.Minimum
            If v > numAdvanceTime.Maximum Then v = numAdvanceTime.Maximum
            numAdvanceTime.Value = v
        End If
    End Sub

    ''' <summary>
    ''' Only names already in the list can be selected, so a remote client can pick only the .wav
    ''' files SettingsLoad found.
    ''' </summary>
    Private Sub RemoteSetSoundFile(value As String)
        If String.IsNullOrEmpty(value) Then Return
        If cmbSoundFile.Items.Contains(value) Then cmbSoundFile.SelectedItem = value
    End Sub

    ''' <summary>
    ''' Reads every setting from the controls, plus all listed sound names, and broadcasts them; the
    ''' mode is sent as app or ppt.
    ''' </summary>
    Private Sub PushRemoteSettings()
        If Not ModRemoteServer.IsRunning Then Return
        Dim sound As Boolean = chkSound.Checked
        Dim mode As String = If(rbModeApp.Checked, "app", "ppt")
        Dim loopOn As Boolean = chkLoop.Checked
        Dim advanceTime As Integer = Convert.ToInt32(numAdvanceTime.Value)
        Dim soundFile As String = If(cmbSoundFile.SelectedItem Is Nothing, "", cmbSoundFile.SelectedItem.ToString())
        Dim files As List(Of String) = New List(Of String)()
        For Each item In cmbSoundFile.Items
            If item IsNot Nothing Then files.Add(item.ToString())
        Next
        ModRemoteServer.Broadcast(BuildSettingsJson(sound, mode, loopOn, advanceTime, soundFile, files))
    End Sub

    ''' <summary>
    ''' Produces an object like
    ''' {"type":"settings","sound":true,"mode":"app","loop":false,"advanceTime":5,"soundFile":"a.wav","soundFiles":["a.wav"]};
    ''' the writer is disposed before reading the stream, as in BuildStatusJson.
    ''' </summary>
    Private Function BuildSettingsJson(sound As Boolean, mode As String, loopOn As Boolean, advanceTime As Integer, soundFile As String, files As List(Of String)) As String
        Using ms As New IO.MemoryStream()
            Using writer As New Utf8JsonWriter(ms)
                writer.WriteStartObject()
                writer.WriteString("type", "settings")
                writer.WriteBoolean("sound", sound)
                writer.WriteString("mode", mode)
                writer.WriteBoolean("loop", loopOn)
                writer.WriteNumber("advanceTime", advanceTime)
                writer.WriteString("soundFile", If(soundFile Is Nothing, "", soundFile))
                writer.WriteStartArray("soundFiles")
                For Each item In files
                    writer.WriteStringValue(item)
                Next
                writer.WriteEndArray()
                writer.WriteEndObject()
            End Using
            Return System.Text.Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Detaches from the remote server's event so that no command is posted to the closed form, and
    ''' stops both timers before the base handling runs.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        RemoveHandler ModRemoteServer.CommandReceived, AddressOf RemoteCommandReceived
        timerClock.Stop()
        timerJoystick.Stop()
        MyBase.OnFormClosed(e)
    End Sub
End Class
