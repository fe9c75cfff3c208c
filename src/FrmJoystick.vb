' Test window that polls joystick id 0 through NativeMethods.joyGetPos every 200 ms, shows the raw
' X and Y position, and treats any non-zero axis as a connected controller. On each poll, it
' compares fourteen button slots with their previous state and reacts only to a new press. A new
' press is logged with the time, slots 1 and 2 show a message box, and slots 3 to 5 toggle a
' checkbox. lastButtonState and lastConnected carry state between ticks, so only changes update
' the status label and the log. The test button ticks all three checkboxes and logs a line of its
' own.
Imports System.Windows.Forms

Public Class FrmJoystick
    Inherits Form

    ' Test form for N64-to-USB adapters (Monster N64, and similar). Polls joyGetPos
    ' every 200ms and lights up indicator checkboxes when buttons are pressed.

    Private WithEvents timerPoll As Timer
    Private WithEvents btnTestAll As CandyButton
    Private lstLog As ListBox
    Private chkButton3 As CheckBox
    Private chkButton4 As CheckBox
    Private chkButton5 As CheckBox
    Private lblXY As Label
    Private lblStatus As Label

    ''' <summary>
    ''' The array has one flag per slot: an upper bound of 13 gives 14 elements, indexed 0 to 13 to
    ''' match buttonMasks.
    ''' </summary>
    Private lastButtonState(13) As Boolean
    ''' <summary>
    ''' The flag starts False, which matches the not-connected status text set in BuildUi, so a
    ''' first poll that finds no controller changes nothing.
    ''' </summary>
    Private lastConnected As Boolean

    Public Sub New()
        BuildUi()
    End Sub

    ' ---- UI ----------------------------------------------------------------

    Private Sub BuildUi()
        Text = "Penguji Kawalan Nintendo64 [Monster N64 ke USB]"
        ClientSize = New Size(480, 360)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen

        ' Test All button
        btnTestAll = ModTheme.AccentButton("Uji Semua Butang")
        btnTestAll.Left = 240 : btnTestAll.Top = 12 : btnTestAll.Width = 180 : btnTestAll.Height = 36

        ' Check indicators (read-only-ish, toggled programmatically)
        chkButton3 = New CheckBox With {.Text = "Butang 3", .Left = 12, .Top = 12, .Width = 180}
        chkButton4 = New CheckBox With {.Text = "Butang 4", .Left = 12, .Top = 40, .Width = 180}
        chkButton5 = New CheckBox With {.Text = "Butang 5", .Left = 12, .Top = 68, .Width = 180}

        ' Button press log
        lstLog = New ListBox With {
            .Left = 12, .Top = 120, .Width = 440, .Height = 130
        }

        ' Live axis readout
        lblXY = New Label With {.Text = "X: 0   Y: 0", .Left = 12, .Top = 260, .Width = 440, .Height = 22}

        ' Status
        lblStatus = New Label With {
            .Text = "Status Kawalan: Tidak Disambung",
            .Left = 12, .Top = 290, .Width = 440, .Height = 30,
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = Color.Black, .ForeColor = Color.Red
        }

        ' Polling timer
        timerPoll = New Timer With {.Interval = 200}

        Controls.Add(btnTestAll)
        Controls.Add(chkButton3) : Controls.Add(chkButton4) : Controls.Add(chkButton5)
        Controls.Add(lstLog)
        Controls.Add(lblXY)
        Controls.Add(lblStatus)

        ' The timer is started in the constructor, so polling can begin before the form is shown.
        timerPoll.Start()
    End Sub

    ' ---- Polling -----------------------------------------------------------

    Private Sub timerPoll_Tick(sender As Object, e As EventArgs) Handles timerPoll.Tick
        Dim info As New NativeMethods.JOYINFO()
        ' joyGetPos returns 0 (JOYERR_NOERROR) on success.
        Dim ret As UInteger = NativeMethods.joyGetPos(0UI, info)

        ' Any error code skips the whole tick, so the previous readout, status and button states
        ' stay as they were.
        If ret <> 0 Then Return

        ' Raw axis readout
        lblXY.Text = "X: " & info.wXpos & "   Y: " & info.wYpos

        ' Connected heuristic: any non-zero axis value
        Dim nowConnected As Boolean = (info.wXpos <> 0 OrElse info.wYpos <> 0)
        ' The status label is rewritten only when the connected state changes.
        If nowConnected <> lastConnected Then
            If nowConnected Then
                lblStatus.Text = "Status Kawalan: Disambung" : lblStatus.ForeColor = Color.Green
            Else
                lblStatus.Text = "Status Kawalan: Tidak Disambung" : lblStatus.ForeColor = Color.Red
            End If
            lastConnected = nowConnected
        End If

        ' While the controller counts as disconnected, button states are neither read nor updated.
        If Not nowConnected Then Return

        ' Slot i counts as down when any bit of buttonMasks(i) is set in wButtons, so a mask with
        ' several bits counts as down if any one of them is set.
        Dim buttonMasks As UInteger() = {1UI, 2UI, 4UI, 8UI, 272UI, 544UI, 1024UI, 2048UI, 4096UI, 8192UI, 16384UI, 32768UI, 64UI, 128UI}

        For i As Integer = 0 To 13
            Dim mask As UInteger = buttonMasks(i)
            Dim isDown As Boolean = ((info.wButtons And mask) <> 0)

            ' Only a transition from up to down counts, so holding a button gives one log line,
            ' and releasing and pressing it again gives another.
            If isDown AndAlso Not lastButtonState(i) Then
                ' Slot numbers shown to the user are 1-based, so index 0 is button 1.
                Dim btnNum As Integer = i + 1
                ' Stored before the boxes below, whose modal loop keeps this timer ticking.
                lastButtonState(i) = True
                lstLog.Items.Add("Butang " & btnNum & " ditekan pada " & DateTime.Now.ToLongTimeString())

                ' Light indicator checkboxes per known button slot
                Select Case btnNum
                    Case 1 : MessageBox.Show("Button 1", "Joystick", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Case 2 : MessageBox.Show("Button 2", "Joystick", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Slots 3 to 5 toggle their checkbox, so a second press unticks it.
                    Case 3 : chkButton3.Checked = Not chkButton3.Checked
                    Case 4 : chkButton4.Checked = Not chkButton4.Checked
                    Case 5 : chkButton5.Checked = Not chkButton5.Checked
                End Select
            End If

            ' The current state is stored for every slot on each tick, releases included, so the
            ' next press is seen as new.
            lastButtonState(i) = isDown
        Next
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Polling stops when the form closes, so no tick runs against a closed form.
        timerPoll.Stop()
        MyBase.OnFormClosed(e)
    End Sub

    ' ---- Test All ----------------------------------------------------------

    Private Sub btnTestAll_Click(sender As Object, e As EventArgs) Handles btnTestAll.Click
        ' One-shot indicator light-up for all three checkboxes
        chkButton3.Checked = True
        ' These checkboxes are set rather than toggled, so a later controller press on slot 3, 4
        ' or 5 unticks its checkbox.
        chkButton4.Checked = True
        chkButton5.Checked = True
        lstLog.Items.Add("Mod Uji Semua Butang diaktifkan pada " & DateTime.Now.ToLongTimeString())
    End Sub

End Class
