''' <summary>
''' A borderless, topmost menu pinned to the right edge of the primary screen's working area. It
''' slides between full width and a narrow handle strip depending on whether the cursor is over it.
''' A 200 ms hover timer decides when to show or hide, and a 10 ms slide timer animates the width
''' while keeping the right edge fixed. On load it builds one button per monitor reported by
''' ModMonitor; clicking one creates the controller form if needed, stores the index in the monitor
''' ini file and asks ModMonitor to move the controller. Update checks run from a button or in the
''' background on load, and may download an installer off the UI thread before marshalling results
''' back with BeginInvoke.
''' </summary>
Public Class FrmMainMenu

    ''' <summary>
    ''' Created lazily by EnsureController and replaced whenever the previous instance has been
    ''' disposed, so callers must not keep their own reference.
    ''' </summary>
    Private _controller As FrmPptCtrl = Nothing

    ''' <summary>
    ''' Kept in the same order as pnlDisplays, so position i matches monitor index i; ApplyLanguage
    ''' depends on this when it renumbers the captions.
    ''' </summary>
    Private displayButtons As List(Of DisplayButton) = New List(Of DisplayButton)
    Private WithEvents slideTimer As Timer
    Private WithEvents hoverCheckTimer As Timer

    ''' <summary>
    ''' _slideTarget is the width at which the animation stops. _slideDir is +1 while growing, -1
    ''' while shrinking and 0 before the first slide. _panelVisible changes only when a slide
    ''' finishes, so during a slide it still holds the previous state.
    ''' </summary>
    Private _slideTarget As Integer = 0
    Private _slideDir As Integer = 0
    Private _panelVisible As Boolean = True
    ''' <summary>
    ''' Date.MinValue means no hide is pending; any other value is the moment the hover timer may
    ''' start hiding.
    ''' </summary>
    Private _hideAt As Date = Date.MinValue
    ''' <summary>
    ''' Sliding between 400 and 40 covers 360 px, which is exactly 24 steps of 15, so the final
    ''' clamp in SlideTimer_Tick does not shorten the last step.
    ''' </summary>
    Private Const _fullWidth As Integer = 400
    Private Const _handleWidth As Integer = 40
    Private Const _slideStep As Integer = 15

    Public Sub New()
        MyBase.New
        Me.BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = ModLanguage.T("titleMonitorSwitcher")
        Me.FormBorderStyle = FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.Manual
        ' Only the height of 480 lasts; the width is set again from _fullWidth after the controls
        ' are added.
        Me.ClientSize = New Size(_fullWidth, 480)
        Me.TopMost = True
        Me.BackColor = ModTheme.BackColor
        Me.DoubleBuffered = True

        ' The banner's width equals _handleWidth, and the form shrinks from the left while its
        ' right edge stays fixed, so a collapsed form shows only this banner.
        Me.banner = New VerticalLabel With {
            .Dock = DockStyle.Left,
            .Width = _handleWidth,
            .Text = ModLanguage.T("bannerTitle")
        }

        Me.lblTitle = New Label With {
            .Text = ModLanguage.T("titleMonitorSwitcher"),
            .Left = 48,
            .Top = 8,
            .Width = 344,
            .Height = 30,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = ModTheme.TextColor,
            .Font = New Font("Segoe UI", 13, FontStyle.Bold)
        }

        Me.lblSelectDisplay = New Label With {
            .Text = ModLanguage.T("lblSelectDisplay"),
            .Left = 48,
            .Top = 44,
            .Width = 344,
            .Height = 20,
            .ForeColor = ModTheme.TextColor
        }

        ' Each display button takes 106 + 8 margin = 114 px, so three fit in a 352 px row. A
        ' second row's buttons end exactly at 164 px. Further rows fall outside, and with
        ' AutoScroll off they cannot be scrolled into view.
        Me.pnlDisplays = New FlowLayoutPanel With {
            .Left = 44,
            .Top = 68,
            .Width = 352,
            .Height = 164,
            .BackColor = Color.Transparent,
            .WrapContents = True,
            .AutoScroll = False,
            .FlowDirection = FlowDirection.LeftToRight
        }

        Me.lblTranslation = New Label With {
            .Text = ModLanguage.T("lblTranslation"),
            .Left = 48,
            .Top = 240,
            .Width = 344,
            .Height = 20,
            .ForeColor = ModTheme.TextColor
        }

        Me.cmbLanguage = New ComboBox With {
            .Left = 48,
            .Top = 264,
            .Width = 344,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        Me.btnOpenFile = ModTheme.AccentButton(ModLanguage.T("cmdOpenFile"))
        Me.btnOpenFile.Left = 48
        Me.btnOpenFile.Top = 312
        Me.btnOpenFile.Width = 168
        Me.btnOpenFile.Height = 44
        Me.btnOpenFile.IconImage = ModTheme.LoadIcon("open-folder.png")

        Me.btnRemote = ModTheme.NeutralButton(ModLanguage.T("cmdRemote"))
        Me.btnRemote.Left = 224
        Me.btnRemote.Top = 312
        Me.btnRemote.Width = 168
        Me.btnRemote.Height = 44
        Me.btnRemote.IconImage = ModTheme.LoadIcon("Websocket Server.ico")

        Me.btnCheckUpdate = ModTheme.NeutralButton(ModLanguage.T("cmdCheckUpdate"))
        Me.btnCheckUpdate.Left = 48
        Me.btnCheckUpdate.Top = 364
        Me.btnCheckUpdate.Width = 168
        Me.btnCheckUpdate.Height = 40

        Me.btnAbout = ModTheme.NeutralButton(ModLanguage.T("cmdAbout"))
        Me.btnAbout.Left = 224
        Me.btnAbout.Top = 364
        Me.btnAbout.Width = 168
        Me.btnAbout.Height = 40

        Me.btnExit = ModTheme.NeutralButton(ModLanguage.T("cmdExit"))
        Me.btnExit.Left = 48
        Me.btnExit.Top = 412
        Me.btnExit.Width = 344
        Me.btnExit.Height = 48
        Me.btnExit.ColorUp = ModTheme.DangerColor
        Me.btnExit.ColorHover = Color.FromArgb(235, 100, 100)
        Me.btnExit.ColorDown = Color.FromArgb(180, 60, 60)
        Me.btnExit.IconImage = ModTheme.LoadIcon("exit.png")

        Me.Controls.Add(Me.banner)
        Me.Controls.Add(Me.lblTitle)
        Me.Controls.Add(Me.lblSelectDisplay)
        Me.Controls.Add(Me.pnlDisplays)
        Me.Controls.Add(Me.lblTranslation)
        Me.Controls.Add(Me.cmbLanguage)
        Me.Controls.Add(Me.btnOpenFile)
        Me.Controls.Add(Me.btnCheckUpdate)
        Me.Controls.Add(Me.btnAbout)
        Me.Controls.Add(Me.btnRemote)
        Me.Controls.Add(Me.btnExit)

        AddHandler Me.btnOpenFile.Click, AddressOf Me.BtnOpenFile_Click
        AddHandler Me.btnCheckUpdate.Click, AddressOf Me.BtnCheckUpdate_Click
        AddHandler Me.btnAbout.Click, AddressOf Me.BtnAbout_Click
        AddHandler Me.btnRemote.Click, AddressOf Me.BtnRemote_Click
        AddHandler Me.btnExit.Click, AddressOf Me.BtnExit_Click
        AddHandler Me.cmbLanguage.SelectedIndexChanged, AddressOf Me.CmbLanguage_SelectedIndexChanged

        ' Starts expanded and docked to the top-right of the primary working area, matching
        ' _panelVisible = True so the hover logic begins in the shown state.
        Me.Width = _fullWidth
        Me.Top = Screen.PrimaryScreen.WorkingArea.Top
        Me.Left = Screen.PrimaryScreen.WorkingArea.Right - Me.Width
        _panelVisible = True
        _slideTarget = _fullWidth

        ' Created stopped; only ShowPanel and HidePanel start it, and SlideTimer_Tick stops it
        ' once the target is reached.
        Me.slideTimer = New Timer With {.Interval = 10}
        AddHandler Me.slideTimer.Tick, AddressOf Me.SlideTimer_Tick

        ' Runs for the whole life of the form and drives all showing and hiding.
        Me.hoverCheckTimer = New Timer With {.Interval = 200}
        AddHandler Me.hoverCheckTimer.Tick, AddressOf Me.HoverCheckTimer_Tick
        Me.hoverCheckTimer.Start()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' Monitors must be enumerated before BuildDisplayButtons, which reads
        ' ModMonitor.MonitorCount.
        ModMonitor.EnumMonitors()
        Me.BuildDisplayButtons()
        ' The item order fixes the mapping used in CmbLanguage_SelectedIndexChanged: 0 is "ms" and
        ' 1 is "en". Setting SelectedIndex raises SelectedIndexChanged, which saves the setting
        ' and relabels the form. Any code other than "en" selects index 0.
        Me.cmbLanguage.Items.Clear()
        Me.cmbLanguage.Items.Add("Bahasa Melayu")
        Me.cmbLanguage.Items.Add("English")
        Me.cmbLanguage.SelectedIndex = If(ModLanguage.LangCode = "en", 1, 0)
        If ModMonitor.IsDuplicateDisplayMode() Then
            MessageBox.Show(ModLanguage.T("msgDuplicateDisplay"), ModLanguage.T("titleWarning"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Me.ApplyLanguage()
        ' Started last, so a prompt from the background check can only appear after the form is
        ' set up.
        Auto_CheckUpdate()
    End Sub

    Private Sub ApplyLanguage()
        Me.Text = ModLanguage.T("titleMonitorSwitcher")
        Me.lblTitle.Text = ModLanguage.T("titleMonitorSwitcher")
        Me.banner.Text = ModLanguage.T("bannerTitle")
        Me.lblSelectDisplay.Text = ModLanguage.T("lblSelectDisplay")
        Me.lblTranslation.Text = ModLanguage.T("lblTranslation")
        Me.btnOpenFile.Text = ModLanguage.T("cmdOpenFile")
        Me.btnCheckUpdate.Text = ModLanguage.T("cmdCheckUpdate")
        Me.btnAbout.Text = ModLanguage.T("cmdAbout")
        Me.btnRemote.Text = ModLanguage.T("cmdRemote")
        Me.btnExit.Text = ModLanguage.T("cmdExit")
        ' Captions are numbered from 1 by list position; index 0 becomes "… 1".
        For i As Integer = 0 To Me.displayButtons.Count - 1
            Me.displayButtons(i).Text = ModLanguage.T("displayButton") & " " & (i + 1)
        Next i
    End Sub

    Private Sub EnsureController()
        ' A user-closed controller is disposed, so it is replaced rather than reused.
        If Me._controller Is Nothing OrElse Me._controller.IsDisposed Then
            Me._controller = New FrmPptCtrl
        End If
    End Sub

    Private Sub SaveLastMonitor(index As Integer)
        ' Stores the zero-based monitor index, which BuildDisplayButtons reads back on the next
        ' load.
        Dim iniFile As New IniFile(ModConfig.MonitorFile())
        iniFile.Write("Settings", "LastMonitor", index.ToString)
        iniFile.Save()
    End Sub

    Private Sub BuildDisplayButtons()
        Me.pnlDisplays.Controls.Clear()
        Me.displayButtons.Clear()
        Dim lastMonitor As Integer = -1
        Dim iniFile As New IniFile(ModConfig.MonitorFile())
        ' An unparsable value leaves lastMonitor at 0 and selects the first display. A stored index
        ' at or beyond the monitor count selects none.
        Integer.TryParse(iniFile.Read("Settings", "LastMonitor", "0"), lastMonitor)
        For i As Integer = 0 To ModMonitor.MonitorCount - 1
            Dim button As New DisplayButton With {
                .Width = 106,
                .Height = 76,
                .Margin = New Padding(4),
                .Font = New Font("Segoe UI", 10, FontStyle.Bold),
                .ColorUp = ModTheme.NeutralColor,
                .ColorHover = ModTheme.NeutralHover,
                .ColorDown = ModTheme.NeutralDown
            }
            button.Text = ModLanguage.T("displayButton") & " " & (i + 1)
            button.IconImage = ModTheme.LoadIcon("icon-display.png")
            ' The zero-based monitor index, recovered with CInt in DisplayButton_Click.
            button.Tag = i
            ' For example, with three monitors and LastMonitor = 1, only the button captioned "…
            ' 2" starts selected.
            button.IsSelected = (i = lastMonitor)
            AddHandler button.Click, AddressOf Me.DisplayButton_Click
            Me.displayButtons.Add(button)
            Me.pnlDisplays.Controls.Add(button)
        Next i
    End Sub

    Private Sub DisplayButton_Click(sender As Object, e As EventArgs)
        Dim btn As DisplayButton = CType(sender, DisplayButton)
        Dim index As Integer = CInt(btn.Tag)
        ' The controller is ensured first, so ModMonitor always receives a live instance.
        ' ControllerForm is assigned on every click because the instance may have been recreated
        ' since the last one.
        Me.EnsureController()
        Me.SaveLastMonitor(index)
        ModMonitor.ControllerForm = Me._controller
        ModMonitor.MoveFormToMonitor(index)
        ' Leaves exactly one button selected, the one clicked.
        For Each mBtn As DisplayButton In Me.displayButtons
            mBtn.IsSelected = (mBtn Is btn)
        Next
    End Sub

    ''' <summary>
    ''' When collapsed, Bounds is only the 40 px strip at the screen edge, so the cursor must reach
    ''' that strip to reopen the panel. After the cursor leaves, the first outside tick sets a 400
    ''' ms deadline and a later tick at or past it starts hiding. With a 200 ms interval, that is
    ''' usually two or three ticks, roughly 400–600 ms.
    ''' </summary>
    Private Sub HoverCheckTimer_Tick(sender As Object, e As EventArgs)
        If Me.Bounds.Contains(Cursor.Position) Then
            _hideAt = Date.MinValue
            ' While a hide slide runs, _panelVisible is still True, so re-entering does not
            ' reverse it. While a show slide runs it is still False, so ShowPanel may be called
            ' again, which simply keeps the same target.
            If Not _panelVisible Then
                ShowPanel()
            End If
        Else
            If _panelVisible Then
                If _hideAt = Date.MinValue Then
                    _hideAt = Date.Now.AddMilliseconds(400)
                End If
                If Date.Now >= _hideAt Then
                    _hideAt = Date.MinValue
                    HidePanel()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only sets the direction and target; starting an already running timer leaves it running.
    ''' </summary>
    Private Sub ShowPanel()
        _slideDir = 1
        _slideTarget = _fullWidth
        slideTimer.Start()
    End Sub

    Private Sub HidePanel()
        _slideDir = -1
        _slideTarget = _handleWidth
        slideTimer.Start()
    End Sub

    Private Sub SlideTimer_Tick(sender As Object, e As EventArgs)
        ' Moves the left edge by the same amount as the width change, so the right edge stays on
        ' the working area's right border.
        Me.Width += _slideDir * _slideStep
        Me.Left = Screen.PrimaryScreen.WorkingArea.Right - Me.Width
        If (_slideDir = 1 AndAlso Me.Width >= _slideTarget) OrElse (_slideDir = -1 AndAlso Me.Width <= _slideTarget) Then
            ' Clamps any overshoot to the exact target before stopping, and only then records the
            ' new visible state.
            Me.Width = _slideTarget
            Me.Left = Screen.PrimaryScreen.WorkingArea.Right - Me.Width
            slideTimer.Stop()
            _panelVisible = (_slideDir = 1)
        End If
    End Sub

    Private Sub BtnOpenFile_Click(sender As Object, e As EventArgs)
        Using openFileDialog As New OpenFileDialog
            ' The title is chosen directly from LangCode instead of through ModLanguage.T.
            openFileDialog.Title = If(ModLanguage.LangCode = "en", "Select File", "Pilih Fail")
            openFileDialog.Filter = "All Files (*.*)|*.*"
            If openFileDialog.ShowDialog(Me) = DialogResult.OK Then
                ModUtilities.OpenDocument(openFileDialog.FileName)
            End If
        End Using
    End Sub

    Private Sub BtnAbout_Click(sender As Object, e As EventArgs)
        ' Modal dialogs are disposed by Using as soon as they close.
        Using aboutForm As New FrmAbout
            aboutForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub BtnRemote_Click(sender As Object, e As EventArgs)
        Using remoteForm As New FrmRemote
            remoteForm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub BtnExit_Click(sender As Object, e As EventArgs)
        ' The remote server is stopped before Application.Exit.
        ModRemoteServer.StopServer()
        Application.Exit()
    End Sub

    Private Sub CmbLanguage_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SelectedIndex is -1 when nothing is selected, for example after the items are cleared,
        ' and that case is ignored.
        If Me.cmbLanguage.SelectedIndex >= 0 Then
            ModLanguage.SaveLanguageSetting(If(Me.cmbLanguage.SelectedIndex = 0, "ms", "en"))
            Me.ApplyLanguage()
            ' The controller is relabelled only if it exists and has not been closed.
            If Me._controller IsNot Nothing AndAlso Not Me._controller.IsDisposed Then
                Me._controller.RefreshLanguage()
            End If
        End If
    End Sub

    Private Sub BtnCheckUpdate_Click(sender As Object, e As EventArgs)
        ' This check runs on the UI thread, so the wait cursor is the only feedback while the form
        ' is blocked. Success is judged by a non-empty Version, not by the return value of
        ' CheckForUpdate.
        Me.Cursor = Cursors.WaitCursor
        Dim info As New UpdateInfo
        ModUpdate.CheckForUpdate(ModUpdate.UPDATE_URL, info)
        Me.Cursor = Cursors.Default
        If String.IsNullOrEmpty(info.Version) Then
            MessageBox.Show(ModLanguage.T("msgUpdateFail"), ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf ModUpdate.CompareVersions(ModUpdate.CurrentVersion(), info.Version) >= 0 Then
            MessageBox.Show(ModLanguage.T("msgUpdateNone"), ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ShowUpdatePrompt(info)
        End If
    End Sub

    Private Sub Auto_CheckUpdate()
        ' Runs on the thread pool and swallows every exception, so a failed automatic check is
        ' silent. It requires both a True result from CheckForUpdate and a non-empty Version.
        Task.Run(Sub()
                     Try
                         Dim info As New UpdateInfo
                         If ModUpdate.CheckForUpdate(ModUpdate.UPDATE_URL, info) AndAlso Not String.IsNullOrEmpty(info.Version) Then
                             ' Skips the prompt if the window handle does not exist. BeginInvoke
                             ' moves ShowUpdatePrompt onto the UI thread, which owns the form.
                             If Me.IsHandleCreated Then
                                 Me.BeginInvoke(New Action(Sub() Me.ShowUpdatePrompt(info)))
                             End If
                         End If
                     Catch
                     End Try
                 End Sub)
    End Sub

    Private Sub ShowUpdatePrompt(info As UpdateInfo)
        ' The notes are chosen by language code; any code other than "en" uses the Malay notes.
        ' Notes are appended only when non-empty.
        Dim notes As String = If(ModLanguage.LangCode = "en", info.NotesEN, info.NotesMS)
        Dim message As String = ModLanguage.TFormat("msgUpdateAvailable", info.Version)
        If notes.Length > 0 Then
            message &= ControlChars.CrLf & ControlChars.CrLf & ModLanguage.T("lblUpdateNotes") & " " & notes
        End If
        If MessageBox.Show(message, ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            DownloadAndInstall(info)
        End If
    End Sub

    Private Sub DownloadAndInstall(info As UpdateInfo)
        Dim downloadURL As String = info.DownloadURL
        If String.IsNullOrEmpty(downloadURL) Then
            MessageBox.Show(ModLanguage.T("msgUpdateFail"), ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The update button is disabled and relabelled during the download, which blocks a second
        ' download until the UI-thread callback restores it.
        Me.Cursor = Cursors.WaitCursor
        btnCheckUpdate.Enabled = False
        btnCheckUpdate.Text = ModLanguage.T("msgUpdateDownloading")
        Task.Run(Sub()
                     ' A fixed file name in the temp folder, so each download overwrites the
                     ' previous installer.
                     Dim tempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "DigiPresenterPro-Setup.exe")
                     ' An empty string means success. "HASH_MISMATCH" is reported with its own
                     ' message, and any other text is shown after the generic failure message.
                     ' info.Sha256 is passed so DownloadInstaller can check the file against it.
                     Dim err As String = ModUpdate.DownloadInstaller(downloadURL, tempPath, info.Sha256)
                     ' Like the automatic check, results reach the UI only through BeginInvoke,
                     ' and only if the handle still exists.
                     If Me.IsHandleCreated Then
                         Me.BeginInvoke(New Action(Sub()
                                                       Me.Cursor = Cursors.Default
                                                       Me.btnCheckUpdate.Enabled = True
                                                       Me.btnCheckUpdate.Text = ModLanguage.T("cmdCheckUpdate")
                                                       If err.Length > 0 Then
                                                           Dim msg As String
                                                           If err = "HASH_MISMATCH" Then
                                                               msg = ModLanguage.T("msgUpdateHashFail")
                                                           Else
                                                               msg = ModLanguage.T("msgUpdateDownloadFail") & ControlChars.CrLf & err
                                                           End If
                                                           MessageBox.Show(msg, ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                       Else
                                                           If MessageBox.Show(ModLanguage.T("msgUpdateDownloadDone"), ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                                                               Try
                                                                   ' UseShellExecute lets the shell launch the
                                                                   ' downloaded installer. A launch failure is reported
                                                                   ' with the exception message, not rethrown.
                                                                   Process.Start(New ProcessStartInfo(tempPath) With {.UseShellExecute = True})
                                                               Catch ex As Exception
                                                                   MessageBox.Show(ModLanguage.T("msgUpdateDownloadFail") & ControlChars.CrLf & ex.Message, ModLanguage.T("cmdCheckUpdate"), MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                               End Try
                                                           End If
                                                       End If
                                                   End Sub))
                     End If
                 End Sub)
    End Sub
End Class
