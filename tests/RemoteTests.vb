Imports System.Net.Http
Imports System.Net.Sockets

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own free port, freshly
''' defaulted settings files and, through Dispose, a stopped server.
''' </summary>
Public Class RemoteTests
    Implements IDisposable

    Private ReadOnly port As Integer = Phone.FreePort()

    Public Sub New()
        DefaultSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ModRemoteServer.StopServer()
    End Sub

    Private Function Fetch(target As String) As HttpResponseMessage
        Using http As New HttpClient()
            Return http.GetAsync($"http://127.0.0.1:{port}{target}").Result
        End Using
    End Function

    <Fact>
    Public Sub ThePagesAndTheSocketNeedTheToken()
        ' Start returns an empty string on success; the token contains a space.
        Assert.Equal("", ModRemoteServer.Start(port, "pin 1"))
        Assert.Equal(401, CInt(Fetch("/").StatusCode))
        Assert.Equal(401, CInt(Fetch("/qr.png?token=pin").StatusCode))
        ' %20 decodes to the space, so this token matches "pin 1" and the page mentions the socket
        ' path.
        Assert.Contains("/ws", Fetch("/?token=pin%201").Content.ReadAsStringAsync().Result)
        Dim png As Byte() = Fetch("/qr.png?token=pin%201").Content.ReadAsByteArrayAsync().Result
        Assert.Equal({137, 80, 78, 71}, png.Take(4).Select(Function(b) CInt(b)))
        Using phone As New Phone(port, "/ws?token=other")
            ' A socket with the wrong token is refused at the handshake and never counted as a
            ' client.
            Assert.StartsWith("HTTP/1.1 401", phone.Response)
        End Using
        Assert.Equal(0, ModRemoteServer.ClientCount)
    End Sub

    <Fact>
    Public Sub ASocketSessionGreetsAnswersRaisesCommandsAndEndsAtStop()
        Dim commands As New List(Of String)
        Dim handler As ModRemoteServer.CommandReceivedEventHandler =
            Sub(cmd, slide, value)
                SyncLock commands
                    commands.Add($"{cmd}|{slide}|{value}")
                End SyncLock
            End Sub
        ' An empty token means no token is asked for.
        Assert.Equal("", ModRemoteServer.Start(port, ""))
        Using phone As New Phone(port, "/ws", key:=Nothing)
            ' Without a Sec-WebSocket-Key header the upgrade is refused with 400.
            Assert.StartsWith("HTTP/1.1 400", phone.Response)
        End Using
        ' The handler is added only after the failed handshake and removed in Finally, so it
        ' cannot leak into other tests.
        AddHandler ModRemoteServer.CommandReceived, handler
        Try
            Using phone As New Phone(port, "/ws")
                Assert.StartsWith("HTTP/1.1 101", phone.Response)
                Assert.Contains("Sec-WebSocket-Accept: s3pPLMBiTxaQ9kYGzzhZRbK+xOo=", phone.Response)
                ' Each new socket is greeted first with a hello text frame.
                Assert.Equal((1, "{""type"":""hello""}"), phone.Receive())
                phone.Send(9, "beat")
                ' A ping (opcode 9) is answered with a pong (opcode 10) that carries the same
                ' text.
                Assert.Equal((10, "beat"), phone.Receive())
                phone.Command("{""cmd"":""goto"",""slide"":3,""value"":true}")
                ' With no slide the slide is 0, and the value keeps its JSON text "1.50" rather
                ' than a reformatted number.
                phone.Command("{""cmd"":""setadvancetime"",""value"":1.50}")
                ' Without "cmd" no event is raised, which is why exactly two entries are expected.
                phone.Command("{""slide"":2}")
                ' The event may come after Command returns, so the test waits for the list instead
                ' of reading it at once.
                Assert.True(WaitFor(Function() commands.Count >= 2))
                Assert.Equal({"goto|3|true", "setadvancetime|0|1.50"}, commands)
                Assert.Equal(1, ModRemoteServer.ClientCount)
                ModRemoteServer.Broadcast("to all")
                Assert.Equal((1, "to all"), phone.Receive())
                ModRemoteServer.StopServer()
                ' Stopping the server closes the socket, which Receive reports as opcode -1.
                Assert.Equal(-1, phone.Receive().Opcode)
                Assert.Equal(0, ModRemoteServer.ClientCount)
                Assert.False(ModRemoteServer.IsRunning)
            End Using
        Finally
            RemoveHandler ModRemoteServer.CommandReceived, handler
        End Try
    End Sub

    <Fact>
    Public Sub PhoneCommandsDriveTheControllerThatStartedTheServer()
        ' Saving Enable=True makes opening the controller start the server on this port.
        ModRemoteServer.SaveSettings(True, port, "")
        Dim ctrl As FrmPptCtrl = Deck.Opened()
        Try
            Assert.True(ModRemoteServer.IsRunning)
            Using phone As New Phone(port, "/ws")
                phone.Receive()
                phone.Command("{""cmd"":""next""}")
                Assert.Equal(2, phone.Message("status").GetProperty("slide").GetInt32())
                phone.Command("{""cmd"":""goto"",""slide"":99}")
                Assert.True(WaitFor(Function() Deck.Status(ctrl).EndsWith("4 - 4")))
                phone.Command("{""cmd"":""prev""}")
                phone.Command("{""cmd"":""status""}")
                Dim reply As Text.Json.JsonElement
                ' Status messages from earlier commands may still be queued, so messages are read
                ' until one reports slide 2.
                Do
                    reply = phone.Message("status")
                Loop Until reply.GetProperty("slide").GetInt32() = 2
                Assert.Equal(4, reply.GetProperty("total").GetInt32())
                Assert.Equal("deck.pptx", reply.GetProperty("filename").GetString())
                Assert.Equal("Notes of slide 2", reply.GetProperty("notes").GetString())
                ' The preview is base64 image data whose first decoded byte is &HFF.
                Assert.Equal(&HFF, Convert.FromBase64String(reply.GetProperty("preview").GetString())(0))
                phone.Command("{""cmd"":""setadvancetime"",""value"":5000}")
                ' 5000 is outside the allowed range and is stored as 999.
                Assert.Equal(999, phone.Message("settings").GetProperty("advanceTime").GetInt32())
                phone.Command("{""cmd"":""setsoundfile"",""value"":""missing.wav""}")
                Assert.NotEqual("missing.wav", phone.Message("settings").GetProperty("soundFile").GetString())
                phone.Command("{""cmd"":""setmode"",""value"":""app""}")
                phone.Command("{""cmd"":""setloop"",""value"":true}")
                phone.Command("{""cmd"":""setsound"",""value"":false}")
                Dim settings As Text.Json.JsonElement
                ' Each setting command may answer with its own settings message, so messages are
                ' read until the last one, with sound off, arrives.
                Do
                    settings = phone.Message("settings")
                Loop While settings.GetProperty("sound").GetBoolean()
                Assert.Equal("app", settings.GetProperty("mode").GetString())
                Assert.True(settings.GetProperty("loop").GetBoolean())
                ' The mode is written to the monitor file as well as reported to the phone.
                Assert.Equal("app", New IniFile(ModConfig.MonitorFile()).Read("Settings", "AdvanceMode", ""))
                phone.Command("{""cmd"":""stop""}")
                Assert.True(WaitFor(Function() Deck.Status(ctrl) = ModLanguage.T("lblStatusEmpty")))
            End Using
        Finally
            Deck.Close(ctrl)
        End Try
    End Sub

    <Fact>
    Public Sub TheQrDialogKeepsItsSettingsAndStartsAndStopsTheServer()
        ModRemoteServer.SaveSettings(True, port, "abc")
        Using dlg As New FrmRemote()
            dlg.Show()
            Assert.True(Field(Of CheckBox)(dlg, "chkEnable").Checked)
            Assert.Equal("abc", Field(Of TextBox)(dlg, "txtToken").Text)
            Assert.NotNull(Field(Of PictureBox)(dlg, "picQr").Image)
            Assert.EndsWith($":{port}/?token=abc", Field(Of Label)(dlg, "lblUrl").Text)
            Dim other As Integer = Phone.FreePort()
            Field(Of NumericUpDown)(dlg, "numPort").Value = other
            Field(Of TextBox)(dlg, "txtToken").Text = "xyz"
            Field(Of CheckBox)(dlg, "chkEnable").Checked = False
            Dim enable As Boolean, savedPort As Integer, token As String = Nothing
            ' Changing the controls saved the settings at once, before any button was clicked.
            ModRemoteServer.LoadSettings(enable, savedPort, token)
            Assert.Equal((False, other, "xyz"), (enable, savedPort, token))
            Assert.EndsWith($":{other}/?token=xyz", Field(Of Label)(dlg, "lblUrl").Text)

            Click(dlg, "btnToggle")
            Assert.True(ModRemoteServer.IsRunning)
            Assert.Equal(ModLanguage.T("cmdRemoteStop"), Field(Of Button)(dlg, "btnToggle").Text)
            ' lblInfo ends with the client count, ": 1)", once this phone is connected.
            Using phone As New Phone(other, "/ws?token=xyz")
                Assert.True(WaitFor(Function() Field(Of Label)(dlg, "lblInfo").Text.EndsWith(": 1)"), 3000))
            End Using
            Click(dlg, "btnToggle")
            Assert.False(ModRemoteServer.IsRunning)
            Assert.Equal(ModLanguage.T("msgRemoteStopped"), Field(Of Label)(dlg, "lblStatus").Text)

            ' Holding the new port on all addresses makes the server's start fail.
            Dim busy As New TcpListener(Net.IPAddress.Any, other)
            busy.Start()
            Try
                Using d As New Dialogs()
                    Click(dlg, "btnToggle")
                    ' The failure is shown as exactly one message box, which starts with the port
                    ' error text.
                    Assert.StartsWith(ModLanguage.T("msgRemotePortError"), d.Messages.Single())
                End Using
            Finally
                busy.Stop()
            End Try
            Assert.False(ModRemoteServer.IsRunning)
            Click(dlg, "btnClose")
            Assert.False(dlg.Visible)
        End Using
    End Sub
End Class
