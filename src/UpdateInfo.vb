''' <summary>
''' Holds one update's Version, NotesMS, NotesEN, DownloadURL and Sha256 text, each starting empty.
''' </summary>
Public Class UpdateInfo
    Public Version As String = ""
    Public NotesMS As String = ""
    Public NotesEN As String = ""
    Public DownloadURL As String = ""
    Public Sha256 As String = ""
End Class
