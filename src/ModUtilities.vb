Imports System.IO
Imports System.Security.Principal

Public Module ModUtilities
    ''' <summary>
    ''' Returns the folder the executable started from, not the current working directory, so the
    ''' log file always sits beside the program.
    ''' </summary>
    Public ReadOnly Property AppPath As String
        Get
            Return Application.StartupPath
        End Get
    End Property

    Public Sub OpenUrl(url As String)
        If String.IsNullOrWhiteSpace(url) Then
            Exit Sub
        End If
        Try
            ' UseShellExecute = True lets the shell choose the handler for the target, such as the
            ' default browser for a URL, instead of trying to run it as an executable.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            ' Errors are written to the log instead of being rethrown, so a bad target never
            ' reaches the caller as an exception.
            LogMessage("OpenUrl Error: " & ex.Message)
        End Try
    End Sub

    Public Sub OpenDocument(path As String)
        If String.IsNullOrWhiteSpace(path) Then
            Exit Sub
        End If
        Try
            Process.Start(New ProcessStartInfo(path) With {.UseShellExecute = True})
        Catch ex As Exception
            LogMessage("OpenDocument Error: " & ex.Message)
        End Try
    End Sub

    Public Sub LogMessage(message As String)
        ' Every logging failure is swallowed, so a locked file or read-only folder cannot break
        ' the Catch blocks that call this.
        Try
            File.AppendAllText(Path.Combine(AppPath, "app_log.txt"), $"{DateTime.Now:yyyy-MM-dd HH:mm:ss} " & message & vbCrLf)
        Catch
        End Try
    End Sub

    Public Function IsElevated() As Boolean
        Try
            ' The Using block disposes the identity handle, and any exception yields False, so an
            ' unknown state counts as not elevated.
            Using identity = WindowsIdentity.GetCurrent()
                Dim principal = New WindowsPrincipal(identity)
                Return principal.IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Semak sama ada PowerPoint sedang berjalan dengan mencari proses POWERPNT.
    ''' </summary>
    Public Function IsPowerPointRunning() As Boolean
        ' GetProcessesByName takes the name without ".exe" and returns True when at least one such
        ' process exists.
        Return Process.GetProcessesByName("POWERPNT").Length > 0
    End Function

End Module
