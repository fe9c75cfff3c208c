Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json

''' <summary>
''' Perkhidmatan kemas kini automatik DigiPresenter Pro.
''' Semak versi terkini dari pelayan dan muat turun pemasang.
''' </summary>
Public Module ModUpdate

    Public Const UPDATE_URL As String = "https://updates.example/VBNET/PENDRIVE/latest-pendrive.php"
    Private Const DEFAULT_TIMEOUT_MS As Integer = 5000

    ''' <summary>
    ''' Ambil versi semasa aplikasi dalam format "Major.Minor.Build" (tanpa Revision).
    ''' </summary>
    Public Function CurrentVersion() As String
        Dim v = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return $"{v.Major}.{v.Minor}.{v.Build}"
    End Function

    ''' <summary>
    ''' Bandingkan dua nombor versi (format "X.Y.Z").
    ''' Pulangan -1 jika vA lebih lama daripada vB, 0 jika sama, 1 jika vA lebih baru.
    ''' </summary>
    Public Function CompareVersions(vA As String, vB As String) As Integer
        Dim partsA() = vA.Split("."c)
        Dim partsB() = vB.Split("."c)
        For i As Integer = 0 To 2
            Dim ai As Integer = 0, bi As Integer = 0
            If i <= partsA.Length - 1 Then Integer.TryParse(partsA(i), ai)
            If i <= partsB.Length - 1 Then Integer.TryParse(partsB(i), bi)
            If ai < bi Then Return -1
            If ai > bi Then Return 1
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Baca nilai sifat string daripada elemen JSON, pulang "" jika tiada.
    ''' </summary>
    Private Function JsonString(element As JsonElement, key As String) As String
        Dim val As JsonElement
        If element.TryGetProperty(key, val) AndAlso val.ValueKind = JsonValueKind.String Then
            Return val.GetString()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Semak pelayan; jika versi baru tersedia pulang True dan isi info. Jika gagal pulang False.
    ''' </summary>
    Public Function CheckForUpdate(url As String, ByRef info As UpdateInfo) As Boolean
        info.Version = ""
        info.NotesMS = ""
        info.NotesEN = ""
        info.DownloadURL = ""
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(DEFAULT_TIMEOUT_MS)
                client.DefaultRequestHeaders.Add("Cache-Control", "no-cache")
                Dim json = client.GetStringAsync(url).GetAwaiter().GetResult()
                If String.IsNullOrWhiteSpace(json) Then Return False

                Using doc = JsonDocument.Parse(json)
                    Dim root = doc.RootElement
                    info.Version = JsonString(root, "version")
                    info.NotesMS = JsonString(root, "notes_ms")
                    info.NotesEN = JsonString(root, "notes_en")
                    info.DownloadURL = JsonString(root, "download")
                    If String.IsNullOrEmpty(info.DownloadURL) Then
                        info.DownloadURL = JsonString(root, "update")
                    End If
                    info.Sha256 = JsonString(root, "sha256")
                End Using
            End Using
        Catch
            Return False
        End Try

        If String.IsNullOrEmpty(info.Version) Then Return False
        Return CompareVersions(CurrentVersion(), info.Version) < 0
    End Function

    ''' <summary>
    ''' Muat turun fail pemasang ke destPath. Pulang rentetan ralat atau rentetan kosong jika berjaya.
    ''' Jika expectedSha256 tidak kosong, sahkan SHA256. Pulang "HASH_MISMATCH" jika tidak sepadan.
    ''' </summary>
    Public Function DownloadInstaller(url As String, destPath As String,
                                      expectedSha256 As String) As String
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(10)
                Using resp = client.GetAsync(url).GetAwaiter().GetResult()
                    resp.EnsureSuccessStatusCode()
                    Using fs = File.Create(destPath)
                        resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult().CopyTo(fs)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try

        If Not String.IsNullOrWhiteSpace(expectedSha256) Then
            If Not ComputeSha256(destPath).Equals(expectedSha256.Trim(),
                                                   StringComparison.OrdinalIgnoreCase) Then
                Try : File.Delete(destPath) : Catch : End Try
                Return "HASH_MISMATCH"
            End If
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Kira hash SHA256 suatu fail dan pulang sebagai rentetan huruf kecil.
    ''' </summary>
    Private Function ComputeSha256(path As String) As String
        Using sha As SHA256 = SHA256.Create()
            Using fs = File.OpenRead(path)
                Dim hash() As Byte = sha.ComputeHash(fs)
                Dim sb As New StringBuilder()
                For Each b As Byte In hash
                    sb.Append(b.ToString("x2"))
                Next
                Return sb.ToString()
            End Using
        End Using
    End Function

End Module
