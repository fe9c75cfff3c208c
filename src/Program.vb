Imports System.Threading

Module Program
    ''' <summary>
    ''' Holding the mutex in a module field keeps it reachable for the whole Application.Run call,
    ''' so it is not collected while the form runs.
    ''' </summary>
    Private _mutex As Mutex

    <STAThread>
    Public Sub Main()
        ' Both visual-style calls must come before any window is created.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' Config files and the language are loaded before the mutex check, because the "already
        ' running" message already depends on LangCode.
        ModConfig.EnsureExternalFiles()
        ModLanguage.LoadLanguageSetting()

        Dim createdNew As Boolean = False
        ' The Global\ prefix makes the name visible across sessions, and createdNew comes back
        ' False when another instance already holds it.
        _mutex = New Mutex(True, "Global\DigiPresenterPro", createdNew)
        If Not createdNew Then
            MessageBox.Show( _
                If(ModLanguage.LangCode = "en", "The application is already running.", "Aplikasi sedang berjalan."), _
                "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The drive check runs before the license check, so a copy on a non-removable drive never
        ' reaches the license step.
        If Not ModProtection.IsRunningFromRemovableDrive() Then
            MessageBox.Show( _
                If(ModLanguage.LangCode = "en", "This application must be run from the authorized USB drive.", "Aplikasi ini mesti dijalankan dari pendrive USB yang dibenarkan."), _
                "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' days starts at 0, is passed to GetLicenseStatus and is then shown as the remaining-open
        ' count in the Trial message.
        Dim days As Integer = 0
        Select Case ModProtection.GetLicenseStatus(days)
            ' Trial only informs the user and falls through to start the main form.
            Case ModProtection.LicenseStatus.Trial
                MessageBox.Show( _
                    If(ModLanguage.LangCode = "en", _
                       "Trial active. Remaining opens: " & days.ToString & ". Internet connection required.", _
                       "Trial aktif. Baki buka: " & days.ToString & ". Sambungan internet diperlukan."), _
                    "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Case ModProtection.LicenseStatus.TrialExpired
                MessageBox.Show( _
                    If(ModLanguage.LangCode = "en", _
                       "Trial has ended. Please register to continue.", _
                       "Trial telah tamat. Sila daftar untuk teruskan."), _
                    "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            ' Offline stops startup just like an expired trial but uses a warning icon.
            Case ModProtection.LicenseStatus.Offline
                MessageBox.Show( _
                    If(ModLanguage.LangCode = "en", _
                       "Internet connection is required to verify the Trial license. Please connect and try again.", _
                       "Sambungan internet diperlukan untuk mengesahkan lesen Trial. Sila sambung dan cuba lagi."), _
                    "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            Case ModProtection.LicenseStatus.Full
                ' Teruskan
            Case Else
                MessageBox.Show( _
                    If(ModLanguage.LangCode = "en", _
                       "Access denied. Unauthorized USB drive.", _
                       "Akses ditolak. Pendrive USB tidak dibenarkan."), _
                    "DigiPresenter Pro", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
        End Select

        ' This blocks until the main form closes; returning from Main earlier skips the form
        ' entirely.
        Application.Run(New FrmMainMenu())
    End Sub
End Module
