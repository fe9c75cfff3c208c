' Holds the dark colour palette and fonts the rest of the UI draws with, builds CandyButton
' instances coloured from it, and loads icon images from the application's Icon folder.
Imports System.IO

Public Module ModTheme

    ' Global theme palette (dark).
    Public ReadOnly BackColor As Color = Color.FromArgb(35, 35, 35)
    Public ReadOnly PanelColor As Color = Color.FromArgb(45, 45, 45)
    Public ReadOnly PanelDarkColor As Color = Color.FromArgb(25, 25, 25)
    Public ReadOnly AccentColor As Color = Color.FromArgb(0, 120, 212)
    Public ReadOnly AccentHover As Color = Color.FromArgb(30, 150, 235)
    Public ReadOnly AccentDown As Color = Color.FromArgb(0, 90, 170)
    Public ReadOnly NeutralColor As Color = Color.FromArgb(70, 70, 70)
    Public ReadOnly NeutralHover As Color = Color.FromArgb(95, 95, 95)
    Public ReadOnly NeutralDown As Color = Color.FromArgb(55, 55, 55)
    Public ReadOnly TextColor As Color = Color.FromArgb(235, 235, 235)
    Public ReadOnly MutedColor As Color = Color.FromArgb(150, 150, 150)
    Public ReadOnly SuccessColor As Color = Color.FromArgb(80, 200, 130)
    Public ReadOnly DangerColor As Color = Color.FromArgb(220, 90, 90)
    ''' <summary>
    ''' Each font is created once and shared by every caller, so disposing one would break the
    ''' controls still using it.
    ''' </summary>
    Public ReadOnly FontTitle As New Font("Segoe UI", 14, FontStyle.Bold)
    Public ReadOnly FontHeading As New Font("Segoe UI", 11, FontStyle.Bold)
    Public ReadOnly FontNormal As New Font("Segoe UI", 10)
    Public ReadOnly FontBold As New Font("Segoe UI", 10, FontStyle.Bold)

    ''' <summary>
    ''' Sets up, hover and pressed colours from one family: hover lighter (30,150,235) and pressed
    ''' darker (0,90,170) than the base accent; NeutralButton does the same with greys.
    ''' </summary>
    Public Function AccentButton(ByVal caption As String) As CandyButton
        Dim b As New CandyButton()
        b.Text = caption
        b.ColorUp = AccentColor
        b.ColorHover = AccentHover
        b.ColorDown = AccentDown
        Return b
    End Function

    Public Function NeutralButton(ByVal caption As String) As CandyButton
        Dim b As New CandyButton()
        b.Text = caption
        b.ColorUp = NeutralColor
        b.ColorHover = NeutralHover
        b.ColorDown = NeutralDown
        Return b
    End Function

    Public Function LoadIcon(ByVal name As String) As Image
        Try
            Dim iconPath As String = Path.Combine(ModUtilities.AppPath, "Icon\" & name)
            ' Image.FromFile keeps the file open while the image lives; a missing or unreadable
            ' file gives Nothing.
            If File.Exists(iconPath) Then Return Image.FromFile(iconPath)
        Catch
        End Try
        Return Nothing
    End Function

End Module
