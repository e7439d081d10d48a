Imports System.IO
Imports System.Management
Imports System.Text.RegularExpressions

''' <summary>
''' Answers the programs' process queries (SELECT [ProcessId,] CommandLine FROM Win32_Process WHERE
''' ProcessId = n): through WMI on Windows, and from /proc/n/cmdline where there is no WMI. Each row is
''' indexed by column name.
''' </summary>
Public Class WMIHelper
    Implements IDisposable

    Private Shared ReadOnly ProcessQuery As New Regex("^\s*SELECT\s+(?<columns>.+?)\s+FROM\s+Win32_Process\s+WHERE\s+ProcessId\s*=\s*(?<pid>\d+)\s*$", RegexOptions.IgnoreCase)
    Private mSearchers As New List(Of IDisposable)

    Public Function Search(query As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        If Not Directory.Exists("/proc") Then
            Dim searcher As New ManagementObjectSearcher(query)
            mSearchers.Add(searcher)
            For Each found As ManagementBaseObject In searcher.Get()
                Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each prop In found.Properties
                    row(prop.Name) = prop.Value
                Next
                rows.Add(row)
            Next
            Return rows
        End If

        Dim match = ProcessQuery.Match(query)
        If Not match.Success Then Throw New NotSupportedException("Only process command line queries are answered here: " & query)
        Dim pid = match.Groups("pid").Value
        Dim commandLine = GetCommandLine(CInt(pid))
        If commandLine Is Nothing Then Return rows
        Dim result As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each column In match.Groups("columns").Value.Split(","c).Select(Function(c) c.Trim)
            Select Case column.ToLowerInvariant
                Case "processid" : result(column) = CUInt(pid)
                Case "commandline" : result(column) = commandLine
                Case Else : Throw New NotSupportedException("Column not answered here: " & column)
            End Select
        Next
        rows.Add(result)
        Return rows
    End Function

    ''' <summary>
    ''' The process's command line with its arguments separated by spaces, or Nothing when it has ended.
    ''' </summary>
    Private Shared Function GetCommandLine(pid As Integer) As String
        Try
            Return File.ReadAllText($"/proc/{pid}/cmdline").Replace(vbNullChar, " ").TrimEnd
        Catch ex As IOException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The running processes of a program, named without ".exe". Where there is /proc, a program run
    ''' by a runtime (mono X.exe) is found by the first .exe on its command line, as the runtime's
    ''' process name is its own.
    ''' </summary>
    Public Shared Function GetProcessesByName(name As String) As Process()
        If Not Directory.Exists("/proc") Then Return Process.GetProcessesByName(name)
        Dim found As New List(Of Process)
        For Each folder In Directory.GetDirectories("/proc")
            Dim pid As Integer
            If Not Integer.TryParse(Path.GetFileName(folder), pid) Then Continue For
            Dim args = GetCommandLineArgs(pid)
            If args Is Nothing OrElse args.Length = 0 Then Continue For
            Dim program = If(args.FirstOrDefault(Function(a) a.EndsWith(".exe", StringComparison.OrdinalIgnoreCase)), args(0))
            If String.Equals(Path.GetFileNameWithoutExtension(program.Replace("\", "/")), name, StringComparison.OrdinalIgnoreCase) Then
                Try
                    found.Add(Process.GetProcessById(pid))
                Catch ex As ArgumentException
                    ' It ended meanwhile.
                End Try
            End If
        Next
        Return found.ToArray
    End Function

    Private Shared Function GetCommandLineArgs(pid As Integer) As String()
        Try
            Return File.ReadAllText($"/proc/{pid}/cmdline").Split({vbNullChar}, StringSplitOptions.RemoveEmptyEntries)
        Catch ex As IOException
            Return Nothing
        Catch ex As UnauthorizedAccessException
            Return Nothing
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each searcher In mSearchers
            searcher.Dispose()
        Next
        mSearchers.Clear()
    End Sub

End Class
