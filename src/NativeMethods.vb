Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of Windows' winmm.dll: the joystick position and buttons, and sound playback.
''' </summary>
Public Module NativeMethods

    <StructLayout(LayoutKind.Sequential)>
    Public Structure JOYINFO
        Public wXpos As UInteger
        Public wYpos As UInteger
        Public wZpos As UInteger
        Public wButtons As UInteger
    End Structure

    ' Returns 0 on success; 167 (JOYERR_UNPLUGGED) when no joystick is connected.
    Public Declare Function joyGetPos Lib "winmm.dll" (ByVal uJoyID As UInteger, ByRef pji As JOYINFO) As UInteger

    ' fdwSound &H20001 is SND_FILENAME Or SND_ASYNC.
    Public Declare Auto Function PlaySound Lib "winmm.dll" (ByVal pszSound As String, ByVal hmod As IntPtr, ByVal fdwSound As UInteger) As Boolean

End Module
