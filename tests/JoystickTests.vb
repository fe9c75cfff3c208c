''' <summary>
''' Exercises the joystick tester form, with button bits fed through JoystickFile. Each button acts
''' once per press: bits 4, 8 and 16 toggle the boxes for buttons 3 to 5 and log the press, and bit
''' 1 brings up a message. Both axes at 0 read as no controller, and after the form closes, presses
''' no longer reach it.
''' </summary>
Public Class JoystickTests
    <Fact>
    Public Sub TheTesterShowsTheAxesLogsEachPressOnceAndToggesItsBoxesUntilClosed()
        File.WriteAllText(JoystickFile, "0 0 0")
        Environment.SetEnvironmentVariable("WINMM_JOYSTICK", JoystickFile)
        Try
            Using tester As New FrmJoystick(), d As New Dialogs()
                tester.Show()
                Dim log As ListBox = Field(Of ListBox)(tester, "lstLog")
                Dim boxes As CheckBox() = {Field(Of CheckBox)(tester, "chkButton3"), Field(Of CheckBox)(tester, "chkButton4"), Field(Of CheckBox)(tester, "chkButton5")}
                ' At 0, 0 nothing is logged, even though button 3 is held.
                Joystick("0 0 4")
                Assert.Empty(log.Items)
                ' Two reads of the same state log button 3 only once.
                Joystick("5 7 4")
                Joystick("5 7 4")
                Assert.Equal("X: 5   Y: 7", Field(Of Label)(tester, "lblXY").Text)
                Assert.Equal("Status Kawalan: Disambung", Field(Of Label)(tester, "lblStatus").Text)
                Assert.Equal(1, log.Items.Count)
                Assert.StartsWith("Butang 3 ditekan", CStr(log.Items(0)))
                Assert.Equal({True, False, False}, boxes.Select(Function(b) b.Checked))
                Joystick("5 7 0")
                ' 24 is 8 plus 16, so buttons 4 and 5 toggle on while box 3 stays checked.
                Joystick("5 7 24")
                Assert.Equal({True, True, True}, boxes.Select(Function(b) b.Checked))
                Joystick("5 7 1")
                Assert.Equal("Button 1", d.Messages.Single())
                ' Button 3 was released in between, so this new press unchecks box 3.
                Joystick("5 7 4")
                Assert.False(boxes(0).Checked)
                Click(tester, "btnTestAll")
                Assert.Equal({True, True, True}, boxes.Select(Function(b) b.Checked))
                Assert.StartsWith("Mod Uji Semua Butang", CStr(log.Items(log.Items.Count - 1)))
                Joystick("0 0 0")
                Assert.Equal("Status Kawalan: Tidak Disambung", Field(Of Label)(tester, "lblStatus").Text)
                tester.Close()
                Joystick("5 7 1")
                Assert.Equal("Button 1", d.Messages.Single())
            End Using
        Finally
            Environment.SetEnvironmentVariable("WINMM_JOYSTICK", Nothing)
        End Try
    End Sub
End Class
