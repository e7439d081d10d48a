Imports System.IO

''' <summary>
''' A plain INI file: [section] lines followed by key=value lines. Names match without regard to case.
''' </summary>
Public Class cINIFile

    Private ReadOnly mFilename As String

    Public Sub New(filename As String)
        mFilename = filename
    End Sub

    Private Function ReadLines() As List(Of String)
        If Not File.Exists(mFilename) Then Return New List(Of String)
        Return File.ReadAllLines(mFilename).ToList
    End Function

    ''' <summary>
    ''' The index of the section's header line, or -1; last is the index of its last line.
    ''' </summary>
    Private Function FindSection(lines As List(Of String), section As String, ByRef last As Integer) As Integer
        Dim start = lines.FindIndex(Function(l) String.Equals(l.Trim, "[" & section & "]", StringComparison.OrdinalIgnoreCase))
        If start < 0 Then Return -1
        last = start
        For i = start + 1 To lines.Count - 1
            If lines(i).Trim.StartsWith("[") Then Exit For
            If lines(i).Trim <> "" Then last = i
        Next
        Return start
    End Function

    ''' <summary>
    ''' The section's key=value lines in file order; a missing or empty section gives one empty line.
    ''' </summary>
    Public Function ReadSectionAsStringArray(section As String) As String()
        Dim lines = ReadLines()
        Dim last As Integer
        Dim start = FindSection(lines, section, last)
        If start < 0 OrElse last = start Then Return {""}
        Return lines.GetRange(start + 1, last - start).Where(Function(l) l.Trim <> "").ToArray
    End Function

    Public Function ReadString(section As String, key As String, [default] As String) As String
        For Each line In ReadSectionAsStringArray(section)
            Dim pos = line.IndexOf("=")
            If pos > 0 AndAlso String.Equals(line.Substring(0, pos).Trim, key, StringComparison.OrdinalIgnoreCase) Then Return line.Substring(pos + 1)
        Next
        Return [default]
    End Function

    ''' <summary>
    ''' Sets the key in the section, adding the section at the end of the file when it is missing.
    ''' </summary>
    Public Sub WriteString(section As String, key As String, value As String)
        Dim lines = ReadLines()
        Dim last As Integer
        Dim start = FindSection(lines, section, last)
        Dim entry = key & "=" & value
        If start < 0 Then
            If lines.Count > 0 AndAlso lines(lines.Count - 1).Trim <> "" Then lines.Add("")
            lines.Add("[" & section & "]")
            lines.Add(entry)
        Else
            Dim found = lines.FindIndex(start + 1, last - start, Function(l) l.Contains("=") AndAlso String.Equals(l.Substring(0, l.IndexOf("=")).Trim, key, StringComparison.OrdinalIgnoreCase))
            If found >= 0 Then lines(found) = entry Else lines.Insert(last + 1, entry)
        End If
        File.WriteAllLines(mFilename, lines)
    End Sub

End Class
