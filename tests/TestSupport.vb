Imports System.Reflection

''' <summary>
''' Answers the modal dialogs that the program opens while a test runs: a message box gets the next
''' of the given replies (OK when none is left) and its text is kept; a file dialog is given
''' FileToOpen; any other modal form is handed to OnDialog.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public Property FileToOpen As String
    Public Property OnDialog As Action(Of Form)
    Private ReadOnly _replies As Queue(Of DialogResult)
    Private WithEvents _timer As New Timer With {.Interval = 100}

    Public Sub New(ParamArray replies As DialogResult())
        _replies = New Queue(Of DialogResult)(replies)
        _timer.Start()
    End Sub

    Private Sub Answer(sender As Object, e As EventArgs) Handles _timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x.Visible).ToList()
            Dim textField As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If textField IsNot Nothing Then
                Messages.Add(CStr(textField.GetValue(f)))
                f.DialogResult = If(_replies.Count > 0, _replies.Dequeue(), DialogResult.OK)
            ElseIf f.GetType().Name = "DialogForm" Then
                f.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileToOpen
                f.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
            ElseIf OnDialog IsNot Nothing Then
                OnDialog.Invoke(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub
End Class

Public Module TestSupport
    ''' <summary>Lets the forms' timers run until the condition holds; False after the timeout.</summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 5000) As Boolean
        Dim deadline As Date = Date.Now.AddMilliseconds(timeoutMs)
        While Not condition()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return True
    End Function

    Public Sub Pump(ms As Integer)
        WaitFor(Function() False, ms)
    End Sub

    ''' <summary>Rewrites the three settings files with their defaults and selects Malay.</summary>
    Public Sub DefaultSettings()
        File.Delete(ModConfig.LangFile())
        File.Delete(ModConfig.ConfigFile())
        File.Delete(ModConfig.MonitorFile())
        Using New Dialogs()
            ModConfig.EnsureExternalFiles()
        End Using
        ModLanguage.SaveLanguageSetting("ms")
    End Sub

    ''' <summary>The winmm stand-in's joystick file, named by WINMM_JOYSTICK: "x y buttons".</summary>
    Public ReadOnly JoystickFile As String = Path.Combine(ModUtilities.AppPath, "joystick.txt")

    ''' <summary>Sets the joystick's state and lets the 200 ms polls see it.</summary>
    Public Sub Joystick(state As String)
        File.WriteAllText(JoystickFile, state)
        Pump(500)
    End Sub

    ''' <summary>A private field of one of the program's forms.</summary>
    Public Function Field(Of T)(owner As Object, name As String) As T
        ' A WithEvents field is compiled as a property over a field named with a leading underscore.
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim f As FieldInfo = If(owner.GetType().GetField(name, flags), owner.GetType().GetField("_" & name, flags))
        Return CType(f.GetValue(owner), T)
    End Function
End Module
