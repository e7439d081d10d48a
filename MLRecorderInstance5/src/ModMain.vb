Imports GaldeLio.MLCore5

Partial Friend Module ModMain
    ''' <summary>
    ''' 100 * 1024 * 1024 = 104,857,600 bytes, or 100 MiB.
    ''' </summary>
    Public Const RecorderMaxRamUse As Long = 100 * 1024 * 1024
    Public AppMetrics As New Common5.Metrics(True)
    Private Const RESTART_MINS As Integer = 2
    Private Const TwitterConsumerKey As String = "YOUR_TWITTER_CONSUMER_KEY"
    Private Const TwitterConsumerKeySecret As String = "YOUR_TWITTER_CONSUMER_SECRET"

    ''' <summary>
    ''' Assigning a new object to a WithEvents field moves its Handles bindings to that object, and
    ''' setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents mRecorder As ClientRecorder
    Private mfPeakLeft As Single, mfPeakRight As Single
    ''' <summary>
    ''' A System.Timers.Timer starts disabled and raises Elapsed on thread-pool threads, so these
    ''' handlers can run at the same time as each other and as the main thread.
    ''' </summary>
    Private WithEvents mRecorderTimer As New Timers.Timer(1000)
    Private mRecorderStartAttempts As Integer
    Private mStreamMetadataEvent As [Event]
    ''' <summary>
    ''' These events stay in memory, and later hardware and silence handlers fill in their
    ''' EndTimeUTC.
    ''' </summary>
    Private mEvents As New List(Of [Event])
    ''' <summary>
    ''' This holds the DAB text event still open, which is ended when changed text arrives.
    ''' </summary>
    Private mDABEvent As [Event]
    Private WithEvents mEPGServer As EpgReceiver
    Private WithEvents mDABServer As DabServer
    Private WithEvents mLogSettingsNotify As NotifiedQuery
    Private WithEvents mLogOtherSettingsNotify As NotifiedQuery
    Private WithEvents mHardwareNotify As NotifiedQuery
    Private WithEvents mclsComms As MLCore5.CommsManager
    Private mFeatures As LicenseFeatures
    ''' <summary>
    ''' Starts unsignalled. Once Set, it stays signalled and releases every waiter until Reset.
    ''' </summary>
    Private mExitEvent As New Threading.ManualResetEvent(False)
    Private mLogReference As Integer
    Private mstrConn As String
    Private mStream As Stream
    Private mSilenceDetector As SilenceDetector
    Private mRuntime As IServiceRecorderEndpoint
    Private mStartupState As StartupState
    Private mConverterPath As String
    Private mLastSegmentTime As Date
    Private mStartingRecorder As Boolean, mMetadataEventTimes As New Dictionary(Of String, Nullable(Of Date))

    Private WithEvents mNowPlayingServer As NowPlayingServer
    Private mRecordCacheSizeMs As Integer
    Private WithEvents mVUTimer As New Timers.Timer(333) '1/3 second
    ''' <summary>
    ''' Not created here, so its Elapsed handler stays unbound until an instance is assigned.
    ''' </summary>
    Private WithEvents mHardwareServerTimer As Timers.Timer

    Private WithEvents mCheckStatusesTimer As New Timers.Timer(10000)
    ''' <summary>
    ''' 120,000 ms is two minutes.
    ''' </summary>
    Private WithEvents mTwitterTimer As New Timers.Timer(120000)
    ''' <summary>
    ''' The newest tweet id fetched for each account, and when the capture started.
    ''' </summary>
    Private mTwitterSinceIds As New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase), mTwitterCaptureStartUtc As Date
    Private WithEvents mRecorderMessageTimer As New Timers.Timer(5000)
    Private WithEvents mLogProcessorTimer As New Timers.Timer(60 * 1000) '1 minute

    Private mSegmentsRecorded As Long
    Private mMetricSendTime As Date
    Private mLastMetricSent As Date
    Private mMetricSentThisHour As Boolean
    Private mStatusListener As StatusListener
    Private WithEvents mRecorderMappedFile As RecorderMappedFileInterface

    Private _maxProcessors As Integer = 2
    Private _logProcessorPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal
    Private _shutdownReason As String = ""

    'get windows to give us the exit signal
    Private mHandlerRoutine As ModCommon.NativeMethods.PHANDLER_ROUTINE

    ''' <summary>
    ''' Segments handed to ProcessNewSegment that it has not finished yet; the shut-down waits for them.
    ''' </summary>
    Private mPendingSegments As Integer

    ''' <summary>
    ''' MLRecorderInstance5.exe /LR=&lt;log ID&gt; /CS=&lt;record cache in ms&gt;, started by the service for a
    ''' running log. It records only when the service's licence check allows this log; the exit code tells
    ''' the service how it ended (0 when asked to stop).
    ''' </summary>
    Public Function Main() As Integer
        For Each arg In My.Application.CommandLineArgs
            If arg.ToUpper.StartsWith("/LR=") Then mLogReference = CInt(Val(arg.Substring(arg.IndexOf("=") + 1)))
            If arg.ToUpper.StartsWith("/CS=") Then mRecordCacheSizeMs = CInt(Val(arg.Substring(arg.IndexOf("=") + 1)))
        Next
        ___BRDebug.InitDebug("-" & mLogReference, My.Application.CommandLineArgs.ToList)

        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException
        mHandlerRoutine = AddressOf ConsoleHandler
        ModCommon.NativeMethods.SetConsoleCtrlHandler(mHandlerRoutine, True)

        Dim sqlSettings As New SQLConnSettings
        sqlSettings.ReadSettings(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\GaldeLio\Myriad Logging v5\Server")
        mstrConn = sqlSettings.AdvancedSettingsString

        Dim features = CheckLicense()
        If features Is Nothing OrElse features.LicenseState <> 0 Then
            WriteConsoleLine($"Log {mLogReference} is not licensed to record", ConsoleColor.Red)
            Return 1
        End If

        Return RecordLog(mLogReference, mRecordCacheSizeMs, mstrConn, features)
    End Function

    ''' <summary>
    ''' Records the log until the exit event is set, then shuts down; returns the exit code. Main runs it
    ''' once the licence allows the log, with the features the service answered.
    ''' </summary>
    Friend Function RecordLog(logId As Integer, recordCacheSizeMs As Integer, connStr As String, features As LicenseFeatures) As Integer
        mLogReference = logId
        mRecordCacheSizeMs = recordCacheSizeMs
        mstrConn = connStr
        mFeatures = features
        mStream = New Stream
        If Not mStream.Load(mstrConn, mLogReference, True, True, True) Then
            WriteConsoleLine($"Failed to load log {mLogReference}: {mStream.LastError}", ConsoleColor.Red)
            Return 1
        End If
        mStartupState = New StartupState
        GetConverterPath()
        ReplayFailedInserts()

        InitialiseComms()
        mRecorderMappedFile = New RecorderMappedFileInterface
        mRecorderMappedFile.Initialise(mLogReference)
        mRecorderMessageTimer.Start()
        mStatusListener = New StatusListener(mLogReference)

        MoveOrDeleteTempFiles(False)
        ' The status check's two minutes without a segment count from this start.
        mLastSegmentTime = Now.ToUniversalTime
        If Not StartRecorder() Then mRecorderTimer.Start()
        mCheckStatusesTimer.Start()

        InitialiseHardwareConnections()
        mHardwareServerTimer = New Timers.Timer(30000)
        mHardwareServerTimer.Start()
        InitialiseNowPlayingServer()
        If mFeatures.ProductType = ProductTypeEnum.MultiChannelPlatform Then
            InitialiseDABServer()
            If mStream.CaptureTweets Then InitialiseTwitterCapture()
            If mStream.EpgImportEnabled Then InitialiseEpgServer()
        End If

        mLogSettingsNotify = New NotifiedQuery(mstrConn, "USE MyriadLogging;SELECT * FROM [Log] WHERE [ID] = @LogId", mLogReference)
        mLogOtherSettingsNotify = New NotifiedQuery(mstrConn, "USE MyriadLogging;SELECT [Name], [Value] FROM [LogSettings] WHERE [LogId] = @LogId ORDER BY [Name]", mLogReference)
        mHardwareNotify = New NotifiedQuery(mstrConn, "USE MyriadLogging;SELECT * FROM [HardwareSubs] WHERE [LogId] = @LogId ORDER BY [ID]", mLogReference)
        For Each watcher In {mLogSettingsNotify, mLogOtherSettingsNotify, mHardwareNotify}
            watcher.Start()
        Next
        mMetricSendTime = Now.Date.AddMinutes(New Random().Next(60))

        mExitEvent.WaitOne()

        For Each watcher In {mLogSettingsNotify, mLogOtherSettingsNotify, mHardwareNotify}
            watcher.Dispose()
        Next
        For Each moduleTimer In {mCheckStatusesTimer, mRecorderTimer, mRecorderMessageTimer, mTwitterTimer, mHardwareServerTimer, mLogProcessorTimer}
            moduleTimer.Stop()
        Next
        StopRecorder(_shutdownReason)
        ' The engine posts the last segment as it stops.
        Threading.Thread.Sleep(500)
        mRecorderMappedFile.Read()
        mRecorderMappedFile.Close()
        Dim waited = Stopwatch.StartNew
        While mPendingSegments > 0 AndAlso waited.ElapsedMilliseconds < 15000
            Threading.Thread.Sleep(100)
        End While

        Dim nowUtc = Now.ToUniversalTime
        mStreamMetadataEvent?.WriteEnd(nowUtc)
        mDABEvent?.WriteEnd(nowUtc)
        SyncLock mEvents
            For Each ev In mEvents.Where(Function(e) Not e.EndTimeUTC.HasValue)
                ev.EndTimeUTC = nowUtc
            Next
        End SyncLock
        WriteEventsToDatabase()

        If mStartupState.HardwareInitialised Then TerminateHardwareConnections()
        TerminateNowPlayingServer()
        If mEPGServer IsNot Nothing Then TerminateEpgServer()
        If mStartupState.DabInitialised Then
            mDABServer.StopServer()
            mDABServer.Dispose()
        End If

        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Recorder closing: " & _shutdownReason)
        SendEventToService("Recorder closing: " & _shutdownReason)
        TerminateComms()
        mclsComms?.Dispose()
        mStatusListener.Dispose()

        Return Environment.ExitCode
    End Function

    ''' <summary>
    ''' Runs the segment inserts that HandleFailedSegmentInsert kept while the database could not be
    ''' reached, and removes the file once they are in.
    ''' </summary>
    Private Sub ReplayFailedInserts()
        Dim failedInserts = IO.Path.Combine(mStream.RootDirectory, "failedInserts.txt")
        If Not CheckFileExists(failedInserts) Then Exit Sub
        Try
            Using conn As New SqlClient.SqlConnection(mstrConn), cmd As New SqlClient.SqlCommand(IO.File.ReadAllText(failedInserts), conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
            IO.File.Delete(failedInserts)
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tells the service's log of this recorder; nothing is sent when the service cannot be reached.
    ''' </summary>
    Private Sub SendEventToService(message As String)
        Try
            If OpenRuntimeConnection() Then mRuntime.RecorderEvent(Now, message)
        Catch ex As Exception
            'Do nothing... Probably the service is being shutdown...
        End Try
    End Sub

    Private Sub mRecorderTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mRecorderTimer.Elapsed
        mRecorderTimer.Stop()
        If mExitEvent.WaitOne(0) Then Exit Sub
        mRecorderStartAttempts += 1
        StopRecorder("Retrying the recorder start")
        If StartRecorder() Then
            mRecorderStartAttempts = 0
        ElseIf mRecorderStartAttempts * mRecorderTimer.Interval >= RESTART_MINS * 60000 Then
            ' Closing lets the service start the recorder afresh.
            _shutdownReason = $"The recorder could not be started for {RESTART_MINS} minutes"
            mExitEvent.Set()
        Else
            mRecorderTimer.Start()
        End If
    End Sub

    Private Sub mRecorderMessageTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mRecorderMessageTimer.Elapsed
        ' Stopped while the messages are handled, so that no slot is read twice.
        mRecorderMessageTimer.Stop()
        mRecorderMappedFile.Read()
        If Not mExitEvent.WaitOne(0) Then mRecorderMessageTimer.Start()
    End Sub

    Private Sub mRecorderMappedFile_NewMessages(sender As Object, e As RecorderMappedFileInterface.MappedFileMessageArgs) Handles mRecorderMappedFile.NewMessages
        For Each message In e.Messages
            Try
                OnRecorderMessage(message)
            Catch ex As Exception
                AppendException(DebugMode.Normal, ex)
            End Try
        Next
    End Sub

    Private Sub mHardwareServerTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mHardwareServerTimer.Elapsed
        If mExitEvent.WaitOne(0) Then Exit Sub
        CheckHardwareConnections()
    End Sub

    ''' <summary>
    ''' Runs MLProcessor5 for this log. The timer is not started: the service runs the processors of all
    ''' logs itself.
    ''' </summary>
    Private Sub mLogProcessorTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mLogProcessorTimer.Elapsed
        Dim processor As New ProcessStartInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "MLProcessor5.exe"),
                                              $"/LR={mLogReference} /PR={CInt(_logProcessorPriority)}") With {.UseShellExecute = False}
        Process.Start(processor)?.Dispose()
    End Sub

    Private Sub mLogSettingsNotify_Changed(sender As Object, e As EventArgs) Handles mLogSettingsNotify.Changed
        CheckLogMainSettingsChanged()
    End Sub

    Private Sub mLogOtherSettingsNotify_Changed(sender As Object, e As EventArgs) Handles mLogOtherSettingsNotify.Changed
        CheckLogOtherSettingsChanged()
    End Sub

    Private Sub mHardwareNotify_Changed(sender As Object, e As EventArgs) Handles mHardwareNotify.Changed
        Dim newStream As New Stream
        If newStream.Load(mstrConn, mLogReference, False, False, True) AndAlso Stream.HardwareChanged(mStream, newStream) Then
            TerminateHardwareConnections()
            mStream.Hardware = newStream.Hardware
            InitialiseHardwareConnections()
        End If
    End Sub

    Private Sub InitialiseSilenceDetector()
        TerminateSilenceDetector()
        mSilenceDetector = New SilenceDetector(mStream.SilenceVolumePercent, mStream.SilenceStartTriggerSec, mStream.SilenceEndTriggerSec, mStream.SilenceDetectorChannels)
        AddHandler mSilenceDetector.SilenceStarted, AddressOf SilenceStarted
        AddHandler mSilenceDetector.SilenceStopped, AddressOf SilenceStopped
    End Sub

    Private Sub TerminateSilenceDetector()
        If mSilenceDetector Is Nothing Then Exit Sub
        RemoveHandler mSilenceDetector.SilenceStarted, AddressOf SilenceStarted
        RemoveHandler mSilenceDetector.SilenceStopped, AddressOf SilenceStopped
        mSilenceDetector.Dispose()
        mSilenceDetector = Nothing
    End Sub

    ''' <summary>
    ''' Opens a Silence event (SilenceStopped ends it) and sends the alarm with the levels at its start.
    ''' </summary>
    Private Sub SilenceStarted(sender As Object, e As SilenceDetector.SilenceEventArgs)
        If mExitEvent.WaitOne(0) Then Exit Sub
        EnterMethod2(DebugMode.Normal, "")

        SendEventToService($"({e.SilenceStartTime}) Silence Detected")
        SyncLock mEvents
            mEvents.Add(New [Event](mstrConn) With {.LogId = mLogReference, .Type = [Event].EventTypeEnum.Silence,
                                                    .Description = "Silence", .StartTimeUTC = e.SilenceStartTime.ToUniversalTime})
        End SyncLock
        AppMetrics.TrackEvent("silenceStarted")

        Dim strBody As New Text.StringBuilder("<table style='font-family:tahoma;font-size:10pt;' cellpadding='0' cellspacing='0' border='0'>")
        strBody.Append("<tr><td>Silence Start:</td><td style='width:20px'></td><td>" & e.SilenceStartTime.ToString & "</td></tr>")
        strBody.Append("<tr><td>Volume Threshold:</td><td style='width:20px'></td><td>" & CStr(mStream.SilenceVolumePercent) & "%</td></tr>")
        strBody.Append("<tr><td>Silence Start Threshold:</td><td style='width:20px'></td><td>" & CStr(mStream.SilenceStartTriggerSec) & " seconds</td></tr>")
        strBody.Append("</table>")

        Dim email As New Email(mstrConn)
        email.Subject = "Silence Detected (" & mStream.Name & ") " & e.SilenceStartTime.ToString("HH\:mm\:ss")
        email.EmailBody = strBody.ToString
        email.EmailType = Email.EmailTypeEnum.SilenceDetected
        If mStream.SilenceAlarmSendEmail Then
            email.AdditionalRecipients = mStream.SilenceAlarmSendEmailTo.Split(New String() {",", ";", " "}, StringSplitOptions.RemoveEmptyEntries).ToList
        End If
        email.SendToAdminList = mStream.SilenceSendAdminEmail
        email.EmbeddedImage = DirectCast(sender, SilenceDetector).StartImage
        email.LogId = mStream.ID
        email.LogName = mStream.Name
        email.SendEmail()

        ExitMethod2(DebugMode.Normal, "")
    End Sub

    ''' <summary>
    ''' Writes the finished events (those with an end time) and drops them from the list; one that fails
    ''' to write is kept for the next time.
    ''' </summary>
    Private Sub WriteEventsToDatabase()
        SyncLock mEvents
            For Each ev In mEvents.Where(Function(e) e.EndTimeUTC.HasValue).ToList
                If ev.Insert() OrElse ev.Description.Trim = "" Then mEvents.Remove(ev)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Segment files that the capture engine left unfinished (.tmp), as after a crash: one holding audio
    ''' is moved to its .wav name, an empty one is deleted. With onlyStale, only those not written for two
    ''' minutes, so that the segment being recorded is left alone.
    ''' </summary>
    Private Sub MoveOrDeleteTempFiles(onlyStale As Boolean)
        Try
            For Each tempFile In IO.Directory.EnumerateFiles(mStream.RootDirectory, "*.tmp", IO.SearchOption.AllDirectories)
                Dim info As New IO.FileInfo(tempFile)
                If onlyStale AndAlso info.LastWriteTimeUtc > Date.UtcNow.AddMinutes(-2) Then Continue For
                If info.Length > 44 Then
                    IO.File.Move(tempFile, IO.Path.ChangeExtension(tempFile, ".wav"))
                Else
                    IO.File.Delete(tempFile)
                End If
            Next
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tracks the capture of each kind of event at most once an hour.
    ''' </summary>
    Private Sub TrackEvent(type As [Event].EventTypeEnum, subType As [Event].EventSubTypeEnum, timeUtc As Date)
        Dim key = $"{type}.{subType}"
        Dim last As Date? = Nothing
        SyncLock mMetadataEventTimes
            If mMetadataEventTimes.TryGetValue(key, last) AndAlso last.HasValue AndAlso timeUtc - last.Value < TimeSpan.FromHours(1) Then Exit Sub
            mMetadataEventTimes(key) = timeUtc
        End SyncLock
        AppMetrics.TrackEvent("eventCaptured", New Dictionary(Of String, String) From {{"type", type.ToString}, {"subType", subType.ToString}})
    End Sub

    Private Sub TrackSegmentsRecorded()
        AppMetrics.TrackEvent("segmentsRecorded", Nothing, New Dictionary(Of String, Double) From {{"count", mSegmentsRecorded}})
    End Sub

    ''' <summary>
    ''' A segment that began on a minute boundary holds the rest of that minute (a minute less the seconds
    ''' of minuteOffset); it is short when tolerance seconds of that audio or more are missing.
    ''' </summary>
    Private Function CheckWAVFileLength(minuteOffset As TimeSpan, filePath As String, tolerance As UShort) As ShortFileCheckResult
        Using reader As New NAudio.Wave.WaveFileReader(filePath)
            Dim bytesPerSecond As Long = reader.WaveFormat.AverageBytesPerSecond
            Dim header = New IO.FileInfo(filePath).Length - reader.Length
            Dim expected = TimeSpan.FromMinutes(1) - TimeSpan.FromTicks(minuteOffset.Ticks Mod TimeSpan.TicksPerMinute)
            Dim result As New ShortFileCheckResult With {
                .FileBytesPerSecond = bytesPerSecond,
                .ActualBytes = header + reader.Length,
                .ExpectedBytes = header + CLng(expected.TotalSeconds * bytesPerSecond)}
            result.IsShort = result.ActualBytes < result.ExpectedBytes - tolerance * bytesPerSecond
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Reconnecting is left to the hardware timer's CheckHardwareConnections.
    ''' </summary>
    Private Sub OnHardwareConnectionFaulted(sender As Object, e As EventArgs)
        Dim connection = TryCast(sender, HardwareServiceCore5.Connection)
        Dim msg = $"The connection to hardware server {If(connection?.Server?.Description, "(unknown)")} faulted"
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    ''' <summary>
    ''' The Twitter timer fetches the accounts' tweets every two minutes; the first fetch runs at once.
    ''' </summary>
    Private Sub InitialiseTwitterCapture()
        mTwitterCaptureStartUtc = Date.UtcNow
        mTwitterTimer.Start()
        Task.Run(AddressOf CaptureTweets)
    End Sub

    Private Sub mTwitterTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mTwitterTimer.Elapsed
        CaptureTweets()
    End Sub

    ''' <summary>
    ''' Runs MLTwitter for the log's accounts (separated by commas, semicolons or spaces), each from the
    ''' newest tweet already fetched, and writes what it fetched as Twitter events. Tweets from before the
    ''' capture started only move the since-ids on, so that an account's history is not taken in.
    ''' </summary>
    Private Sub CaptureTweets()
        SyncLock mTwitterSinceIds
            Try
                Dim accounts = mStream.CaptureTwitterAccounts.Split({",", ";", " ", vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(a) a.TrimStart("@"c))
                If Not accounts.Any Then Exit Try
                Dim fileName = "TwitterGrab-" & mLogReference
                Dim tweetsFile = IO.Path.Combine(IO.Path.GetTempPath, fileName & ".tmp")
                IO.File.Delete(tweetsFile)
                Dim since = Function(account As String) If(mTwitterSinceIds.ContainsKey(account), mTwitterSinceIds(account), 0D)
                Dim twitterArgs = $"/TWA={String.Join("||", accounts.Select(Function(a) $"{a}|{since(a)}"))} /FN={fileName}"
                Using twitter = Process.Start(New ProcessStartInfo(IO.Path.Combine(My.Application.Info.DirectoryPath, "MLTwitter.exe"), twitterArgs) With {.UseShellExecute = False})
                    twitter.WaitForExit()
                    Append($"MLTwitter {twitterArgs} returned {twitter.ExitCode}")
                End Using
                ' MLTwitter writes no file when there are no new tweets.
                If Not IO.File.Exists(tweetsFile) Then Exit Try
                Dim tweets = Newtonsoft.Json.JsonConvert.DeserializeObject(Of List(Of MLTweet))(IO.File.ReadAllText(tweetsFile))
                IO.File.Delete(tweetsFile)
                For Each tweet In tweets
                    mTwitterSinceIds(tweet.Username) = Math.Max(since(tweet.Username), tweet.Id)
                    If tweet.DateTweeted.ToUniversalTime < mTwitterCaptureStartUtc Then Continue For
                    Dim tweetEvent As New [Event](mstrConn) With {.LogId = mLogReference, .Type = [Event].EventTypeEnum.Metadata,
                        .SubType = [Event].EventSubTypeEnum.Twitter, .Description = tweet.Text, .Artist = tweet.Username,
                        .StartTimeUTC = tweet.DateTweeted.ToUniversalTime, .EndTimeUTC = tweet.DateTweeted.ToUniversalTime}
                    tweetEvent.Insert()
                    TrackEvent([Event].EventTypeEnum.Metadata, [Event].EventSubTypeEnum.Twitter, tweetEvent.StartTimeUTC)
                    ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, $"Twitter: @{tweet.Username}: {tweet.Text}")
                    SendEventToService($"Twitter: @{tweet.Username}: {tweet.Text}")
                Next
            Catch ex As Exception
                AppendException(DebugMode.Normal, ex)
            End Try
        End SyncLock
    End Sub

    Private Sub InitialiseNowPlayingServer()
        If Not mStream.ImportNowPlaying Then Exit Sub
        mNowPlayingServer = New NowPlayingServer With {.Port = CUShort(mStream.NowPlayingPort)}
        Try
            mNowPlayingServer.Start()
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

    Private Sub TerminateNowPlayingServer()
        If mNowPlayingServer Is Nothing Then Exit Sub
        mNowPlayingServer.Stop()
        mNowPlayingServer.Dispose()
        mNowPlayingServer = Nothing
    End Sub

    Private Sub mNowPlayingServer_Started(sender As Object, e As EventArgs) Handles mNowPlayingServer.Started
        Dim msg = $"Now Playing server started on port {mStream.NowPlayingPort}"
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    ''' <summary>
    ''' Each notice becomes a Now Playing event with the times it gives; one with only a title and artist
    ''' is described by them, as the Log tile shows it.
    ''' </summary>
    Private Sub mNowPlayingServer_DataReceived(sender As Object, e As NowPlayingServer.DataReceivedEventArgs) Handles mNowPlayingServer.DataReceived
        Dim nowPlaying As New [Event](mstrConn) With {.LogId = mLogReference, .Type = [Event].EventTypeEnum.Metadata,
            .SubType = [Event].EventSubTypeEnum.NowPlaying, .Title = e.Title, .Artist = e.Artist,
            .Description = If(e.Description.Trim <> "", e.Description, String.Join(" by ", {e.Title, e.Artist}.Where(Function(t) t.Trim <> ""))),
            .StartTimeUTC = e.StartTimeUTC, .EndTimeUTC = e.EndTimeUTC}
        nowPlaying.Insert()
        TrackEvent([Event].EventTypeEnum.Metadata, [Event].EventSubTypeEnum.NowPlaying, e.StartTimeUTC)
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Now Playing: " & nowPlaying.Description)
        SendEventToService("Now Playing: " & nowPlaying.Description)
    End Sub

    Private Sub mNowPlayingServer_OnError(sender As Object, e As NowPlayingServer.ErrorEventArgs) Handles mNowPlayingServer.OnError
        Dim msg = "Now Playing server error : " & e.ErrorMessage
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    Private Sub mNowPlayingServer_Stopped(sender As Object, e As EventArgs) Handles mNowPlayingServer.Stopped
        Dim msg = "Now Playing server stopped"
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    Private Sub mEPGServer_Started(sender As Object, e As EventArgs) Handles mEPGServer.Started
        Dim msg = $"EPG server started on port {mStream.EpgPort}"
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    Private Sub mEPGServer_Stopped(sender As Object, e As EventArgs) Handles mEPGServer.Stopped
        Dim msg = "EPG server stopped"
        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
        SendEventToService(msg)
    End Sub

    ''' <summary>
    ''' The features that the service's licence check allows this log; Nothing when the service cannot be
    ''' reached.
    ''' </summary>
    Private Function CheckLicense() As LicenseFeatures
        Dim client As IServiceEndpoint = Nothing
        Try
            If mclsComms Is Nothing Then mclsComms = New CommsManager
            If mclsComms.GetGlobalClient(client) Then Return client.CheckLicense(mLogReference)
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' A line is on while its SourceChange event is open.
    ''' </summary>
    Private Sub mclsComms_Recorder_OnGetHardwareStates(sender As Object, e As EventArgs) Handles mclsComms.Recorder_OnGetHardwareStates
        Dim states As New List(Of CurrentHardwareState)
        SyncLock mEvents
            For Each line In mStream.Hardware.Connections.SelectMany(Function(c) c.LineConnections)
                states.Add(New CurrentHardwareState With {.LineId = line.Reference,
                           .State = mEvents.Any(Function(ev) ev.Type = [Event].EventTypeEnum.SourceChange AndAlso ev.Source = line.Reference AndAlso Not ev.EndTimeUTC.HasValue)})
            Next
        End SyncLock
        Try
            If OpenRuntimeConnection() Then mRuntime.HardwareStates(states)
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
    End Sub

End Module
