Imports System.IO

Public Module ModLanguage
    ' ================== KONFIGURASI FAIL BAHASA ==================
    ' Bahasa disimpan dalam satu fail luaran: language.ini (sibling exe).
    ' Seksyen per kod bahasa ([ms], [en]); kunci sama (acuan end-user).
    ' Struktur:
    '   [Settings]
    '   lang=ms
    '   [ms]
    '   cmdOpenPowerPoint=Buka PowerPoint
    ' Sokong kunci {0} untuk pemformatan (TFormat).
    ' =============================================================

    ' Kod bahasa semasa
    Public LangCode As String = "ms"

    Private _ini As IniFile = Nothing

    Private Function LangFilePath() As String
        Return Path.Combine(ModUtilities.AppPath, "language.ini")
    End Function

    Private Function GetIni() As IniFile
        ' Created on first use; every later read and write goes through this same instance.
        If _ini Is Nothing Then _ini = New IniFile(LangFilePath())
        Return _ini
    End Function

    Private Function LangCodeOr(fallback As String) As String
        If LangCode = "ms" OrElse LangCode = "en" Then
            Return LangCode
        End If
        Return fallback
    End Function

    ' Fungsi untuk mendapatkan teks berdasarkan kunci
    Public Function T(key As String) As String
        ' An unrecognised LangCode reads from [ms]. A missing or empty entry returns the key
        ' itself, so the screen shows the key name instead of a blank.
        Dim value As String = GetIni().Read(LangCodeOr("ms"), key, "")
        If String.IsNullOrEmpty(value) Then
            Return key
        End If
        Return value
    End Function

    ' Fungsi untuk mendapatkan teks dengan pemformatan
    Public Function TFormat(key As String, ParamArray args() As Object) As String
        Dim value As String = T(key)

        ' Gantikan pembolehubah {0}, {1}, ... dengan nilai sebenar
        For i As Integer = 0 To args.Length - 1
            ' Plain text replacement, not String.Format. Placeholders with no matching argument
            ' stay as "{n}", and Nothing arguments become "".
            value = value.Replace("{" & i & "}", If(args(i) Is Nothing, "", args(i).ToString()))
        Next

        Return value
    End Function

    ' Menyimpan tetapan bahasa
    Public Sub SaveLanguageSetting(code As String)
        LangCode = code

        ' Write or save failures are ignored. LangCode has already changed, so the session still
        ' switches language even if nothing was saved.
        Try
            GetIni().Write("Settings", "lang", code)
            GetIni().Save()
        Catch
        End Try
    End Sub

    ' Membaca tetapan bahasa
    Public Function LoadLanguageSetting() As String
        Dim saved As String = GetIni().Read("Settings", "lang", "ms")

        ' Any other stored value, including empty, falls back to "ms".
        If saved = "en" OrElse saved = "ms" Then
            LangCode = saved
            Return saved
        Else
            LangCode = "ms"
            Return "ms"
        End If
    End Function
End Module
