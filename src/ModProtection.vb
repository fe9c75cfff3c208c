Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

' Perlindungan lesen berdasarkan nombor siri pemacu (hanya Windows).
' Senarai nombor siri dibaca dari server (admin control) dan digabung dengan senarai nombor siri default.
' Jika server gagal, hanya senarai nombor siri default digunakan.
' Nombor siri yang tiada dalam senarai disemak sebagai trial melalui server (kiraan di pihak server).
'MSDOS MODE : Cara dapatkan Nombor Siri: vol D:   <<<< D ialah huruf pemacu anda (D, E, F ... berbeza mengikut hos)

Public Module ModProtection

    Private Declare Ansi Function GetVolumeInformation Lib "kernel32.dll" (
        ByVal lpRootPathName As String,
        ByVal lpVolumeNameBuffer As String,
        ByVal nVolumeNameSize As UInteger,
        ByRef lpVolumeSerialNumber As UInteger,
        ByRef lpMaximumComponentLength As UInteger,
        ByRef lpFileSystemFlags As UInteger,
        ByVal lpFileSystemNameBuffer As String,
        ByVal nFileSystemNameSize As UInteger
    ) As Boolean

    ' (Lalai Admin) Nombor siri default yang sentiasa dibenarkan (dapatkan dengan "vol E:" dalam CMD; berbeza mengikut mesin hos)
    Private ReadOnly DefaultSerials() As String = {
        "<DRIVE_SERIAL_1>", "<DRIVE_SERIAL_2>"
    }

    ' Pautan fail JSON di Server (admin control), isi fail serial.json contoh: {"serials":["...","..."]}
    Private Const SERIAL_URL As String = "https://license.example/VBNET/PENDRIVE/serial.json"
    ''' <summary>
    ''' Shared by both requests. One GetLicenseStatus call can block for about 10 s: 5 s for the
    ''' serial list plus 5 s for the trial check.
    ''' </summary>
    Private Const SERIAL_TIMEOUT_MS As Integer = 5000

    Private Function ExeDriveRoot() As String
        ' For an exe under "E:\App" this gives "E:\". GetVolumeInformation needs the trailing
        ' backslash.
        Return Path.GetPathRoot(AppPath)
    End Function

    ' Dapatkan nombor siri pemacu (format 8 hex, seperti DIR)
    Public Function GetDriveSerialNumber(driveRoot As String) As String
        Dim serialNum As UInteger = 0
        Dim maxComponentLen As UInteger = 0
        Dim flags As UInteger = 0
        Dim volNameBuf As String = New String(Chr(0), 255)
        Dim fsNameBuf As String = New String(Chr(0), 255)
        ' Fails for a missing root or a drive with no media. The empty result makes IsAuthorized
        ' False and GetLicenseStatus Denied.
        If Not GetVolumeInformation(driveRoot, volNameBuf, 255, serialNum, maxComponentLen, flags, fsNameBuf, 255) Then
            Return String.Empty
        End If
        ' Zero-padded uppercase hex, for example 255 becomes "000000FF". Matching in IsAuthorized
        ' ignores case.
        Return serialNum.ToString("X8")
    End Function

    ' True jika exe dijalankan dari Pemacu Boleh Tanggal (Removable)
    Public Function IsRunningFromRemovableDrive() As Boolean
        Try
            Dim di As New DriveInfo(ExeDriveRoot())
            Return (di.DriveType = DriveType.Removable)
        Catch
            ' Any error reading the drive counts as not removable.
            Return False
        End Try
    End Function

    ' True jika nombor siri pemacu exe ada dalam senarai yang dibenarkan
    Public Function IsAuthorized() As Boolean
        Dim drvSerial As String = GetDriveSerialNumber(ExeDriveRoot())
        If drvSerial.Length = 0 Then Return False
        Dim list() As String = LoadAuthorizedSerials()
        For Each s In list
            If String.Equals(drvSerial, s, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Senarai penuh: default lalai + fetch dari Server
    Private Function LoadAuthorizedSerials() As String()
        ' Cuba fetch dari Server terlebih dahulu
        Dim fetched() As String = FetchSerialsFromServer()
        Dim list As New List(Of String)()
        ' Defaults always go in first, so a failed fetch still accepts the default serials.
        list.AddRange(DefaultSerials)
        If fetched IsNot Nothing Then
            list.AddRange(fetched)
        End If
        Return list.ToArray()
    End Function

    ' Fetch senarai serial dari Server (format JSON: {"serials":["...","..."]})
    Private Function FetchSerialsFromServer() As String()
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(SERIAL_TIMEOUT_MS)
                client.DefaultRequestHeaders.Add("Cache-Control", "no-cache")

                ' Blocks the calling thread until the reply or the timeout. No-cache asks proxies
                ' not to return a stale list.
                Dim response As String = client.GetStringAsync(SERIAL_URL).GetAwaiter().GetResult()
                If String.IsNullOrWhiteSpace(response) Then
                    Return Nothing
                End If

                Using doc As JsonDocument = JsonDocument.Parse(response)
                    Dim root As JsonElement = doc.RootElement
                    Dim serialsElement As JsonElement
                    ' A missing or non-array "serials" returns Nothing. Non-string and blank items
                    ' are skipped, and the rest are trimmed.
                    If root.TryGetProperty("serials", serialsElement) AndAlso
                       serialsElement.ValueKind = JsonValueKind.Array Then

                        Dim results As New List(Of String)()
                        For Each item In serialsElement.EnumerateArray()
                            If item.ValueKind = JsonValueKind.String Then
                                Dim val As String = item.GetString()
                                If Not String.IsNullOrWhiteSpace(val) Then
                                    results.Add(val.Trim())
                                End If
                            End If
                        Next
                        Return results.ToArray()
                    End If
                End Using
            End Using
        Catch
            ' Senyap - server mungkin sibuk/berlimit/tiada
        End Try
        ' Any failure gives Nothing, which is treated the same as an empty server list.
        Return Nothing
    End Function

    ' ========== TRIAL SERVER (server-side counter, admin control) =========
    Private Const TRIAL_URL As String = "https://license.example/VBNET/PENDRIVE/trial-admin.php"

    Public Enum LicenseStatus
        Full            ' serial dalam senarai dibenarkan
        Trial           ' trial baru / masih ada baki
        TrialExpired    ' kuota trial habis
        Offline         ' tak dapat sambung server (fallback)
        Denied          ' serial tak sah
    End Enum

    ' Entry point: tentukan status lesen
    Public Function GetLicenseStatus(ByRef remainingOpens As Integer) As LicenseStatus
        ' Stays 0 unless the trial reply supplies a number. Full, Denied and failed requests
        ' report 0.
        remainingOpens = 0
        Dim drvSerial As String = GetDriveSerialNumber(ExeDriveRoot())
        If drvSerial.Length = 0 Then Return LicenseStatus.Denied

        ' Checked before CheckTrial, so a listed serial never reaches the trial counter.
        If IsAuthorized() Then Return LicenseStatus.Full

        ' Semak / consume trial di server
        Dim trialResult As String = CheckTrial(drvSerial, remainingOpens)
        ' Statuses must match exactly. Empty or unknown values give Denied. A server reply of
        ' "offline" also maps to Offline.
        If trialResult = "allowed" Then Return LicenseStatus.Trial
        If trialResult = "expired" Then Return LicenseStatus.TrialExpired
        If trialResult = "offline" Then Return LicenseStatus.Offline
        Return LicenseStatus.Denied
    End Function

    ' Panggil trial-admin.php?action=check (server consume; hard-enforced)
    Private Function CheckTrial(serial As String, ByRef remaining As Integer) As String
        remaining = 0
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMilliseconds(SERIAL_TIMEOUT_MS)
                ' Escaped so the serial is sent as one query value.
                Dim url As String = TRIAL_URL & "?action=check&serial=" & Uri.EscapeDataString(serial)
                Dim response As String = client.GetStringAsync(url).GetAwaiter().GetResult()
                ' Blank replies, timeouts, HTTP errors and bad JSON all end as "offline".
                If String.IsNullOrWhiteSpace(response) Then Return "offline"
                Using doc As JsonDocument = JsonDocument.Parse(response)
                    Dim root As JsonElement = doc.RootElement
                    Dim status As String = ""
                    Dim el As JsonElement
                    If root.TryGetProperty("status", el) AndAlso el.ValueKind = JsonValueKind.String Then status = el.GetString()
                    Dim rv As JsonElement
                    ' Set only for numeric values. A fraction or an out-of-range number makes
                    ' GetInt32 throw, which gives "offline" with remaining left at 0.
                    If root.TryGetProperty("remaining", rv) AndAlso rv.ValueKind = JsonValueKind.Number Then remaining = rv.GetInt32()
                    Return status
                End Using
            End Using
        Catch
        End Try
        Return "offline"
    End Function

End Module
