Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports GaldeLio.MLCore5
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' The recorder (008) behind the licence check: each test runs the recorder's work for a log of its own in
''' an application domain of its own (the recorder keeps its state in a module), with features of its own,
''' against the SQL stand-in, with capture devices in a folder of the tests'. The three test classes run
''' side by side.
''' </summary>
Friend Module RecorderRuns

    Private ReadOnly Devices As String = Path.Combine(Path.GetTempPath, "GaldeLioCaptureDevices")

    ''' <summary>
    ''' A log recording the device or URL into a new folder, with its settings.
    ''' </summary>
    Friend Function AddLog(streamType As Integer, source As String, settings As Dictionary(Of String, String)) As Integer
        Dim root = Path.Combine(Path.GetTempPath, "Recorder " & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(root)
        Dim id = CInt(Execute("INSERT INTO [Log] ([Name],[StreamType],[DeviceIDOrURL],[Channels],[RootDirectory],[RequestedState]) VALUES (@p0,@p1,@p2,3,@p3,1);SELECT SCOPE_IDENTITY()",
                              Path.GetFileName(root), streamType, source, root))
        Assert.True(New SQLDatabase(ConnStr).SetLogSettings(settings, id))
        Return id
    End Function

    ''' <summary>
    ''' A capture device: a WAV file of a 440 Hz tone at half level, silent from silentFrom seconds on.
    ''' </summary>
    Friend Function AddDevice(seconds As Integer, silentFrom As Integer) As String
        Directory.CreateDirectory(Devices)
        Dim name = Guid.NewGuid.ToString("N") & ".wav"
        Using writer As New WaveFileWriter(Path.Combine(Devices, name), New WaveFormat(22050, 16, 1))
            For i = 0 To 22050 * seconds - 1
                writer.WriteSample(If(i < 22050 * silentFrom, CSng(0.5 * Math.Sin(i * 2 * Math.PI * 440 / 22050)), 0))
            Next
        End Using
        Return name
    End Function

    ''' <summary>
    ''' A new application domain for the log's recorder (a RecorderRun or one that inherits it), with the capture
    ''' devices of these tests.
    ''' </summary>
    Friend Function NewRecorderRun(logId As Integer, Optional runType As Type = Nothing) As RecorderRun
        Environment.SetEnvironmentVariable("GALDELIO_CAPTURE_DEVICES", Devices)
        Dim setup = AppDomain.CurrentDomain.SetupInformation
        setup.ShadowCopyFiles = "false"
        Dim domain = AppDomain.CreateDomain("Recorder " & logId, Nothing, setup)
        Return DirectCast(domain.CreateInstanceAndUnwrap(GetType(RecorderRun).Assembly.FullName, If(runType, GetType(RecorderRun)).FullName), RecorderRun)
    End Function

    Friend Function WaitFor(Of T)(read As Func(Of T), timeout As TimeSpan) As T
        Dim waited = Stopwatch.StartNew
        Do
            Dim value = read()
            If value IsNot Nothing OrElse waited.Elapsed > timeout Then Return value
            Thread.Sleep(1000)
        Loop
    End Function

    ''' <summary>
    ''' The recorder closes its first segment at the next minute; started at 45 seconds past, that comes
    ''' soon, and the run stays short of its first status check (which measures the whole test host's memory).
    ''' </summary>
    Friend Sub WaitForSecond45()
        If Now.Second < 45 Then Thread.Sleep((45 - Now.Second) * 1000)
    End Sub

End Module

Public Class RecorderTests

    <Fact>
    Public Sub SegmentsAreConvertedInsertedAndReportedUntilTheServiceShutsTheRecorderDown()
        Dim mp3 = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz44100, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_128)
        Dim wav = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz44100, LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_128)
        Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String) From {{"Audio.ProductionFormat", mp3.ToString}, {"Audio.CreatePreviews", "1"}, {"Audio.PreviewFormat", wav.ToString}})
        ' A professional licence's features, with which the recorder makes previews.
        Dim run = NewRecorderRun(id, GetType(CaptureRun))
        WaitForSecond45()
        run.Start(id, ConnStr)
        run.ServeRecorder(id)

        Dim segment = run.TakeSegment(TimeSpan.FromSeconds(50))
        Assert.NotNull(segment)
        Assert.EndsWith(".mp3", segment)
        Assert.True(File.Exists(segment))
        Dim root = Execute("SELECT [RootDirectory] FROM [Log] WHERE [ID] = @p0", id).ToString
        Assert.Equal(1, CInt(Execute("SELECT COUNT(*) FROM [Segment] WHERE [LogID] = @p0 AND [Filename] = @p1", id, ModCommon.RelativePathFromSegmentPath(root, segment))))
        ' A preview in the format of the recording keeps its file.
        Dim preview = Execute("SELECT [PreviewFilename] FROM [Segment] WHERE [LogID] = @p0", id).ToString
        Assert.EndsWith("-preview.wav", preview)
        Assert.True(File.Exists(Path.Combine(root, preview)))

        Assert.Equal(0, run.Shutdown(id))
    End Sub

    <Fact>
    Public Sub AHardwareLineSwitchedOnAtTheHardwareServiceIsWrittenAsTheLogsHardwareEvent()
        Dim vndPort = HardwareServiceTests.FreePort(SocketType.Stream)
        Using service As New HardwareServiceTests.RunningService(HardwareServiceTests.VirtualNetworkDevice(vndPort))
            Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String))
            Dim serverId = Execute("INSERT INTO [HardwareServers] ([Address],[Description]) VALUES (@p0,'Studio');SELECT SCOPE_IDENTITY()", "127.0.0.1:" & service.Port)
            Dim lineId = Execute("INSERT INTO [HardwareSubs] ([LogId],[ServerID],[RemoteLineIndex],[LocalLineName],[CaptureEnabled]) VALUES (@p0,@p1,1,'Mic live',1);SELECT SCOPE_IDENTITY()", id, serverId)
            Execute("INSERT INTO [HardwareSubs] ([LogId],[ServerID],[RemoteLineIndex],[LocalLineName],[CaptureEnabled]) VALUES (@p0,@p1,999,'No such line',1)", id, serverId)
            Dim root = Execute("SELECT [RootDirectory] FROM [Log] WHERE [ID] = @p0", id).ToString
            Dim fileLog = Function(text As String) Directory.GetFiles(root, "*.log").FirstOrDefault(Function(f) File.ReadAllText(f).Contains(text))
            Dim run = NewRecorderRun(id)
            run.ServeRecorder(id)
            run.Start(id, ConnStr)
            Assert.NotNull(WaitFor(Function() fileLog("Connected to Hardware Server Studio"), TimeSpan.FromSeconds(30)))
            Assert.NotNull(fileLog("Failed to connect to hardware line on hardware server Studio"))

            HardwareServiceTests.SendTcp(vndPort, "HWLINE {1} ON" & vbCr)
            Assert.NotNull(WaitFor(Function() fileLog("Mic live went ON"), TimeSpan.FromSeconds(10)))

            Assert.Equal(0, run.Shutdown(id))
            Assert.Equal("Mic live", Execute("SELECT [Description] FROM [Events] WHERE [LogId] = @p0 AND [Type] = 4 AND [Source] = @p1", id, lineId))
        End Using
    End Sub

    <Fact>
    Public Sub ARecorderWhoseDeviceIsMissingKeepsRetryingAndTellsTheService()
        Dim id = AddLog(1, "missing.wav", New Dictionary(Of String, String))
        Dim run = NewRecorderRun(id)
        run.ServeRecorder(id)
        run.Start(id, ConnStr)
        ' Past the first status check, 10 s after a failed start. In the test host that check closes the recorder
        ' for its memory (the whole host's), but it must not close it for want of segments.
        Thread.Sleep(15000)

        Assert.True(run.Messages.Count(Function(m) m.StartsWith("Recorder failed to Initialise")) > 1)
        Assert.DoesNotContain(run.Messages, Function(m) m.Contains("no segment recorded"))
    End Sub

    ''' <summary>
    ''' A database of its own (a second SQL stand-in) that goes away while the recorder records.
    ''' </summary>
    <Fact>
    Public Sub ASegmentClosedWhileTheDatabaseIsAwayIsKeptAndInsertedAtTheNextStart()
        Dim port = FreePort(), database = Path.Combine(Path.GetTempPath, "Outage " & Guid.NewGuid.ToString("N") & ".sqlite")
        Dim outageConnStr = $"Data Source=127.0.0.1,{port};Initial Catalog=MyriadLogging;User ID=GaldeLio;Password=GaldeLio"
        Dim startDatabase = Function()
                                Dim server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(Folder, "SqlServerStandIn.exe")}"" /PORT={port} ""/DB={database}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                                Do Until server.StandardOutput.ReadLine().Contains("stand-in on") : Loop
                                Return server
                            End Function
        Dim sql = startDatabase()
        Dim root = Path.Combine(Path.GetTempPath, "Recorder " & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(root)
        Dim id = CInt(Execute("SELECT COALESCE(MAX([ID]), 0) FROM [Log]")) + 1000
        ExecuteOn(outageConnStr, "INSERT INTO [Log] ([ID],[Name],[StreamType],[DeviceIDOrURL],[Channels],[RootDirectory],[RequestedState]) VALUES (@p0,'Outage',1,@p1,3,@p2,1)", id, AddDevice(5, 5), root)
        Dim run = NewRecorderRun(id)
        run.ServeRecorder(id)
        WaitForSecond45()
        run.Start(id, outageConnStr)
        Thread.Sleep(5000)
        sql.Kill()

        Dim segment = run.TakeSegment(TimeSpan.FromSeconds(50))
        Assert.NotNull(segment)
        Assert.NotNull(WaitFor(Function() If(File.Exists(Path.Combine(root, "failedInserts.txt")), "kept", Nothing), TimeSpan.FromSeconds(10)))
        Assert.Equal(0, run.Shutdown(id))

        sql = startDatabase()
        Try
            run = NewRecorderRun(id)
            run.Start(id, outageConnStr)
            Assert.NotNull(WaitFor(Function() If(File.Exists(Path.Combine(root, "failedInserts.txt")), Nothing, "replayed"), TimeSpan.FromSeconds(30)))
            Assert.Equal(0, run.Shutdown(id))
            SqlConnection.ClearAllPools()
            Assert.Equal(1, CInt(ExecuteOn(outageConnStr, "SELECT COUNT(*) FROM [Segment] WHERE [LogID] = @p0 AND [Filename] = @p1", id, ModCommon.RelativePathFromSegmentPath(root, segment))))
        Finally
            sql.Kill()
        End Try
    End Sub

End Class

''' <summary>
''' In the Mail collection of the tests that set the shared SMTP settings, so that they do not run at once.
''' </summary>
<Collection("Mail")>
Public Class RecorderSilenceTests

    <Fact>
    Public Sub SilenceDetectionSwitchedOnWhileRecordingWritesASilenceEventAndSendsTheAlarm()
        Dim mail = Path.Combine(Path.GetTempPath, "Recorder mail " & Guid.NewGuid.ToString("N"))
        Dim recipient = Guid.NewGuid.ToString("N") & "@example.com"
        Dim port = FreePort()
        For Each setting In {"Application.SMTPServer=127.0.0.1", $"Application.EmailPort={port}", "Application.EnableSSLEmail=0",
                             "Application.UseEmailCredentials=0", "Application.FromEmailAddress=recorder@example.com"}
            Dim pair = setting.Split("="c)
            Execute("DELETE FROM [SettingsV5] WHERE [Item] = @p0;INSERT INTO [SettingsV5] ([Item], [Value]) VALUES (@p0, @p1)", pair(0), pair(1))
        Next
        Dim id = AddLog(1, AddDevice(8, 3), New Dictionary(Of String, String) From {
            {"SilenceDetector.Enabled", "0"}, {"SilenceDetector.Threshold", "10"}, {"SilenceDetector.StartTrigger", "1"},
            {"SilenceDetector.EndTrigger", "1"}, {"SilenceDetector.SendEmail", "1"}, {"SilenceDetector.SendEmailTo", recipient}})
        Dim root = Execute("SELECT [RootDirectory] FROM [Log] WHERE [ID] = @p0", id).ToString
        Using smtp = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmtpStandIn.exe")}"" /PORT={port} ""/FOLDER={mail}""") With {.UseShellExecute = False})
            Try
                Dim run = NewRecorderRun(id)
                run.Start(id, ConnStr)
                Assert.NotNull(WaitFor(Function() Directory.GetFiles(root, "*.log").FirstOrDefault, TimeSpan.FromSeconds(20)))
                Thread.Sleep(3000)

                Assert.True(New SQLDatabase(ConnStr).SetLogSettings(New Dictionary(Of String, String) From {{"SilenceDetector.Enabled", "1"}}, id))
                Dim mails = Function() If(Directory.Exists(mail), Directory.GetFiles(mail).Select(AddressOf File.ReadAllText).Where(Function(m) m.Contains(recipient)).ToList, New List(Of String))
                Assert.NotNull(WaitFor(Function() mails().FirstOrDefault(Function(m) m.Contains("Silence Stopped")), TimeSpan.FromSeconds(40)))
                Assert.Contains(mails(), Function(m) m.Contains("Silence Detected") AndAlso m.Contains("-ID: <embeddedImage>"))

                Assert.Equal(0, run.Shutdown(id))
                Assert.NotEqual(0, CInt(Execute("SELECT COUNT(*) FROM [Events] WHERE [LogId] = @p0 AND [Type] = 2 AND [EndTime] IS NOT NULL", id)))
            Finally
                If Not smtp.HasExited Then smtp.Kill()
            End Try
        End Using
    End Sub

End Class

Public Class RecorderStreamTests

    <Fact>
    Public Sub AnIcyStreamTitleOfANetworkStreamBecomesAMetadataEvent()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim done As New ManualResetEvent(False)
        Task.Run(Sub() ServeIcyStream(listener, "StreamTitle='Artist - Song';", done))
        Dim id = AddLog(2, $"http://127.0.0.1:{DirectCast(listener.LocalEndpoint, IPEndPoint).Port}/live", New Dictionary(Of String, String) From {{"MetadataCapture.Enabled", "True"}})
        Dim run = NewRecorderRun(id)
        run.Start(id, ConnStr)
        Dim title = WaitFor(Function() Execute("SELECT [Description] FROM [Events] WHERE [LogId] = @p0 AND [Type] = 1 AND [SubType] = 4", id), TimeSpan.FromSeconds(30))
        Assert.Equal("Artist - Song", title)

        Assert.Equal(0, run.Shutdown(id))
        done.Set()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Answers one request with a WAV stream (three seconds of tone) whose first ICY metadata block carries
    ''' the title, then holds the connection open until done.
    ''' </summary>
    Private Shared Sub ServeIcyStream(listener As TcpListener, metadata As String, done As ManualResetEvent)
        Const MetaInterval As Integer = 8192
        Using client = listener.AcceptTcpClient, stream = client.GetStream
            Dim request(4095) As Byte
            stream.Read(request, 0, request.Length)
            Dim header = Text.Encoding.ASCII.GetBytes($"HTTP/1.0 200 OK{vbCrLf}Content-Type: audio/wav{vbCrLf}icy-metaint: {MetaInterval}{vbCrLf}{vbCrLf}")
            stream.Write(header, 0, header.Length)
            Dim audio As New MemoryStream
            Using writer As New WaveFileWriter(New NAudio.Utils.IgnoreDisposeStream(audio), New WaveFormat(44100, 16, 2))
                For i = 0 To 2 * 44100 * 3 - 1
                    writer.WriteSample(CSng(0.5 * Math.Sin((i \ 2) * 2 * Math.PI * 440 / 44100)))
                Next
            End Using
            Dim title = Text.Encoding.UTF8.GetBytes(metadata)
            Dim block(((title.Length + 15) \ 16) * 16) As Byte
            block(0) = CByte((title.Length + 15) \ 16)
            Array.Copy(title, 0, block, 1, title.Length)
            Dim bytes = audio.ToArray
            For position = 0 To bytes.Length - MetaInterval Step MetaInterval
                stream.Write(bytes, position, MetaInterval)
                If position = 0 Then stream.Write(block, 0, block.Length) Else stream.WriteByte(0)
            Next
            done.WaitOne(TimeSpan.FromMinutes(2))
        End Using
    End Sub

End Class

''' <summary>
''' The recorder's work in the application domain it is created in, with the service's side of its endpoints
''' there too (the endpoints' ports are those of that domain).
''' </summary>
Public Class RecorderRun
    Inherits MarshalByRefObject

    Protected mRecording As Task(Of Integer)
    Private mService As CommsManager
    Private ReadOnly mSegments As New BlockingCollection(Of String)
    Private ReadOnly mMessages As New ConcurrentQueue(Of String)

    ''' <summary>
    ''' Records the log, as its licence allows with the features given here.
    ''' </summary>
    Public Overridable Sub Start(logId As Integer, connStr As String)
        mRecording = Task.Run(Function() ModMain.RecordLog(logId, 3000, connStr, New LicenseFeatures With {.ProductType = ProductTypeEnum.Standard}))
    End Sub

    ''' <summary>
    ''' Opens the service's endpoint for the log's recorder, keeping the segments it reports.
    ''' </summary>
    Public Sub ServeRecorder(logId As Integer)
        mService = New CommsManager
        AddHandler mService.RuntimeRecorder_OnNewSegmentRecorded, Sub(sender, e) mSegments.Add(e.Data)
        AddHandler mService.RuntimeRecorder_OnRecorderEvent, Sub(sender, e) mMessages.Enqueue(e.Data.Item2)
        Assert.True(mService.OpenRuntimeRecorderServer("RuntimeRecorder_" & logId))
    End Sub

    ''' <summary>
    ''' What the recorder told the service's endpoint.
    ''' </summary>
    Public Function Messages() As String()
        Return mMessages.ToArray
    End Function

    Public Function TakeSegment(timeout As TimeSpan) As String
        Dim segment As String = Nothing
        mSegments.TryTake(segment, timeout)
        Return segment
    End Function

    ''' <summary>
    ''' Asks the recorder to stop, as the service does; its exit code, or -1 when it has not stopped within
    ''' 40 seconds.
    ''' </summary>
    Public Function Shutdown(logId As Integer) As Integer
        Using comms As New CommsManager
            Dim recorder As IRecorderEndpoint = Nothing
            Assert.True(comms.GetRuntimeToRecorderClient(logId, recorder))
            recorder.Shutdown()
        End Using
        mService?.Dispose()
        Return If(mRecording.Wait(TimeSpan.FromSeconds(40)), mRecording.Result, -1)
    End Function

End Class
