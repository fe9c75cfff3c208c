Imports System.IO

Public Module ModConfig
    Public Function LangFile() As String
        Return Path.Combine(ModUtilities.AppPath, "language.ini")
    End Function

    Public Function ConfigFile() As String
        Return Path.Combine(ModUtilities.AppPath, "config.ini")
    End Function

    Public Function MonitorFile() As String
        Return Path.Combine(ModUtilities.AppPath, "monitor_config.ini")
    End Function

    Public Sub EnsureDir(dirPath As String)
        If Not Directory.Exists(dirPath) Then
            Directory.CreateDirectory(dirPath)
        End If
    End Sub

    ' ================== SIFIR KOD HARDCODE (DEPENDENCY) ==================
    ' Apabila fail luaran tidak wujud, kita bina semula dengan nilai lalai.
    ' Nilai sedia ada kekal dalam fail (tidak ditimpa).
    Public Sub EnsureExternalFiles()
        Dim missing As String = ""

        If Not File.Exists(LangFile()) Then
            RebuildLanguageFile()
            missing &= "- language.ini" & vbCrLf
        End If
        If Not File.Exists(ConfigFile()) Then
            RebuildConfigFile()
            missing &= "- config.ini" & vbCrLf
        End If
        If Not File.Exists(MonitorFile()) Then
            RebuildMonitorFile()
            missing &= "- monitor_config.ini" & vbCrLf
        End If

        ' Direktori yang mudah dicipta (tiada kandungan)
        EnsureDir(Path.Combine(ModUtilities.AppPath, "sounds"))
        EnsureDir(Path.Combine(ModUtilities.AppPath, "Thumbnails"))

        If missing.Length > 0 Then
            MessageBox.Show("Fail tetapan berikut tidak wujud dan telah dicipta semula:" & vbCrLf & vbCrLf &
                            missing & vbCrLf &
                            "Aplikasi akan menggunakan nilai lalai.",
                            "Fail Tetapan", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    ' Bina semula language.ini dengan tetapan lengkap (dwibahasa)
    Private Sub RebuildLanguageFile()
        Dim ini As New IniFile(LangFile())

        ' Bahagian Settings
        ini.Write("Settings", "lang", "ms")

        ' Bahagian BM
        ini.Write("ms", "cmdOpenPowerPoint", "Buka PowerPoint")
        ini.Write("ms", "cmdClosePPTX", "Tutup Persembahan")
        ini.Write("ms", "cmdClose", "Keluar")
        ini.Write("ms", "cmdExit", "Keluar")
        ini.Write("ms", "cmdNext", "Seterusnya")
        ini.Write("ms", "cmdPrev", "Balik")
        ini.Write("ms", "cmdPilih", "Guna")
        ini.Write("ms", "cmdCheckUpdate", "Semak Kemaskini")
        ini.Write("ms", "cmdSetting", "Seting")
        ini.Write("ms", "cmdAbout", "About")
        ini.Write("ms", "cmdRunNotepad", "Notepad")
        ini.Write("ms", "cmdRunApp", "Run App")
        ini.Write("ms", "cmdOpenFile", "Buka Fail")
        ini.Write("ms", "cmdDisplay", "Tukar Paparan Skrin")
        ini.Write("ms", "cmdSettingOpen", "Open Setting")
        ini.Write("ms", "cmdSettingClose", "Close Setting")

        ini.Write("ms", "cmdPrevBracket", "Balik [{0}]")
        ini.Write("ms", "cmdNextBracket", "Seterusnya [{0}]")

        ini.Write("ms", "titleController", "Kawalan Slide PowerPoint")
        ini.Write("ms", "titleMonitorSwitcher", "Monitor Switcher")
        ini.Write("ms", "titleError", "Ralat")
        ini.Write("ms", "titleWarning", "Peringatan")

        ini.Write("ms", "lblMainFunction", "Fungsi Utama :")
        ini.Write("ms", "lblSelectDisplay", "Pilih Paparan Skrin:")
        ini.Write("ms", "lblHiddenSlide", "Slide Sembunyi Tidak Di Paparkan :")
        ini.Write("ms", "lblStatusSlide", "Status Slide :")
        ini.Write("ms", "lblStatusNote", "Status Nota :")
        ini.Write("ms", "lblTranslation", "Alih Bahasa")
        ini.Write("ms", "lblStatusEmpty", "Tiada fail PowerPoint dibuka.")
        ini.Write("ms", "lblRunProgram", "Jalankan Program:")
        ini.Write("ms", "lblStatusInfo", "Status & Nota:")
        ini.Write("ms", "lblCurrentSlide", "Slaid Semasa:")
        ini.Write("ms", "lblFilePrefix", "Nama Fail:")
        ini.Write("ms", "lblSlideOf", "Slide:")
        ini.Write("ms", "lblTotalSlides", "Jumlah Slide:")
        ini.Write("ms", "lblSlideIndex", "Slide {0}")
        ini.Write("ms", "lblStatusPrefix", "[{0}] ")

        ' Setting tab
        ini.Write("ms", "chkSound", "Bunyi AKTIF / BIMBINGAN")
        ini.Write("ms", "rbModePpt", "Ikut masa PowerPoint (per-slide)")
        ini.Write("ms", "rbModeApp", "Auto Aplikasi (seragam)")
        ini.Write("ms", "chkLoop", "Gelung di hujung")
        ini.Write("ms", "lblAdvanceTime", "Masa per slaid (saat):")
        ini.Write("ms", "lblSound", "Bunyi Notifikasi:")
        ini.Write("ms", "cmdTestSound", "Test")
        ini.Write("ms", "lblSettingSlide", "Tetapan Slide :")

        ' Monitor menu
        ini.Write("ms", "bannerTitle", "MENU MONITOR")
        ini.Write("ms", "statusHidden", "Status: Slide SEMBUNYI*")
        ini.Write("ms", "statusVisible", "Status: Slide TAMPIL")
        ini.Write("ms", "notesLabel", "Nota: ")
        ini.Write("ms", "notesNone", "Nota: (tiada)")
        ini.Write("ms", "displayItem", "Paparan Skrin")
        ini.Write("ms", "menuDisplayItem", "Paparan Skrin")
        ini.Write("ms", "displayButton", "Paparan")
        ini.Write("ms", "msgNoMonitor", "Tiada monitor dikesan. Sila sambungkan paparan.")

        ' About
        ini.Write("ms", "aboutCaption", "About")
        ini.Write("ms", "aboutTitle", "DigiPresenter Pro")
        ini.Write("ms", "aboutVersion", "Versi")
        ini.Write("ms", "aboutUpdated", "Kemaskini")
        ini.Write("ms", "aboutDescription", "Touchscreen PowerPoint Controller dengan Kawalan Jauh")
        ini.Write("ms", "aboutProgrammer", "Pengaturcara")
        ini.Write("ms", "aboutWebsite", "Laman Web")
        ini.Write("ms", "aboutEmail", "E-mel")
        ini.Write("ms", "aboutPhone", "Telefon")
        ini.Write("ms", "cmdWeb", "Laman Web")
        ini.Write("ms", "cmdEmail", "E-mel")

        ' Mesej
        ini.Write("ms", "msgNoPresentation", "Tiada Slide PowerPoint dibuka!")
        ini.Write("ms", "msgMonitorNotExist", "Monitor tidak wujud.")
        ini.Write("ms", "msgCannotMove", "Tidak dapat alih form ke monitor yang dipilih.")

        ' Kemaskini
        ini.Write("ms", "msgUpdateAvailable", "Kemaskini tersedia: Versi {0}. Muat turun sekarang?")
        ini.Write("ms", "msgUpdateNone", "Aplikasi anda adalah versi terkini.")
        ini.Write("ms", "msgUpdateFail", "Tidak dapat semak kemaskini. Sila semak sambungan internet.")
        ini.Write("ms", "lblUpdateNotes", "Nota kemaskini:")
        ini.Write("ms", "msgUpdateDownloading", "Memuat turun kemaskini...")
        ini.Write("ms", "msgUpdateDownloadDone", "Kemaskini dimuat turun. Pasang sekarang?")
        ini.Write("ms", "msgUpdateDownloadFail", "Gagal memuat turun kemaskini.")
        ini.Write("ms", "msgUpdateHashFail", "Semakan integriti gagal (fail mungkin rosak).")

        ' Dialog / MsgBox dalaman
        ini.Write("ms", "msgConfirmTitle", "Sahkan Penutupan")
        ini.Write("ms", "msgCannotStartPPT", "Tidak dapat memulakan PowerPoint.")
        ini.Write("ms", "msgOpenFailPPT", "Gagal membuka fail PowerPoint.")
        ini.Write("ms", "msgReadNotesError", "Ralat membaca notes atau status slide.")
        ini.Write("ms", "msgPresenterNotFound", "Presenter View tidak dikesan selepas {0} saat.")
        ini.Write("ms", "msgRunAsAdmin", "Aplikasi sedang dijalankan sebagai Administrator. Sila jalankan semula sebagai pengguna biasa untuk membolehkan PowerPoint dikawal.")
        ini.Write("ms", "msgOpenWithoutControl", "PowerPoint tidak dapat dikawal (kemungkinan PowerPoint masih menyala sebagai Administrator atau sedang sibuk). Tutup sepenuhnya PowerPoint dan cuba semula.")
        ini.Write("ms", "msgNeedTwoMonitors", "Aplikasi ini memerlukan (2) dua paparan [MONITOR] dalam [Mod EXTEND]. Sambungkan monitor kedua dan pilih paparan 'EXTEND'. Paparan [PowerPoint Slideshow] akan berada di Monitor Kedua.")
        ini.Write("ms", "msgDuplicateDisplay", "Paparan monitor kini dalam [Mod DUPLICATE] (salinan sama). Sila tukar kepada 'EXTEND' supaya aplikasi kawalan dan paparan [PowerPoint Slideshow] berada di skrin berasingan.")
        ini.Write("ms", "msgLoadingPPT", "Tunggu proses loading!..")

        ' Remote / QR Kawalan Jauh
        ini.Write("ms", "cmdRemote", "QR Kawalan Jauh")
        ini.Write("ms", "lblRemoteEnable", "Aktifkan QR Kawalan Jauh (WebSocket)")
        ini.Write("ms", "lblRemotePort", "Port")
        ini.Write("ms", "lblRemoteToken", "Kod PIN (pilihan)")
        ini.Write("ms", "cmdRemoteStart", "Mula")
        ini.Write("ms", "cmdRemoteStop", "Berhenti")
        ini.Write("ms", "cmdTutup", "Tutup")
        ini.Write("ms", "lblRemoteUrl", "Alamat Sambungan:")
        ini.Write("ms", "lblRemoteStatus", "Status Pelayan:")
        ini.Write("ms", "lblRemoteClients", "Peranti Bersambung:")
        ini.Write("ms", "msgRemoteRunning", "Pelayan berjalan. Imbas QR dengan telefon anda.")
        ini.Write("ms", "msgRemoteStopped", "Pelayan dihentikan.")
        ini.Write("ms", "msgRemotePortError", "Port tidak sah atau sedang digunakan.")
        ini.Write("ms", "msgRemoteNeedNetwork", "Pastikan telefon & komputer dalam rangkaian WiFi yang sama.")
        ini.Write("ms", "lblRemoteTip", "Imbas kod QR menggunakan kamera telefon untuk menyambung.")

        ' ========== English ==========
        ini.Write("en", "cmdOpenPowerPoint", "Open PowerPoint")
        ini.Write("en", "cmdClosePPTX", "Close Presentation")
        ini.Write("en", "cmdClose", "Exit")
        ini.Write("en", "cmdExit", "Exit")
        ini.Write("en", "cmdNext", "Next")
        ini.Write("en", "cmdPrev", "Back")
        ini.Write("en", "cmdPilih", "Apply")
        ini.Write("en", "cmdCheckUpdate", "Check for Updates")
        ini.Write("en", "cmdSetting", "Setting")
        ini.Write("en", "cmdAbout", "About")
        ini.Write("en", "cmdRunNotepad", "Notepad")
        ini.Write("en", "cmdRunApp", "Run App")
        ini.Write("en", "cmdOpenFile", "Open File")
        ini.Write("en", "cmdDisplay", "Change Screen Display")
        ini.Write("en", "cmdSettingOpen", "Open Setting")
        ini.Write("en", "cmdSettingClose", "Close Setting")

        ini.Write("en", "cmdPrevBracket", "Back [{0}]")
        ini.Write("en", "cmdNextBracket", "Next [{0}]")

        ini.Write("en", "titleController", "PowerPoint Slide Controller")
        ini.Write("en", "titleMonitorSwitcher", "Monitor Switcher")
        ini.Write("en", "titleError", "Error")
        ini.Write("en", "titleWarning", "Warning")

        ini.Write("en", "lblMainFunction", "Main Function:")
        ini.Write("en", "lblSelectDisplay", "Select Screen Display:")
        ini.Write("en", "lblHiddenSlide", "Hidden Slide Not Displayed :")
        ini.Write("en", "lblStatusSlide", "Status Slide :")
        ini.Write("en", "lblStatusNote", "Status Note :")
        ini.Write("en", "lblTranslation", "Translation")
        ini.Write("en", "lblStatusEmpty", "No PowerPoint file opened.")
        ini.Write("en", "lblRunProgram", "Run Program:")
        ini.Write("en", "lblStatusInfo", "Status & Notes:")
        ini.Write("en", "lblCurrentSlide", "Current Slide:")
        ini.Write("en", "lblFilePrefix", "File Name:")
        ini.Write("en", "lblSlideOf", "Slide:")
        ini.Write("en", "lblTotalSlides", "Total Slides:")
        ini.Write("en", "lblSlideIndex", "Slide {0}")
        ini.Write("en", "lblStatusPrefix", "[{0}] ")

        ' Setting tab
        ini.Write("en", "chkSound", "Sound ON / MUTE ")
        ini.Write("en", "rbModePpt", "Follow PowerPoint timing (per-slide)")
        ini.Write("en", "rbModeApp", "App auto-advance (uniform)")
        ini.Write("en", "chkLoop", "Loop at end")
        ini.Write("en", "lblAdvanceTime", "Time per slide (sec):")
        ini.Write("en", "lblSound", "Notification Sound:")
        ini.Write("en", "cmdTestSound", "Test")
        ini.Write("en", "lblSettingSlide", "Slide Setting :")

        ' Monitor menu
        ini.Write("en", "bannerTitle", "MONITOR MENU")
        ini.Write("en", "statusHidden", "Status: HIDDEN Slide*")
        ini.Write("en", "statusVisible", "Status: VISIBLE Slide")
        ini.Write("en", "notesLabel", "Notes: ")
        ini.Write("en", "notesNone", "Notes: (none)")
        ini.Write("en", "displayItem", "Screen Display")
        ini.Write("en", "menuDisplayItem", "Screen Display")
        ini.Write("en", "displayButton", "Display")
        ini.Write("en", "msgNoMonitor", "No monitor detected. Please connect a display.")

        ' About
        ini.Write("en", "aboutCaption", "About")
        ini.Write("en", "aboutTitle", "DigiPresenter Pro")
        ini.Write("en", "aboutVersion", "Version")
        ini.Write("en", "aboutUpdated", "Updated")
        ini.Write("en", "aboutDescription", "Touchscreen PowerPoint Controller with Remote Control")
        ini.Write("en", "aboutProgrammer", "Programmer")
        ini.Write("en", "aboutWebsite", "Website")
        ini.Write("en", "aboutEmail", "Email")
        ini.Write("en", "aboutPhone", "Phone")
        ini.Write("en", "cmdWeb", "Website")
        ini.Write("en", "cmdEmail", "Email")

        ' Mesej
        ini.Write("en", "msgNoPresentation", "No PowerPoint presentation is open!")
        ini.Write("en", "msgMonitorNotExist", "Monitor does not exist.")
        ini.Write("en", "msgCannotMove", "Unable to transfer the form to the selected monitor.!")

        ' Update
        ini.Write("en", "msgUpdateAvailable", "Update available: Version {0}. Download now?")
        ini.Write("en", "msgUpdateNone", "Your application is up to date.")
        ini.Write("en", "msgUpdateFail", "Unable to check for updates. Please check your internet connection.")
        ini.Write("en", "lblUpdateNotes", "Update notes:")
        ini.Write("en", "msgUpdateDownloading", "Downloading update...")
        ini.Write("en", "msgUpdateDownloadDone", "Update downloaded. Install now?")
        ini.Write("en", "msgUpdateDownloadFail", "Failed to download the update.")
        ini.Write("en", "msgUpdateHashFail", "Integrity check failed (file may be corrupted).")

        ' Internal dialogs
        ini.Write("en", "msgConfirmTitle", "Confirm Close")
        ini.Write("en", "msgCannotStartPPT", "Unable to start PowerPoint.")
        ini.Write("en", "msgOpenFailPPT", "Failed to open PowerPoint file.")
        ini.Write("en", "msgReadNotesError", "Error reading notes or slide status.")
        ini.Write("en", "msgPresenterNotFound", "Presenter View not detected after {0} seconds.")
        ini.Write("en", "msgRunAsAdmin", "The application is running as Administrator. Please run it again as a normal user so PowerPoint can be controlled.")
        ini.Write("en", "msgOpenWithoutControl", "PowerPoint cannot be controlled (it may still be running as Administrator or is busy). Close PowerPoint completely and try again.")
        ini.Write("en", "msgNeedTwoMonitors", "This application requires (2) two displays [MONITORS] in [EXTEND Mode]. Connect a second monitor and select 'EXTEND'. The PowerPoint Slideshow will appear on the Second Monitor.")
        ini.Write("en", "msgDuplicateDisplay", "The monitors are currently in Duplicate [MIRROR] Mode. Please set it to 'EXTEND' so the controller and PowerPoint Slideshow can be on separate screens.")
        ini.Write("en", "msgLoadingPPT", "Please wait, loading PowerPoint!..")

        ' Remote / QR Remote Control
        ini.Write("en", "cmdRemote", "QR Remote Control")
        ini.Write("en", "lblRemoteEnable", "Enable QR Remote Control (WebSocket)")
        ini.Write("en", "lblRemotePort", "Port")
        ini.Write("en", "lblRemoteToken", "PIN Code (optional)")
        ini.Write("en", "cmdRemoteStart", "Start")
        ini.Write("en", "cmdRemoteStop", "Stop")
        ini.Write("en", "cmdTutup", "Close")
        ini.Write("en", "lblRemoteUrl", "Connection Address:")
        ini.Write("en", "lblRemoteStatus", "Server Status:")
        ini.Write("en", "lblRemoteClients", "Connected Devices:")
        ini.Write("en", "msgRemoteRunning", "Server running. Scan the QR with your phone.")
        ini.Write("en", "msgRemoteStopped", "Server stopped.")
        ini.Write("en", "msgRemotePortError", "Invalid or in-use port.")
        ini.Write("en", "msgRemoteNeedNetwork", "Make sure your phone and computer are on the same Wi-Fi network.")
        ini.Write("en", "lblRemoteTip", "Scan the QR code with your phone camera to connect.")

        ini.Save()
    End Sub

    ' Bina semula config.ini dengan nilai lalai
    Private Sub RebuildConfigFile()
        Dim ini As New IniFile(ConfigFile())
        ini.Write("Settings", "WebLink", "")
        ini.Write("Settings", "FilePath", "")
        ini.Write("Settings", "ExePath", "")
        ini.Write("Remote", "Enable", "0")
        ini.Write("Remote", "Port", "8181")
        ini.Write("Remote", "Token", "")
        ini.Save()
    End Sub

    ' Bina semula monitor_config.ini dengan nilai lalai
    Private Sub RebuildMonitorFile()
        Dim ini As New IniFile(MonitorFile())
        ini.Write("Settings", "EnableSound", "1")
        ini.Write("Settings", "LastMonitor", "0")
        ini.Write("Settings", "AdvanceMode", "ppt")
        ini.Write("Settings", "Loop", "0")
        ini.Write("Settings", "AdvanceTime", "5")
        ini.Write("Settings", "SoundFile", "")

        ini.Save()
    End Sub
End Module
