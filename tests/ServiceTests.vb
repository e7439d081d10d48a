Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceModel
Imports GaldeLio.MLCore5
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' 009's jobs against the SQL Server stand-in that .ci/run starts; the service reads its SQL settings from
''' the registry (MONO_REGISTRY_PATH). Behind the licence check the tests make the RuntimeStreams themselves.
''' </summary>
<Collection("Mail")>
Public Class ServiceTests


    ''' <summary>
    ''' Runs once before the class is first used, so every CommsManager endpoint these tests open
    ''' takes its ports from one base port that FreePort chose.
    ''' </summary>
    Shared Sub New()
        CommsManager.BasePort = FreePort()
    End Sub

    Private Shared Function AddLog(root As String, state As LogState) As Integer
        ' Adds a Log row named after the folder's last path segment, with StreamType 2 and
        ' Channels 3, and returns the new row's ID from SCOPE_IDENTITY. The state is stored as its
        ' integer value. For example, root /tmp/svcabc gives the Name svcabc.
        Return CInt(Execute("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[Channels],[RootDirectory],[RequestedState]) VALUES (@p0,2,3,@p1,@p2);SELECT SCOPE_IDENTITY()",
                            Path.GetFileName(root), root, CInt(state)))
    End Function

    Private Shared Function RequestedState(logId As Integer) As Object
        ' Returns the raw scalar instead of a LogState. The deletion test expects Nothing here
        ' once the row is gone.
        Return Execute("USE MyriadLogging;SELECT [RequestedState] FROM [Log] WHERE [ID] = @p0", logId)
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' Polls every 100 ms for up to 30 seconds. The final Assert evaluates the condition once
        ' more, so a timeout fails the test, and a condition that turns true at the last moment
        ' still passes.
        Dim until = Date.Now.AddSeconds(30)
        While Not condition() AndAlso Date.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' A new log folder with a recorder under the recorder's name that the service finds through the
    ''' registry's ConsolePath: a script that notes its process ID and arguments and runs until killed.
    ''' </summary>
    Private Shared Function PlaceRecorder(ByRef argsFile As String) As String
        ' A GUID-named temp folder keeps each call's script, args file and log files apart from
        ' every other test's.
        Dim root = Path.Combine(Path.GetTempPath, "svc" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(root)
        Dim exe = Path.Combine(root, "MLRecorderInstance5.exe")
        ' The script writes its own PID ($$) followed by its arguments to <script>.args, then
        ' loops until killed. Tests read the first space-separated token back as the PID. Because
        ' of the single >, the file holds only the latest launch.
        File.WriteAllText(exe, "#!/bin/sh" & vbLf & "echo $$ ""$@"" > ""$0.args""" & vbLf & "while :; do sleep 1; done" & vbLf)
        ' The freshly written file is not executable until chmod adds the bit. Waiting for chmod
        ' to exit ensures the bit is set before any log is started.
        Process.Start("chmod", $"+x ""{exe}""").WaitForExit()
        ' The key is machine-wide, so the most recent PlaceRecorder call decides which folder
        ' ConsolePath points at. The value carries a trailing separator.
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server")
            key.SetValue("ConsolePath", root & Path.DirectorySeparatorChar)
        End Using
        ' The args file path goes back to the caller through the ByRef parameter, and the folder
        ' is the return value.
        argsFile = exe & ".args"
        Return root
    End Function

    ''' <summary>
    ''' The recorder's endpoint, answered here for the script: Shutdown ends it.
    ''' </summary>
    Private Shared Function ServeRecorder(logId As Integer, argsFile As String) As CommsManager
        Dim comms As New CommsManager
        ' The script cannot answer Shutdown itself, so this handler reads the PID from the args
        ' file's first token and kills that process.
        AddHandler comms.Recorder_OnShutdown, Sub() Process.GetProcessById(CInt(File.ReadAllText(argsFile).Split(" "c)(0))).Kill()
        ' "Recorder_" followed by the log ID names the endpoint opened for that log. The Assert
        ' stops the test at once if the endpoint cannot be opened.
        Assert.True(comms.OpenRecorderServer("Recorder_" & logId))
        Return comms
    End Function

    ''' <summary>
    ''' The service's minute-by-minute disk-space check, run now.
    ''' </summary>
    Private Shared Sub CheckDiskSpace(runtime As Runtime)
        ' DiskSpaceCheck is a private instance method and is reached through reflection. Both of
        ' its parameters receive Nothing.
        Dim check = GetType(Runtime).GetMethod("DiskSpaceCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Waiting on the returned Task means the check's effects are complete when this helper
        ' returns.
        DirectCast(check.Invoke(runtime, {Nothing, Nothing}), Task).Wait()
    End Sub

    ''' <summary>
    ''' With UseSynchronizationContext off, WCF delivers callbacks on its own threads and not
    ''' through the test thread's context, which is blocked in WaitFor. Multiple concurrency lets
    ''' callbacks overlap, which is why a concurrent queue collects them.
    ''' </summary>
    <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Private Class UiCallback
        Implements IUiCallbackEndpoint

        ''' <summary>
        ''' Each callback enqueues one string: the text, path or state name it was given, or its own
        ''' name when it carries objects.
        ''' </summary>
        Public ReadOnly Calls As New Concurrent.ConcurrentQueue(Of String)

        Public Sub HardwareEvents(e As GenericEventArgs(Of Tuple(Of Date, HardwareServiceCore5.HardwareEventArgs))) Implements IUiCallbackEndpoint.HardwareEvents
            Calls.Enqueue("HardwareEvents")
        End Sub
        Public Sub MetadataChanged(strMetadata As String) Implements IUiCallbackEndpoint.MetadataChanged
            Calls.Enqueue(strMetadata)
        End Sub
        Public Sub NewMessage(strMessage As String) Implements IUiCallbackEndpoint.NewMessage
            Calls.Enqueue(strMessage)
        End Sub
        Public Sub NewSegment(Path As String) Implements IUiCallbackEndpoint.NewSegment
            Calls.Enqueue(Path)
        End Sub
        Public Sub ServiceStopping() Implements IUiCallbackEndpoint.ServiceStopping
            Calls.Enqueue("ServiceStopping")
        End Sub
        Public Sub HardwareStates(e As List(Of CurrentHardwareState)) Implements IUiCallbackEndpoint.HardwareStates
            Calls.Enqueue("HardwareStates")
        End Sub
        Public Sub LogStateChanged(state As LogState) Implements IUiCallbackEndpoint.LogStateChanged
            ' The enum's member name is enqueued, for example "Stopped", which is the string the
            ' UI test looks for.
            Calls.Enqueue(state.ToString)
        End Sub
    End Class

    <Fact>
    Public Sub StartedStreamLaunchesTheRecorderWithItsLogAndStopEndsIt()
        Dim argsFile As String = Nothing
        Dim root = PlaceRecorder(argsFile)
        Dim id = AddLog(root, LogState.Stopped)
        ' The 3000 passed here reappears in the recorder's arguments as /CS=3000.
        Using log As New RuntimeStream(ConnStr, id, "Start", root, LoggingAudioFormat.StreamType.NetworkStream, 3000), recorder = ServeRecorder(id, argsFile)
            log.Initialise()
            log.Start()

            ' Three conditions must all hold: the script has run, its arguments contain /LR=<id>
            ' /CS=3000, and the database row reads Running. Val makes the scalar numeric so it can
            ' be compared with the enum.
            WaitFor(Function() File.Exists(argsFile) AndAlso File.ReadAllText(argsFile).Contains($"/LR={id} /CS=3000") AndAlso Val(RequestedState(id)) = LogState.Running)
            ' The first token of the args line is the script's PID.
            Dim pid = CInt(File.ReadAllText(argsFile).Split(" "c)(0))
            log.Stop()

            Assert.Equal(LogState.Stopped, log.State)
            ' Checks that the launched PID no longer appears among processes with the recorder's
            ' name once Stop returns, so Stop has waited for the Shutdown handler's kill.
            Assert.DoesNotContain(pid, WMIHelper.GetProcessesByName("MLRecorderInstance5").Select(Function(p) p.Id))
            ' The stored state can reach the database after Stop returns, so it is polled.
            WaitFor(Function() Val(RequestedState(id)) = LogState.Stopped)
            log.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub ARecorderThatKeepsExitingPausesItsRelaunchesAfterTenQuickExits()
        Dim argsFile As String = Nothing
        Dim root = PlaceRecorder(argsFile)
        ' Replaces the script with one that appends its PID and exits at once, so each launch adds
        ' one line and immediately counts as an exit. ChangeExtension with Nothing strips ".args"
        ' to get back to the script path.
        File.WriteAllText(Path.ChangeExtension(argsFile, Nothing), "#!/bin/sh" & vbLf & "echo $$ >> ""$0.args""" & vbLf)
        Dim id = AddLog(root, LogState.Stopped)
        Using log As New RuntimeStream(ConnStr, id, "Exiting", root, LoggingAudioFormat.StreamType.NetworkStream, 3000)
            ' Its last ten exits lie further apart than the 120 seconds of a crash loop.
            Dim exitTimes = DirectCast(GetType(RuntimeStream).GetField("mExitTimes", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(log), Queue(Of Date))
            ' Seeds ten exits from 10 minutes ago down to 1 minute ago, a span of 9 minutes.
            For minutes = 10 To 1 Step -1
                exitTimes.Enqueue(Date.Now.AddMinutes(-minutes))
            Next
            log.Initialise()
            log.Start()

            ' Ten quick exits more, and the relaunches pause.
            Dim counted = 0, since = Date.Now
            ' Counts the launches so far, and since is reset whenever the count changes. The wait
            ' succeeds once at least ten launches are seen and none has followed for over 3
            ' seconds. For example, ten lines and then 3 seconds of quiet passes, while an
            ' eleventh line restarts the clock.
            WaitFor(Function()
                        Dim launches = If(File.Exists(argsFile), File.ReadAllLines(argsFile).Length, 0)
                        If launches <> counted Then counted = launches : since = Date.Now
                        Return counted >= 10 AndAlso Date.Now - since > TimeSpan.FromSeconds(3)
                    End Function)
            log.Stop()
            log.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub UiEndpointAnswersTheLogStateAndStartsAndStopsTheLog()
        Dim argsFile As String = Nothing
        Dim root = PlaceRecorder(argsFile)
        Dim id = AddLog(root, LogState.Stopped)
        Dim callback As New UiCallback
        ' The duplex factory connects to "RuntimeUI_<id>" with the callback object, so the log's
        ' state notifications arrive in UiCallback. The binding is passed through
        ' WithoutTransactionFlow.
        Using log As New RuntimeStream(ConnStr, id, "Ui", root, LoggingAudioFormat.StreamType.NetworkStream, 3000), recorder = ServeRecorder(id, argsFile),
              factory As New DuplexChannelFactory(Of IServiceUiEndpoint)(callback, CommsManager.WithoutTransactionFlow(CommsManager.CreateBinding()), CommsManager.GetTcpAddress("RuntimeUI_" & id))
            log.Initialise()
            Dim ui = factory.CreateChannel()
            ui.Open()
            ' The log is initialised but not started, so it must report Stopped.
            Assert.Equal(LogState.Stopped, CType(ui.GetLogState(), LogState))

            ui.StartLog()
            ' Requires both the Running state and the recorder's launch before the test moves on
            ' to stop the log.
            WaitFor(Function() ui.GetLogState() = LogState.Running AndAlso File.Exists(argsFile))
            ui.StopLog("tester")
            WaitFor(Function() ui.GetLogState() = LogState.Stopped)

            ' The Stopped notification can arrive after GetLogState already reports Stopped, so it
            ' is polled. "Running" must already be queued by then.
            WaitFor(Function() callback.Calls.Contains("Stopped"))
            Assert.Contains("Running", callback.Calls)
            ' A stop through the UI must also be written to the Log row.
            Assert.Equal(LogState.Stopped, CType(Val(RequestedState(id)), LogState))
            log.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub RefusedLicenceLoadsNoLog()
        ' A Running row exists, yet the runtime is expected to start with an empty Logs list.
        AddLog(Path.Combine(Path.GetTempPath, "svc" & Guid.NewGuid.ToString("N")), LogState.Running)
        Using runtime As New Runtime
            Assert.True(runtime.Start())
            Assert.Empty(runtime.Logs)
            ' Each Runtime test shuts down with Stop(True) followed by Terminate.
            runtime.Stop(True)
            runtime.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub DeletedLogLosesItsRowsAndFolderInTheNextPass()
        Dim root = Path.Combine(Path.GetTempPath, "svc" & Guid.NewGuid.ToString("N"))
        ' A nested date and hour folder holding a file means the deletion must remove a non-empty
        ' tree.
        Directory.CreateDirectory(Path.Combine(root, "20260102", "10"))
        File.WriteAllText(Path.Combine(root, "20260102", "10", "seg.wav"), "")
        Dim id = AddLog(root, LogState.Stopped)
        ' Links one Segment row to the log, using @p1 for both its start and end time.
        Execute("USE MyriadLogging;INSERT INTO [Segment] ([LogID],[Filename],[StartTime],[EndTime],[Standardised],[Archived]) VALUES (@p0,'20260102/10/seg.wav',@p1,@p1,0,0)", id, Date.UtcNow)
        Using runtime As New Runtime
            Assert.True(runtime.Start())
            Dim log As New RuntimeStream(ConnStr, id, "Delete", root, LoggingAudioFormat.StreamType.NetworkStream, 3000)
            log.Initialise()
            ' The log is added to runtime.Logs by hand, since the runtime here loads none by
            ' itself.
            runtime.Logs.Add(log)

            Using comms As New CommsManager
                Dim client As IServiceEndpoint = Nothing
                Assert.True(comms.GetGlobalClient(client))
                ' The deletion is requested through the service's global endpoint, so the running
                ' Runtime is what handles it.
                client.DeleteLog(id)
            End Using
            ' The request marks the row Deleted and takes the log off the list. The rows and the
            ' folder stay until DeleteLogs runs.
            WaitFor(Function() Val(RequestedState(id)) = LogState.Deleted)
            Assert.Empty(runtime.Logs)
            ' This pass removes the Log row, its Segment rows and the root folder.
            runtime.DeleteLogs()

            Assert.Null(RequestedState(id))
            Assert.Equal(0, CInt(Execute("USE MyriadLogging;SELECT COUNT(*) FROM [Segment] WHERE [LogID] = @p0", id)))
            Assert.False(Directory.Exists(root))
            runtime.Stop(True)
            runtime.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub ALogStoppedForItsChangedSettingsRunsAgainAfterTheDiskCheckAndOneStoppedInTheUiStaysStopped()
        Dim argsFile As String = Nothing
        Dim root = PlaceRecorder(argsFile)
        Dim id = AddLog(root, LogState.Running)
        Using runtime As New Runtime, recorder = ServeRecorder(id, argsFile)
            Assert.True(runtime.Start())
            Dim log As New RuntimeStream(ConnStr, id, "Edited", root, LoggingAudioFormat.StreamType.NetworkStream, 3000)
            log.Initialise()
            runtime.Logs.Add(log)
            log.Start()
            WaitFor(Function() log.IsRunning)

            ' Sends LogSettingsChanged through a fresh global client each time it is called.
            Dim settingsChanged = Sub()
                                      Using comms As New CommsManager
                                          Dim client As IServiceEndpoint = Nothing
                                          Assert.True(comms.GetGlobalClient(client))
                                          client.LogSettingsChanged(id)
                                      End Using
                                  End Sub
            Dim ui = DirectCast(log, IServiceUiEndpoint)
            ' A stop made through the UI must survive a disk check. The 3-second sleep gives any
            ' restart that the check might trigger time to show before the Assert.
            Dim stopStays = Sub()
                                ui.StopLog("tester")
                                WaitFor(Function() log.State = LogState.Stopped)
                                CheckDiskSpace(runtime)
                                Threading.Thread.Sleep(3000)
                                Assert.Equal(LogState.Stopped, log.State)
                            End Sub
            settingsChanged()
            ' A settings change stops the log before the call returns, and the following disk
            ' check must start it again.
            Assert.False(log.IsRunning)
            CheckDiskSpace(runtime)
            WaitFor(Function() log.IsRunning)
            stopStays()

            ' Restarted by the user before the check that finds space: the check still takes it off the list.
            ui.StartLog()
            WaitFor(Function() log.IsRunning)
            settingsChanged()
            ' The user restarts the log here, before any disk check has run after the settings
            ' change.
            ui.StartLog()
            WaitFor(Function() log.IsRunning)
            CheckDiskSpace(runtime)
            ' The log must stay stopped here, which shows that the check at the previous step took
            ' the log off its list.
            stopStays()
            runtime.Stop(True)
            runtime.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub CacheClearingDeletesOldFilesOfTheListedExtensionsOnly()
        Dim cache = Path.Combine(Path.GetTempPath, "svc" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(cache, "sub"))
        ' Four files are created, and all but new.mp3 are backdated one hour. Only old.mp3 and
        ' sub/old.wav should go: they are old and have a listed extension, and the second shows
        ' that subfolders are searched. old.txt has no listed extension, and new.mp3 is recent.
        Dim files = {"old.mp3", Path.Combine("sub", "old.wav"), "old.txt", "new.mp3"}.Select(Function(f) Path.Combine(cache, f)).ToArray
        For Each file In files
            IO.File.WriteAllText(file, "")
            If Not file.EndsWith("new.mp3") Then IO.File.SetLastWriteTimeUtc(file, Date.UtcNow.AddHours(-1))
        Next
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            WriteSettingToDatabase(conn, "LogProcessor.CachePath", cache, "")
            ' The extensions are pipe-separated and are written before the Runtime starts.
            WriteSettingToDatabase(conn, "LogProcessor.ClearCacheExtensions", "mp3|wav", "")
        End Using
        Using runtime As New Runtime
            Assert.True(runtime.Start())
            runtime.ClearInternetCache()
            Assert.Equal({False, False, True, True}, files.Select(AddressOf IO.File.Exists))
            runtime.Stop(True)
            runtime.Terminate()
        End Using
    End Sub

    <Fact>
    Public Sub DiskBelowTheThresholdSendsTheLowDiskEmailUntilTheServiceStops()
        Dim mail = Path.Combine(Path.GetTempPath, "svc" & Guid.NewGuid.ToString("N"))
        Dim port = FreePort()
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            ' The threshold is the free space in MiB plus 64, so the disk always reads as below
            ' it. For example, 10240 MiB free gives a threshold of 10304.
            For Each setting In {("Application.SMTPServer", "127.0.0.1"), ("Application.EmailPort", CStr(port)), ("Application.EnableSSLEmail", "0"),
                                 ("Application.UseEmailCredentials", "0"), ("Application.FromEmailAddress", "service@localhost"),
                                 ("Application.EmailAlertAddress.1", "admin@localhost"), ("Application.EmailThrottle.LowDiskSpace", "0"),
                                 ("DiskSpace.Disks", "/"), ("DiskSpace.Threshold", CStr(New DriveInfo("/").AvailableFreeSpace \ 1048576 + 64))}
                WriteSettingToDatabase(conn, setting.Item1, setting.Item2, "")
            Next
        End Using
        ' Starts the SMTP receiver on the free port, saving mail into the mail folder.
        ' UseShellExecute False starts the executable directly.
        Using smtp = Process.Start(New ProcessStartInfo(Path.Combine(Folder, "SmtpStandIn.exe"), $"/PORT={port} /FOLDER=""{mail}""") With {.UseShellExecute = False}),
              runtime As New Runtime
            Try
                Assert.True(runtime.Start())
                ' The mail folder appearing shows the receiver is running before the check sends
                ' anything.
                WaitFor(Function() Directory.Exists(mail))
                CheckDiskSpace(runtime)

                ' Polls until some saved message contains the warning text.
                WaitFor(Function() Directory.GetFiles(mail).Any(Function(f) File.ReadAllText(f).Contains("Low Disk Space Warning")))
                Dim message = File.ReadAllText(Directory.GetFiles(mail).First)
                Assert.Contains("WARNING", message)
                Assert.DoesNotContain("ERROR", message)

                ' What a check still does after the service has stopped doesn't start the checks again.
                runtime.Stop(True)
                CheckDiskSpace(runtime)
                ' Reads the private timer and requires that the late check left it disabled.
                Assert.False(DirectCast(GetType(Runtime).GetField("_mDiskSpaceTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(runtime), Timers.Timer).Enabled)
                runtime.Terminate()
            Finally
                ' Disposing the Process object does not end the process, so it is killed in
                ' Finally even when an assertion fails.
                smtp.Kill()
            End Try
        End Using
    End Sub

End Class
