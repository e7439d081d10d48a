' Entry point of a log processor process. It reads a log id and an optional thread priority from
' the command line, resolves the connection string from the registry, and looks up the log's name
' to name the debug output. It exits early if another processor already has the same log id or the
' configured concurrency limit is reached. Only after those checks does it locate the converter
' executable and hand the id, converter path and connection string to a LogProcessor, whose
' Message events are relayed to a service endpoint through a lazily created CommsManager. Main's
' return value gives the outcome: 0 after a run, 1 for a missing id, 2 for a duplicate, 3 for the
' limit.
Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.DatabaseFn
Imports Debugger = GaldeLio.Common5.___BRDebug
Imports ML = GaldeLio.MLCore5.MLCore5Shared

Module modMain

    ''' <summary>
    ''' Log id from /LR=; zero until parsed, and used both to find duplicate processors and to pick
    ''' the comms endpoint.
    ''' </summary>
    Private _logId As Integer

    ''' <summary>
    ''' Declared WithEvents so _logProcessor_Message receives its Message events.
    ''' </summary>
    Private WithEvents _logProcessor As LogProcessor

    Private _converterPath, _connectionStr As String

    ''' <summary>
    ''' Created on the first message and disposed at the end of Main; stays Nothing if no message
    ''' was sent, hence the null-conditional Dispose.
    ''' </summary>
    Private _comms As CommsManager

    Public Function Main() As Integer
        For Each arg In My.Application.CommandLineArgs
            If arg.ToUpper().StartsWith("/LR=") Then            'Log Id.
                ' Val reads the leading number after '=', so "/LR=7x" yields 7 and a non-numeric
                ' value yields 0, which the check below rejects.
                _logId = Val(arg.Substring(arg.IndexOf("=") + 1))
                Continue For
            End If

            If arg.ToUpper.StartsWith("/PR=") Then            'Thread Priority.
                Dim priority As Integer = Val(arg.Substring(arg.IndexOf("=") + 1))

                ' Values other than 1 to 3 leave the thread priority unchanged.
                Select Case priority
                    Case 1
                        Thread.CurrentThread.Priority = ThreadPriority.BelowNormal
                    Case 2
                        Thread.CurrentThread.Priority = ThreadPriority.Normal
                    Case 3
                        Thread.CurrentThread.Priority = ThreadPriority.AboveNormal
                End Select
            End If
        Next

        ' Zero or negative means no usable /LR= argument was given.
        If _logId <= 0 Then
            Return 1
        End If

        GetConnectionString()

        Dim db As New SQLDatabase(_connectionStr)
        Dim logs = db.GetLogNamesAndIds(_connectionStr)

        Dim logName As String = ""

        ' If no log matches the id, logName stays empty and the run continues with that name.
        For Each log In logs
            If log.Item1 = _logId Then
                logName = log.Item2
                Exit For
            End If
        Next

        Dim fileName As String = SanitizeFilename(logName)

        Debugger.InitDebug(fileName, My.Application.CommandLineArgs.ToList)
        ML.SetDebugMode(fileName, Debugger.DebugMode)

        ' Done before the concurrency check, so a second start for the same log exits with 2 even
        ' when slots are free.
        If GetOtherProcessorId(_logId) > 0 Then
            Debugger.Append($"Processor already running for {logName}")
            Return 2
        End If

        'Check the amount of other processors running.
        Dim otherProcessors = GetLogProcessors.ToList

        'Remove ourself from the list.
        Using proc As Process = Process.GetCurrentProcess
            ' Walks backwards so RemoveAt does not shift entries not yet visited.
            For i As Integer = otherProcessors.Count - 1 To 0 Step -1
                If otherProcessors(i).Id = proc.Id Then
                    otherProcessors.RemoveAt(i)
                End If
            Next
        End Using

        'Check concurrency limit.
        Dim maxProcessors As Integer = 2

        ' Any failure opening the connection or reading the setting leaves the default of 2.
        Try
            Using conn As New SqlConnection(_connectionStr)
                conn.Open()

                maxProcessors = ToRange(ReadSettingFromDatabase(Of Integer)(conn, "LogProcessor.ConcurrentProcessors", 20, False), 1, 20)
            End Using
        Catch ex As Exception
        End Try

        ' Count is taken before the Process objects are disposed below. Example: a limit of 2 with
        ' two other processors running gives 2 >= 2 and exit code 3.
        Dim processorCount As Integer = otherProcessors.Count

        For Each proc In otherProcessors
            proc?.Dispose()
        Next

        If processorCount >= maxProcessors Then
            Debugger.Append($"Processor concurrency limit of {maxProcessors} reached")
            Return 3
        End If

        GetConverterPath()

        ' Blanks the credentials on a copy so the connection logged to the debug output carries no
        ' user name or password.
        Dim loggedConnection As New SqlConnectionStringBuilder(_connectionStr)
        loggedConnection.UserID = ""
        loggedConnection.Password = ""

        Debugger.Append($"Connection: {loggedConnection.ToString}")
        Debugger.Append($"Converter: {_converterPath}")

        _logProcessor = New LogProcessor(_logId)

        _logProcessor.ConverterPath = _converterPath
        _logProcessor.ConnectionStr = _connectionStr

        ' Start runs on this thread; the disposals and return 0 follow only once it returns.
        _logProcessor.Start()

        _logProcessor.Dispose()
        _comms?.Dispose()

        Return 0
    End Function

    Private Sub GetConnectionString()
        Dim settings As New SQLConnSettings
        ' On failure _connectionStr stays unset and Main carries on with it.
        If Not settings.ReadSettings(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\GaldeLio\Myriad Logging v5\Server") Then
            Debugger.ExitMethod(DebugMode.Normal)
            Exit Sub
        End If

        _connectionStr = settings.AdvancedSettingsString

        Try
            Dim scsb As New SqlConnectionStringBuilder(_connectionStr)

            ' Fills in a default database only when the stored string names none; a string the
            ' builder cannot parse is kept as read.
            If String.IsNullOrWhiteSpace(scsb.InitialCatalog) Then
                scsb.InitialCatalog = "MyriadLogging"
                _connectionStr = scsb.ConnectionString
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub GetConverterPath()
        Debugger.EnterMethod2(DebugMode.Normal, "")

        Dim paths As New List(Of String)

        'If the converter is local to the processor, use that one in preference over the registry-specified location.
        paths.Add(IO.Path.Combine(My.Application.Info.DirectoryPath, "MLConverter5.exe"))    '1ST CHOICE!!!

        Try
            ' Read-only open; a missing key or registry error leaves the local candidate as the
            ' only one.
            Using key As Microsoft.Win32.RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server", False)
                If key IsNot Nothing Then
                    paths.Add(IO.Path.Combine(CStr(key.GetValue("ConverterPath")), "MLConverter5.exe"))
                End If
            End Using
        Catch ex As Exception
        End Try

        'Use the first legit path found.
        For Each p In paths
            ' If no candidate exists, _converterPath stays unset.
            If CheckFileExists(p) Then
                _converterPath = p
                Exit For
            End If
        Next

        Debugger.ExitMethod2(DebugMode.Normal, $"Converter: {_converterPath}")
    End Sub

    Private Function GetLogProcessors() As Process()
        ' GetProcessesByName wants the name without ".exe", so this searches for "mlprocessor5". The
        ' WMIHelper one also finds the runs that Mono hosts under its own process name.
        Return WMIHelper.GetProcessesByName("MLProcessor5.exe".ToLower.Replace(".exe", ""))
    End Function

    Private Function GetOtherProcessorId(logId As Integer) As Integer
        Debugger.EnterMethod2(DebugMode.Normal, "")

        Dim procId As Integer = 0

        Dim processors As Process() = Nothing

        Try
            processors = GetLogProcessors()

            If processors.Count = 0 Then
                Exit Try
            End If

            Using wmi As New WMIHelper
                Using proc As Process = Process.GetCurrentProcess

                    For Each processor In processors
                        For Each objProcess In wmi.Search("SELECT ProcessId, CommandLine FROM Win32_Process WHERE ProcessId = " & processor.Id)
                            If objProcess("CommandLine") IsNot Nothing AndAlso objProcess("CommandLine").ToString.ToUpper() & " " Like "*/LR=" & logId & " *" Then
                                Dim matchPId = objProcess("ProcessId")

                                ' The current process may be among the matches with the same id,
                                ' so it is skipped.
                                If Not matchPId = proc.Id Then
                                    procId = CInt(matchPId)
                                    ' Exit Try still runs the Finally block, so every Process
                                    ' object is disposed on this path too.
                                    Exit Try
                                End If
                            End If
                        Next
                    Next

                End Using
            End Using
        Catch ex As Exception
            Debugger.AppendException2(ex)
        Finally
            If processors IsNot Nothing Then
                For Each processor In processors
                    processor?.Dispose()
                Next
            End If
        End Try

        Debugger.ExitMethod2(DebugMode.Normal, "")
        Return procId
    End Function

    Private Sub _logProcessor_Message(sender As Object, e As LogProcessor.LogProcessorEventArgs) Handles _logProcessor.Message
        ' Each Message event from the processor is forwarded as-is.
        SendMessagetoService(e.Message)
    End Sub

    Private Sub SendMessagetoService(msg As String)
        Debugger.EnterMethod2(DebugMode.Normal, msg)

        Try
            ' One CommsManager is reused across messages; Main disposes it at the end.
            If _comms Is Nothing Then
                _comms = New CommsManager
            End If

            Dim endpoint As IServiceRecorderEndpoint = Nothing

            ' If no endpoint is returned for this log id, the message is dropped.
            If _comms.GetRecorderToRuntimeClient(_logId, endpoint) Then
                endpoint.RecorderEvent(Now, msg)
            End If
        Catch ex As Exception
            ' Errors are only logged, so a failed send never interrupts processing.
            Debugger.Append2(DebugMode.Detailed, "Error opening comms server: " & ex.Message)
        End Try
        ' Mono's WCF leaves an ambient transaction on the thread that creates a channel, which the
        ' processor's next SqlConnection would try to enlist in.
        Transactions.Transaction.Current = Nothing

        Debugger.ExitMethod2(DebugMode.Normal, "")
    End Sub

End Module
