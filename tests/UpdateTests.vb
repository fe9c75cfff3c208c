Imports System.Net
Imports System.Security.Cryptography
Imports System.Text

Public Class UpdateTests
    Implements IDisposable

    Private ReadOnly port As Integer = Phone.FreePort()
    Private ReadOnly server As New HttpListener()
    Private ReadOnly installer As Byte() = Encoding.ASCII.GetBytes("installer")
    Private json As String = ""

    Public Sub New()
        server.Prefixes.Add($"http://127.0.0.1:{port}/")
        server.Start()
        ' Serve runs on a pool thread because GetContext blocks until a request arrives.
        Task.Run(Sub() Serve())
    End Sub

    Private Sub Serve()
        Try
            Do
                ' Once Dispose closes the listener, GetContext throws and the empty Catch ends the
                ' loop.
                Dim c As HttpListenerContext = server.GetContext()
                Dim body As Byte() = If(c.Request.Url.AbsolutePath = "/setup.exe", installer, Encoding.UTF8.GetBytes(json))
                c.Response.OutputStream.Write(body, 0, body.Length)
                c.Response.Close()
            Loop
        Catch
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Close()
    End Sub

    Private Function Url(name As String) As String
        Return $"http://127.0.0.1:{port}/{name}"
    End Function

    Private Function InstallerSha256() As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(installer)).Replace("-", "")
        End Using
    End Function

    <Fact>
    Public Sub CompareVersionsComparesThreeNumericParts()
        Assert.Equal(-1, ModUpdate.CompareVersions("1.0.9", "1.1.0"))
        Assert.Equal(1, ModUpdate.CompareVersions("2.0", "1.9.9"))
        ' Only the first three parts count, so a fourth part is ignored.
        Assert.Equal(0, ModUpdate.CompareVersions("1.2", "1.2.0.7"))
        ' A part that isn't a number counts as 0, which makes "1.x.0" equal to "1.0".
        Assert.Equal(0, ModUpdate.CompareVersions("1.x.0", "1.0"))
    End Sub

    <Fact>
    Public Sub CheckForUpdateReportsOnlyANewerVersion()
        Dim info As New UpdateInfo()
        ' A 9.1.0 release is reported, and every field is filled from the JSON.
        json = $"{{""version"":""9.1.0"",""notes_ms"":""Baru"",""notes_en"":""New"",""update"":""{Url("setup.exe")}"",""sha256"":""ab""}}"
        Assert.True(ModUpdate.CheckForUpdate(Url("latest"), info))
        Assert.Equal({"9.1.0", "Baru", "New", Url("setup.exe"), "ab"}, {info.Version, info.NotesMS, info.NotesEN, info.DownloadURL, info.Sha256})
        json = "{""version"":""1.0.0"",""download"":""x"",""update"":""y""}"
        ' An older version is not reported, yet the fields are still filled, with "download"
        ' taking precedence over "update" for the URL.
        Assert.False(ModUpdate.CheckForUpdate(Url("latest"), info))
        Assert.Equal(("1.0.0", "x"), (info.Version, info.DownloadURL))
        json = "{""notes_en"":""x""}"
        Assert.False(ModUpdate.CheckForUpdate(Url("latest"), info))
        ' Text that isn't JSON fails the check and leaves Version empty.
        json = "not json"
        Assert.False(ModUpdate.CheckForUpdate(Url("latest"), info))
        Assert.Equal("", info.Version)
    End Sub

    <Fact>
    Public Sub DownloadInstallerChecksTheSha256()
        Dim dest As String = Path.Combine(Path.GetTempPath(), "update-test.exe")
        ' Spaces around the expected hash are ignored; an empty string means success.
        Assert.Equal("", ModUpdate.DownloadInstaller(Url("setup.exe"), dest, " " & InstallerSha256() & " "))
        Assert.Equal(installer, File.ReadAllBytes(dest))
        ' On a mismatch the downloaded file is deleted.
        Assert.Equal("HASH_MISMATCH", ModUpdate.DownloadInstaller(Url("setup.exe"), dest, "00"))
        Assert.False(File.Exists(dest))
        ' A port that was just freed has no listener, so the download fails with a non-empty
        ' error.
        Assert.NotEqual("", ModUpdate.DownloadInstaller($"http://127.0.0.1:{Phone.FreePort()}/setup.exe", dest, ""))
    End Sub

    <Fact>
    Public Sub TheMenuOffersTheUpdateInTheCurrentLanguageAndDownloadsIt()
        DefaultSettings()
        ModLanguage.SaveLanguageSetting("en")
        Dim info As New UpdateInfo With {.Version = "9.1.0", .NotesMS = "Baru", .NotesEN = "New", .DownloadURL = Url("setup.exe"), .Sha256 = "00"}
        Dim prompt As Reflection.MethodInfo = GetType(FrmMainMenu).GetMethod("ShowUpdatePrompt", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Using menu As New FrmMainMenu()
            menu.Show()
            ' Yes accepts the download; the hash "00" then fails, which gives the second message.
            Using d As New Dialogs(DialogResult.Yes)
                prompt.Invoke(menu, {info})
                Assert.True(WaitFor(Function() d.Messages.Count = 2))
                ' The English notes are shown because English was selected above.
                Assert.Equal("Update available: Version 9.1.0. Download now?" & vbCrLf & vbCrLf & "Update notes: New", d.Messages(0))
                Assert.Equal("Integrity check failed (file may be corrupted).", d.Messages(1))
            End Using
            info.Sha256 = InstallerSha256()
            ' Yes downloads and No declines installing, which leaves the file in the temp folder.
            Using d As New Dialogs(DialogResult.Yes, DialogResult.No)
                prompt.Invoke(menu, {info})
                Assert.True(WaitFor(Function() d.Messages.Count = 2))
                Assert.Equal("Update downloaded. Install now?", d.Messages(1))
            End Using
            Assert.Equal(installer, File.ReadAllBytes(Path.Combine(Path.GetTempPath(), "DigiPresenterPro-Setup.exe")))
            ' The update button is enabled again after the prompt finishes.
            Assert.True(Field(Of Button)(menu, "btnCheckUpdate").Enabled)
        End Using
        ModLanguage.SaveLanguageSetting("ms")
    End Sub
End Class
