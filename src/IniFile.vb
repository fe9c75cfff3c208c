' A minimal INI store that keeps every section and its key/value pairs in memory, with section and
' key lookups ignoring case. The constructor loads the file at once, Read and Write touch only
' memory, and nothing reaches disk until Save is called. Save rewrites the whole file from memory,
' so comments and original layout are not kept.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.IO
Imports System.Text

''' <summary>
''' Implementasi file INI sederhana menggunakan kamus bersarang.
''' </summary>
Public Class IniFile

	Private _path As String
	''' <summary>
	''' Section names map to key/value tables, and both levels ignore case, so "[Main]" and "[main]"
	''' are one section.
	''' </summary>
	Private _sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

	Public Sub New(filePath As String)
		_path = filePath
		Load()
	End Sub

	Public ReadOnly Property [FilePath] As String
		Get
			Return _path
		End Get
	End Property

	Public Function Read(section As String, key As String, defaultValue As String) As String
		Dim sec As Dictionary(Of String, String) = Nothing
		If _sections.TryGetValue(section, sec) Then
			Dim value As String = Nothing
			If sec.TryGetValue(key, value) Then
				Return value
			End If
		End If
		Return defaultValue
	End Function

	Public Sub Write(section As String, key As String, value As String)
		Dim sec As Dictionary(Of String, String) = Nothing
		If Not _sections.TryGetValue(section, sec) Then
			sec = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
			_sections(section) = sec
		End If
		sec(key) = value
	End Sub

	Public Sub Save()
		Dim sb As New StringBuilder()
		For Each sec In _sections
			sb.AppendLine("[" & sec.Key & "]")
			For Each kvp In sec.Value
				sb.AppendLine(kvp.Key & "=" & kvp.Value)
			Next
			sb.AppendLine()
		Next
		' The file is written as UTF-8 without a byte order mark.
		File.WriteAllText(_path, sb.ToString(), New UTF8Encoding(False))
	End Sub

	Public Sub Load()
		' The dictionary is cleared first, so Load also discards any unsaved Write calls.
		_sections.Clear()
		If Not File.Exists(_path) Then
			Return
		End If
		Dim currentSection As String = ""
		For Each line In File.ReadAllLines(_path)
			Dim t = line.Trim()
			If t.Length = 0 OrElse t.StartsWith(";") OrElse t.StartsWith("#") Then
				Continue For
			End If
			If t.StartsWith("[") AndAlso t.EndsWith("]") Then
				' A repeated header such as "[A]" appearing twice merges into the same section
				' instead of replacing it.
				currentSection = t.Substring(1, t.Length - 2).Trim()
				If Not _sections.ContainsKey(currentSection) Then
					_sections(currentSection) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
				End If
			Else
				Dim idx = t.IndexOf("="c)
				' A line whose "=" is its first character is skipped. Pairs that come before any
				' section header are also skipped.
				If idx > 0 AndAlso currentSection.Length > 0 Then
					Dim key = t.Substring(0, idx).Trim()
					' The value is not trimmed at its start, so "name = Bob" gives key "name" and
					' value " Bob". A repeated key keeps the last value.
					Dim value = t.Substring(idx + 1)
					_sections(currentSection)(key) = value
				End If
			End If
		Next
	End Sub
End Class
