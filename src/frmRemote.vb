' A dialog built entirely in code to configure and start or stop a remote server through
' ModRemoteServer. OnLoad reads the stored settings into the controls and then clears
' _initializing. After that, every edit to the checkbox, port or token saves the settings at once,
' and port and token edits also rebuild the QR image and URL. The toggle button starts or stops
' the server. A one-second timer keeps the status text, button caption and client count in step
' with ModRemoteServer until the form closes.
Option Explicit On
Option Strict Off

Imports System.Windows.Forms

Public Class FrmRemote

	''' <summary>
	''' Stays True while OnLoad fills in the controls, so the change handlers do not save
	''' half-loaded values back through SaveSettings.
	''' </summary>
	Private _initializing As Boolean = True

	Public Sub New()
		MyBase.New()
		BuildUi()
	End Sub

	Private Sub BuildUi()
		Me.Text = ModLanguage.T( "cmdRemote")
		Me.ClientSize = New Size(420, 660)
		Me.FormBorderStyle = FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = FormStartPosition.CenterScreen
		Me.BackColor = ModTheme.BackColor

		lblEnable = New Label With {
			.Text = ModLanguage.T( "lblRemoteEnable"), .Left = 20, .Top = 16, .Width = 380, .Height = 20,
			.ForeColor = ModTheme.TextColor, .Font = New Font("Segoe UI", 10, FontStyle.Bold)
		}
		chkEnable = New CheckBox With {.Left = 20, .Top = 40, .Width = 380, .Height = 24, .ForeColor = ModTheme.TextColor}
		lblPort = New Label With {.Text = ModLanguage.T( "lblRemotePort"), .Left = 20, .Top = 72, .Width = 200, .Height = 20, .ForeColor = ModTheme.TextColor}
		' The range is 1024 to 65535, and OnLoad clamps stored ports into it.
		numPort = New NumericUpDown With {
			.Left = 20, .Top = 96, .Width = 140,
			.Minimum = 1024, .Maximum = 65535, .Font = New Font("Segoe UI", 10)
		}
		lblToken = New Label With {.Text = ModLanguage.T( "lblRemoteToken"), .Left = 20, .Top = 132, .Width = 380, .Height = 20, .ForeColor = ModTheme.TextColor}
		txtToken = New TextBox With {.Left = 20, .Top = 156, .Width = 380, .Height = 28}
		btnToggle = ModTheme.AccentButton(ModLanguage.T( "cmdRemoteStart"))
		btnToggle.Left = 20 : btnToggle.Top = 196 : btnToggle.Width = 380 : btnToggle.Height = 44

		picQr = New PictureBox With {
			.Left = 90, .Top = 252, .Width = 240, .Height = 240,
			.BackColor = Color.White, .SizeMode = PictureBoxSizeMode.Zoom, .BorderStyle = BorderStyle.FixedSingle
		}

		lblUrl = New Label With {
			.Left = 20, .Top = 500, .Width = 380, .Height = 20,
			.ForeColor = ModTheme.MutedColor, .TextAlign = ContentAlignment.MiddleCenter,
			.Font = New Font("Segoe UI", 9)
		}
		lblStatus = New Label With {
			.Left = 20, .Top = 524, .Width = 380, .Height = 20,
			.ForeColor = ModTheme.SuccessColor, .TextAlign = ContentAlignment.MiddleCenter,
			.Font = New Font("Segoe UI", 10, FontStyle.Bold)
		}
		lblInfo = New Label With {
			.Left = 20, .Top = 552, .Width = 380, .Height = 48,
			.ForeColor = ModTheme.MutedColor, .Font = New Font("Segoe UI", 8.5F)
		}

		btnClose = ModTheme.NeutralButton(ModLanguage.T( "cmdTutup"))
		btnClose.Left = 20 : btnClose.Top = 600 : btnClose.Width = 380 : btnClose.Height = 44

		' Each tick calls RefreshStatus, so the display follows IsRunning and ClientCount within
		' about a second.
		timerRefresh = New Timer With {.Interval = 1000}

		Me.Controls.Add(lblEnable)
		Me.Controls.Add(chkEnable)
		Me.Controls.Add(lblPort)
		Me.Controls.Add(numPort)
		Me.Controls.Add(lblToken)
		Me.Controls.Add(txtToken)
		Me.Controls.Add(btnToggle)
		Me.Controls.Add(picQr)
		Me.Controls.Add(lblUrl)
		Me.Controls.Add(lblStatus)
		Me.Controls.Add(lblInfo)
		Me.Controls.Add(btnClose)

		AddHandler chkEnable.CheckedChanged, AddressOf ChkEnable_CheckedChanged
		AddHandler numPort.ValueChanged, AddressOf NumPort_ValueChanged
		AddHandler txtToken.TextChanged, AddressOf TxtToken_TextChanged
		AddHandler btnToggle.Click, AddressOf BtnToggle_Click
		AddHandler btnClose.Click, AddressOf BtnClose_Click
	End Sub

	Protected Overrides Sub OnLoad(e As EventArgs)
		MyBase.OnLoad(e)
		Dim enable As Boolean = False
		' Starting values are handed to LoadSettings before the controls read them back.
		Dim port As Integer = 8181
		Dim token As String = ""
		ModRemoteServer.LoadSettings(enable, port, token)
		chkEnable.Checked = enable
		' Setting Value outside Minimum or Maximum would throw, so the stored port is clamped
		' first. For example, 80 becomes 1024 and 70000 becomes 65535.
		Dim pv As Decimal = port
		If pv < numPort.Minimum Then pv = numPort.Minimum
		If pv > numPort.Maximum Then pv = numPort.Maximum
		numPort.Value = pv
		txtToken.Text = If(token Is Nothing, "", token)
		' This is cleared only after all three controls are set, so the assignments above did not
		' trigger any saves.
		_initializing = False
		RefreshQr()
		RefreshStatus()
		timerRefresh.Start()
	End Sub

	Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
		' The timer stops before the controls go away, and the last QR bitmap is disposed here.
		timerRefresh.Stop()
		If picQr.Image IsNot Nothing Then
			picQr.Image.Dispose()
			picQr.Image = Nothing
		End If
		MyBase.OnFormClosed(e)
	End Sub

	Private Sub RefreshQr()
		Dim port As Integer = CInt(numPort.Value)
		Dim token As String = txtToken.Text.Trim()
		Dim img As Image = ModRemoteServer.GenerateQr(port, token)
		' If GenerateQr returns Nothing, the previous image stays in place. An old image is
		' disposed only when a new one replaces it, but the URL text is always updated.
		If img IsNot Nothing Then
			If picQr.Image IsNot Nothing Then picQr.Image.Dispose()
			picQr.Image = img
		End If
		lblUrl.Text = ModLanguage.T( "lblRemoteUrl") & " " & ModRemoteServer.BuildUrl(port, token)
	End Sub

	Private Sub RefreshStatus()
		If ModRemoteServer.IsRunning Then
			lblStatus.Text = ModLanguage.T( "msgRemoteRunning")
			lblStatus.ForeColor = ModTheme.SuccessColor
			btnToggle.Text = ModLanguage.T( "cmdRemoteStop")
		Else
			lblStatus.Text = ModLanguage.T( "msgRemoteStopped")
			lblStatus.ForeColor = ModTheme.MutedColor
			btnToggle.Text = ModLanguage.T( "cmdRemoteStart")
		End If
		lblInfo.Text = ModLanguage.T( "lblRemoteTip") & "  " & ModLanguage.T( "msgRemoteNeedNetwork")
		If ModRemoteServer.IsRunning Then
			lblInfo.Text &= "  (" & ModLanguage.T( "lblRemoteClients") & " " & ModRemoteServer.ClientCount.ToString() & ")"
		End If
	End Sub

	Private Sub BtnToggle_Click(sender As Object, e As EventArgs)
		' Stopping saves the current settings afterward. Starting treats a non-empty return string
		' as an error message, then shows it and returns without saving or rebuilding the QR.
		If ModRemoteServer.IsRunning Then
			ModRemoteServer.StopServer()
			SaveFromUi()
		Else
			Dim port As Integer = CInt(numPort.Value)
			Dim token As String = txtToken.Text.Trim()
			Dim err As String = ModRemoteServer.Start(port, token)
			If err.Length > 0 Then
				MessageBox.Show(ModLanguage.T( "msgRemotePortError") & vbCrLf & err, ModLanguage.T( "titleError"), MessageBoxButtons.OK, MessageBoxIcon.Error)
				RefreshStatus()
				Return
			End If
			SaveFromUi()
		End If
		RefreshQr()
		RefreshStatus()
	End Sub

	Private Sub BtnClose_Click(sender As Object, e As EventArgs)
		Me.Close()
	End Sub

	Private Sub SaveFromUi()
		ModRemoteServer.SaveSettings(chkEnable.Checked, CInt(numPort.Value), txtToken.Text.Trim())
	End Sub

	Private Sub ChkEnable_CheckedChanged(sender As Object, e As EventArgs)
		' The checkbox only saves its state. It does not start or stop the server or touch the QR.
		If Not _initializing Then SaveFromUi()
	End Sub

	Private Sub NumPort_ValueChanged(sender As Object, e As EventArgs)
		' In a single-line If, both statements after Then belong to the condition, so neither runs
		' while initializing.
		If Not _initializing Then SaveFromUi() : RefreshQr()
	End Sub

	Private Sub TxtToken_TextChanged(sender As Object, e As EventArgs)
		If Not _initializing Then SaveFromUi() : RefreshQr()
	End Sub

	Private Sub TimerRefresh_Tick(sender As Object, e As EventArgs) Handles timerRefresh.Tick
		RefreshStatus()
	End Sub
End Class
