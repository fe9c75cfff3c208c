''' <summary>
''' Tests the main menu panel at the right edge of the primary screen. It covers how the panel
''' collapses to its banner and slides back, and how display buttons create, reuse and remember the
''' controller. It also checks how the language box relabels both forms and how the open-file,
''' update and exit buttons behave when nothing outside answers. Each test builds a new menu;
''' Dispose closes any controller, disposes the menu and resets the language to ms.
''' </summary>
Public Class MenuTests
    Implements IDisposable

    Private ReadOnly menu As FrmMainMenu

    Public Sub New()
        DefaultSettings()
        menu = New FrmMainMenu()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If ModMonitor.ControllerForm IsNot Nothing Then ModMonitor.ControllerForm.Close()
        menu.Dispose()
        ModLanguage.SaveLanguageSetting("ms")
    End Sub

    Private Function DisplayButtons() As List(Of DisplayButton)
        Return Field(Of List(Of DisplayButton))(menu, "displayButtons")
    End Function

    <Fact>
    Public Sub ThePanelShrinksToItsBannerAfterTheCursorLeavesAndSlidesBack()
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The cursor starts over the panel's area, so the panel opens full size: 400 by 480 at the
        ' top right of the working area.
        Cursor.Position = New Point(area.Right - 100, area.Top + 100)
        menu.Show()
        Assert.Equal(New Rectangle(area.Right - 400, area.Top, 400, 480), menu.Bounds)
        ' Moving the cursor away doesn't shrink the panel at once. After 300 ms it is still 400
        ' wide, and then it collapses to a 40-pixel strip against the right edge.
        Cursor.Position = New Point(area.Left + 10, area.Bottom - 10)
        Pump(300)
        Assert.Equal(400, menu.Width)
        Assert.True(WaitFor(Function() menu.Width = 40, 3000))
        Assert.Equal(area.Right - 40, menu.Left)
        ' Bringing the cursor back to the right edge widens the panel to 400 again.
        Cursor.Position = New Point(area.Right - 10, area.Top + 100)
        Assert.True(WaitFor(Function() menu.Width = 400, 3000))
        Assert.Equal(area.Right - 400, menu.Left)
    End Sub

    <Fact>
    Public Sub ADisplayButtonShowsTheControllerMaximizedThereAndIsRemembered()
        Dim ini As New IniFile(ModConfig.MonitorFile())
        ' With LastMonitor at 5, button 0 starts unselected, and clicking it overwrites the value
        ' with 0.
        ini.Write("Settings", "LastMonitor", "5")
        ini.Save()
        menu.Show()
        Assert.Equal(Screen.AllScreens.Length, DisplayButtons().Count)
        Assert.Equal("Paparan 1", DisplayButtons()(0).Text)
        Assert.False(DisplayButtons()(0).IsSelected)
        DisplayButtons()(0).PerformClick()
        Dim ctrl As Form = ModMonitor.ControllerForm
        Assert.True(ctrl.Visible)
        ' The controller fills the first screen's working area.
        Assert.Equal(Screen.AllScreens(0).WorkingArea, ctrl.Bounds)
        Assert.True(DisplayButtons()(0).IsSelected)
        Assert.Equal("0", New IniFile(ModConfig.MonitorFile()).Read("Settings", "LastMonitor", ""))
        ' A second click keeps the same controller; only after it is closed does a click make a
        ' new one.
        DisplayButtons()(0).PerformClick()
        Assert.Same(ctrl, ModMonitor.ControllerForm)
        ctrl.Close()
        DisplayButtons()(0).PerformClick()
        Assert.NotSame(ctrl, ModMonitor.ControllerForm)
    End Sub

    ''' <summary>What the screen shows where the control stands.</summary>
    Private Shared Function OnScreen(c As Control) As Byte()
        ' Copies the screen pixels under the control and returns them as BMP bytes, so a repaint
        ' shows up and not just a changed Text.
        Using shot As New Bitmap(c.Width, c.Height)
            Using g As Graphics = Graphics.FromImage(shot)
                g.CopyFromScreen(c.PointToScreen(Point.Empty), Point.Empty, c.Size)
            End Using
            Using bytes As New MemoryStream()
                shot.Save(bytes, Imaging.ImageFormat.Bmp)
                Return bytes.ToArray()
            End Using
        End Using
    End Function

    <Fact>
    Public Sub TheLanguageBoxRelabelsTheMenuAndTheControllerAndIsSaved()
        menu.Show()
        DisplayButtons()(0).PerformClick()
        Dim banner As Control = Field(Of Control)(menu, "banner")
        ' Without a window manager, TopMost does not keep the menu above the maximized controller.
        menu.BringToFront()
        Pump(300)
        Dim before As Byte() = OnScreen(banner)
        ' Index 1 is English: the banner repaints, lang=en is saved, and the labels change on both
        ' the menu and the open controller.
        Field(Of ComboBox)(menu, "cmbLanguage").SelectedIndex = 1
        Pump(300)
        Assert.NotEqual(before, OnScreen(banner))
        Assert.Equal("en", New IniFile(ModConfig.LangFile()).Read("Settings", "lang", ""))
        Assert.Equal("Exit", Field(Of Button)(menu, "btnExit").Text)
        Assert.Equal("Display 1", DisplayButtons()(0).Text)
        Assert.Equal("MONITOR MENU", banner.Text)
        Assert.Equal("Open PowerPoint", Field(Of Button)(ModMonitor.ControllerForm, "btnOpen").Text)
        Assert.Equal("Follow PowerPoint timing (per-slide)", Field(Of RadioButton)(ModMonitor.ControllerForm, "rbModePpt").Text)
    End Sub

    <Fact>
    Public Sub OpenFileHandsTheFileToTheShellAndLogsAFailure()
        Dim log As String = Path.Combine(ModUtilities.AppPath, "app_log.txt")
        File.Delete(log)
        menu.Show()
        Using New Dialogs With {.FileToOpen = Deck.Write()}
            Click(menu, "btnOpenFile")
        End Using
        ' The shell can't open the deck here, so the menu logs an OpenDocument error.
        Assert.Contains("OpenDocument Error", File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub CheckForUpdatesSaysItCannotCheckWhenTheHostIsUnreachable()
        menu.Show()
        Using d As New Dialogs()
            Click(menu, "btnCheckUpdate")
            Assert.Equal(ModLanguage.T("msgUpdateFail"), d.Messages.Single())
        End Using
    End Sub

    <Fact>
    Public Sub ExitStopsTheRemoteServerAndClosesTheMenu()
        menu.Show()
        ' A server is started on a free port first, so Exit has one to stop.
        Assert.Equal("", ModRemoteServer.Start(Phone.FreePort(), ""))
        Click(menu, "btnExit")
        Assert.False(ModRemoteServer.IsRunning)
        ' Hiding is polled for rather than checked at once.
        Assert.True(WaitFor(Function() Not menu.Visible))
    End Sub
End Class
