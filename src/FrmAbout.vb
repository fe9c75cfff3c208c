' Builds a fixed-size about dialog in code. On load, it fills the captions and a contact block
' through ModLanguage.T lookups, then reveals the contact block one character per timer tick. The
' constructor only creates and places the controls and wires the handlers. OnLoad must run before
' any text appears, because it builds animText, resets the counter and starts the timer. The two
' accent buttons pass the stored website or mail address to ModUtilities.OpenUrl, and the close
' button stops the animation before closing the form.
Imports System.Windows.Forms
Imports System.Drawing

Public Class FrmAbout
    Inherits Form

    ' Displays program info with character-by-character typewriter animation.

    ' Contact constants — not language-dependent
    Private Const INFO_WEBSITE As String = "https://www.presenter-vendor.example/"
    Private Const INFO_EMAIL As String = "support@presenter-vendor.example"
    Private Const INFO_PHONE As String = "+000-0000000"
    Private Const INFO_NAME As String = "Sample Developer"

    Private headerPanel As Panel
    Private picIcon As PictureBox
    Private picWeb As PictureBox
    Private picEmail As PictureBox
    Private fraInfo As Panel
    Private lblTitle As Label
    Private lblInfo As Label
    Private lblVersion As Label
    Private btnWeb As CandyButton
    Private btnEmail As CandyButton
    Private btnOK As CandyButton
    ''' <summary>
    ''' timerAnim drives the typewriter effect; its Tick handler is wired at the end of BuildUi.
    ''' </summary>
    Private timerAnim As Timer

    ''' <summary>
    ''' animText holds the full block to reveal. charIndex is the index of the next character to
    ''' append, which is also the number of characters already shown.
    ''' </summary>
    Private animText As String = ""
    Private charIndex As Integer = 0

    Public Sub New()
        BuildUi()
    End Sub

    Private Sub BuildUi()
        Me.Text = "About"
        ' The dialog has a fixed size and no title-bar buttons, so the OK button is its on-screen
        ' way to close, and that handler also stops the timer.
        Me.ClientSize = New Size(440, 291)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.ShowInTaskbar = False
        Me.BackColor = Color.FromArgb(240, 240, 240)

        ' The header panel and the title label are both 60 pixels high. The label fills the panel
        ' with a transparent back colour, so the panel colour shows behind the title.
        headerPanel = New Panel With {
            .Left = 0, .Top = 0, .Width = 440, .Height = 60,
            .BackColor = Color.FromArgb(192, 0, 0)
        }
        lblTitle = New Label With {
            .Text = "DigiPresenter Pro",
            .Left = 0, .Top = 0, .Width = 440, .Height = 60,
            .Font = New Font("Arial", 15, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleCenter
        }
        headerPanel.Controls.Add(lblTitle)

        picIcon = New PictureBox With {
            .Left = 24, .Top = 72, .Width = 104, .Height = 104,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240)
        }
        ' Images come from ModTheme.LoadIcon by file name, and Zoom mode scales each one to fit
        ' its box while keeping its aspect ratio.
        picIcon.Image = ModTheme.LoadIcon("about.png")

        picWeb = New PictureBox With {
            .Left = 24, .Top = 184, .Width = 50, .Height = 50,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240)
        }
        picWeb.Image = ModTheme.LoadIcon("about-icon1.png")

        picEmail = New PictureBox With {
            .Left = 80, .Top = 184, .Width = 50, .Height = 50,
            .SizeMode = PictureBoxSizeMode.Zoom,
            .BackColor = Color.FromArgb(240, 240, 240)
        }
        picEmail.Image = ModTheme.LoadIcon("about-icon2.png")

        fraInfo = New Panel With {
            .Left = 140, .Top = 80, .Width = 288, .Height = 104,
            .BackColor = Color.White,
            .BorderStyle = BorderStyle.FixedSingle
        }
        ' lblInfo starts empty, and TimerAnim_Tick appends to it.
        lblInfo = New Label With {
            .Text = "",
            .Left = 8, .Top = 8, .Width = 272, .Height = 88,
            .Font = New Font("Arial", 9.5F),
            .ForeColor = Color.FromArgb(64, 64, 64),
            .BackColor = Color.White,
            .TextAlign = ContentAlignment.TopLeft
        }
        fraInfo.Controls.Add(lblInfo)

        ' lblVersion is filled in OnLoad.
        lblVersion = New Label With {
            .Text = "",
            .Left = 144, .Top = 192, .Width = 276, .Height = 20,
            .Font = New Font("Arial", 9, FontStyle.Bold),
            .ForeColor = Color.FromArgb(80, 96, 112),
            .BackColor = Color.FromArgb(240, 240, 240),
            .TextAlign = ContentAlignment.MiddleLeft
        }

        ' The captions passed here are overwritten by ApplyLanguage on load; only the position and
        ' size set on these lines persist.
        btnWeb = ModTheme.AccentButton("Website")
        btnWeb.Left = 24 : btnWeb.Top = 248 : btnWeb.Width = 120 : btnWeb.Height = 30

        btnEmail = ModTheme.AccentButton("Email")
        btnEmail.Left = 160 : btnEmail.Top = 248 : btnEmail.Width = 120 : btnEmail.Height = 30

        btnOK = ModTheme.NeutralButton("OK")
        btnOK.Left = 296 : btnOK.Top = 248 : btnOK.Width = 120 : btnOK.Height = 30

        ' At 35 ms per character, the block takes about its length times 35 ms to appear; for
        ' example, 120 characters take about 4.2 seconds.
        timerAnim = New Timer With {.Interval = 35}

        Me.Controls.Add(headerPanel)
        Me.Controls.Add(picIcon)
        Me.Controls.Add(picWeb)
        Me.Controls.Add(picEmail)
        Me.Controls.Add(fraInfo)
        Me.Controls.Add(lblVersion)
        Me.Controls.Add(btnWeb)
        Me.Controls.Add(btnEmail)
        Me.Controls.Add(btnOK)

        AddHandler btnWeb.Click, AddressOf BtnWeb_Click
        AddHandler btnEmail.Click, AddressOf BtnEmail_Click
        AddHandler btnOK.Click, AddressOf BtnOK_Click
        AddHandler timerAnim.Tick, AddressOf TimerAnim_Tick
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' The base call comes first, so Load event subscribers run before the texts below are set.
        MyBase.OnLoad(e)
        ' The version line joins two translated labels, the result of ModUpdate.CurrentVersion and
        ' the current calendar year, separated by a pipe.
        lblVersion.Text = ModLanguage.T("aboutVersion") & ": " & ModUpdate.CurrentVersion() & "  |  " & ModLanguage.T("aboutUpdated") & ": " & DateTime.Now.Year
        ' Typewriter text built from language string with live contact substitutions
        animText = ModLanguage.T("aboutProgrammer") & ": " & INFO_NAME & vbCrLf &
                   ModLanguage.T("aboutWebsite") & ": " & INFO_WEBSITE & vbCrLf &
                   ModLanguage.T("aboutEmail") & ": " & INFO_EMAIL & vbCrLf &
                   ModLanguage.T("aboutPhone") & ": " & INFO_PHONE
        ' The counter and the label are reset together, so the typewriter effect starts from the
        ' first character.
        charIndex = 0
        lblInfo.Text = ""

        ' The captions are translated before the timer starts, so they are already in place at the
        ' first tick.
        ApplyLanguage()
        timerAnim.Start()
    End Sub

    Private Sub ApplyLanguage()
        Me.Text = ModLanguage.T("aboutCaption")
        lblTitle.Text = ModLanguage.T("aboutTitle")
        btnWeb.Text = ModLanguage.T("cmdWeb")
        btnEmail.Text = ModLanguage.T("cmdEmail")
        btnOK.Text = ModLanguage.T("cmdClose")
    End Sub

    Private Sub TimerAnim_Tick(sender As Object, e As EventArgs)
        ' Each tick appends one character, so the CR and LF of each line break take two ticks.
        ' Once charIndex reaches the length, the timer stops itself; an empty animText stops it on
        ' the first tick.
        If charIndex < animText.Length Then
            lblInfo.Text &= animText.Substring(charIndex, 1)
            charIndex += 1
        Else
            timerAnim.Stop()
        End If
    End Sub

    Private Sub BtnWeb_Click(sender As Object, e As EventArgs)
        ModUtilities.OpenUrl(INFO_WEBSITE)
    End Sub

    Private Sub BtnEmail_Click(sender As Object, e As EventArgs)
        ' The mailto: scheme marks this as a mail address.
        ModUtilities.OpenUrl("mailto:" & INFO_EMAIL)
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As EventArgs)
        ' The timer is stopped before Close, so no further tick appends to the label while the
        ' form shuts down.
        timerAnim.Stop()
        Me.Close()
    End Sub

End Class
