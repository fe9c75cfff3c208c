Imports System.Windows.Forms

Public Module ModMonitor
    ' ================== KONFIGURASI MONITOR ==================
    ' Penimbal monitor luaran & cara melihat dan kawal setiap monitor (Windows)
    'Nota Penting: Susunan index monitor: Primer [0], Sekunder [1], etc.
    ' =========================================================

    ' Senarai monitor luaran Windows
    Public MonitorList As New List(Of Screen)()

    ' Jumlah monitor yang wujud
    Public MonitorCount As Integer = 0

    ' Rujukan borang kawalan
    Public ControllerForm As Form = Nothing

    ' Enumerate semua monitor fizikal yang tersambung
    Public Sub EnumMonitors()
        MonitorList.Clear()
        MonitorList.AddRange(Screen.AllScreens)
        MonitorCount = MonitorList.Count
    End Sub

    ' Semak sama ada mod DUPLIKASI: 2 monitor pertama bermula pada kedudukan yang sama.
    ' Dalam mod duplikasi, paparan menunjukkan imej sama dan susunan kurang jelas.
    Public Function IsDuplicateDisplayMode() As Boolean
        If MonitorCount < 2 Then Return False
        Dim a As Screen = MonitorList(0)
        Dim b As Screen = MonitorList(1)
        ' Only the top-left corners of the first two screens are compared. With three or more
        ' screens, the others are never checked.
        Return (a.Bounds.Left = b.Bounds.Left AndAlso a.Bounds.Top = b.Bounds.Top)
    End Function

    ' Pindahkan borang kawalan ke monitor tertentu
    Public Sub MoveFormToMonitor(index As Integer)
        If ControllerForm Is Nothing Then Exit Sub
        ' Checked against MonitorCount from the last EnumMonitors call. Before that call the count
        ' is 0, so every index is rejected.
        If index < 0 OrElse index >= MonitorCount Then
            MessageBox.Show(ModLanguage.T("msgMonitorNotExist"), ModLanguage.T("titleError"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' WorkingArea leaves out the taskbar, unlike Bounds.
        Dim screenBounds As Rectangle = MonitorList(index).WorkingArea

        ControllerForm.StartPosition = FormStartPosition.Manual
        ' Restore to Normal first so the new Bounds actually move the window. Maximizing
        ' afterwards then fills the monitor the form now sits on.
        ControllerForm.WindowState = FormWindowState.Normal

        ControllerForm.Bounds = screenBounds
        ControllerForm.WindowState = FormWindowState.Maximized

        ControllerForm.Show()
        ControllerForm.Activate()
    End Sub
End Module
