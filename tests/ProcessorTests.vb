Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MLCore5
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' 005 MLProcessor5 run as a program against the SQL Server stand-in that .ci/run starts; each run reads its
''' connection from a registry folder of its own (MONO_REGISTRY_PATH).
''' </summary>
<Collection("Mail")>
Public Class ProcessorTests

    ''' <summary>
    ''' Each process gets a registry folder of its own, holding the connection string in
    ''' AdvancedSettingsString (the shared one unless connStr is given). That is how runs started
    ''' side by side can use different databases.
    ''' </summary>
    Private Shared Function StartProcessor(arguments As String, Optional connStr As String = Nothing) As Process
        Dim registry = ___BRGeneral.GetTempFilename("reg"), key = Path.Combine(registry, "LocalMachine", "software", "galdelio", "myriad logging v5", "server")
        Directory.CreateDirectory(key)
        File.WriteAllText(Path.Combine(key, "values.xml"), <values><value name="AdvancedSettingsString" type="string"><%= If(connStr, TestEnvironment.ConnStr) %></value></values>.ToString)
        Dim psi As New ProcessStartInfo("mono", $"""{Path.Combine(Folder, "MLProcessor5.exe")}"" {arguments}") With {.UseShellExecute = False}
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Return Process.Start(psi)
    End Function

    ''' <summary>
    ''' Waits without a time limit for the process to exit.
    ''' </summary>
    Private Shared Function RunProcessor(arguments As String) As Integer
        Using p = StartProcessor(arguments)
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function

    ' A log that standardises after 1 hour, archives after 3 and deletes after 6, in a new root folder.
    Private Shared Function AddLog(standard As LoggingAudioFormat, archive As LoggingAudioFormat, ByRef root As String) As Integer
        ' The root ends with a separator, so root & relative path joins directly; the log is named
        ' after its folder.
        root = Path.Combine(Path.GetTempPath, "Processor " & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Dim id = CInt(Execute("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[Channels],[RootDirectory],[StandardiseAfterHours],[ArchiveAfterHours],[DeleteAfterHours],[RequestedState]) VALUES (@p0,1,3,@p1,1,3,6,1);SELECT SCOPE_IDENTITY()",
                              Path.GetFileName(root.TrimEnd(Path.DirectorySeparatorChar)), root))
        ' Both formats are stored per log in their string form.
        Call New SQLDatabase(ConnStr).SetLogSettings(New Dictionary(Of String, String) From {{"Audio.StandardFormat", standard.ToString}, {"Audio.ArchiveFormat", archive.ToString}}, id)
        Return id
    End Function

    ' A one-second WAV segment that ended the given hours ago, in the root's day and hour folders, with its row.
    Private Shared Function AddSegment(logId As Integer, root As String, hoursAgo As Integer) As String
        ' The relative path uses the UTC day and hour folders of the end time; a segment that
        ' ended at 14:30 UTC lands in that day's folder, then 14, then seg followed by the hours.
        Dim endUtc = Date.UtcNow.AddHours(-hoursAgo), file = Path.Combine(endUtc.ToString("yyyyMMdd"), endUtc.ToString("HH"), $"seg{hoursAgo}.wav")
        Directory.CreateDirectory(Path.GetDirectoryName(root & file))
        Using w As New WaveFileWriter(root & file, New WaveFormat(44100, 16, 2))
            ' 88200 samples over two channels make 44100 frames, one second at 44.1 kHz.
            w.WriteSamples(Enumerable.Range(0, 88200).Select(Function(i) CShort(8000 * Math.Sin(i / 20))).ToArray, 0, 88200)
        End Using
        Execute("USE MyriadLogging;INSERT INTO [Segment] ([LogID],[Filename],[StartTime],[EndTime]) VALUES (@p0,@p1,@p2,@p3)", logId, file, endUtc.AddMinutes(-1), endUtc)
        Return file
    End Function

    <Fact>
    Public Sub ProcessorArchivesStandardisesAndDeletesTheDueSegments()
        Dim root As String = Nothing
        Dim id = AddLog(New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Mono, 22050, 16, 64),
                        New LoggingAudioFormat(LoggingAudioFormat.FileFormat.OPUS, LoggingAudioFormat.AudioChannels.Mono, 48000, 16, 32), root)
        ' Two hours old is past standardising (1) but not archiving (3); four is past archiving;
        ' eight is past deleting (6).
        Dim standardise = AddSegment(id, root, 2), archive = AddSegment(id, root, 4), expired = AddSegment(id, root, 8)
        ' A stale temporary file beside a segment, 20 minutes old, and a two-hour-old job file in
        ' the root; the run must remove both.
        Dim oldTmp = root & Path.ChangeExtension(standardise, ".tmp"), oldJob = root & "LPS-old.job"
        File.WriteAllText(oldTmp, "") : File.SetLastWriteTime(oldTmp, Now.AddMinutes(-20))
        File.WriteAllText(oldJob, "") : File.SetCreationTime(oldJob, Now.AddHours(-2)) : File.SetLastWriteTime(oldJob, Now.AddHours(-2))

        Assert.Equal(0, RunProcessor($"/LR={id} /PR=2"))

        Dim rows As New List(Of String)
        ' Ordered by end time, so the older, archived segment comes first; the expired segment's
        ' row must be gone.
        Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand("USE MyriadLogging;SELECT [Filename],[Standardised],[Archived] FROM [Segment] WHERE [LogID] = @p0 ORDER BY [EndTime]", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@p0", id)
            Using r = cmd.ExecuteReader
                While r.Read
                    rows.Add($"{r(0)} {CBool(r(1))} {CBool(r(2))}")
                End While
            End Using
        End Using
        Dim archived = Path.ChangeExtension(archive, ".opus"), standardised = Path.ChangeExtension(standardise, ".mp3")
        ' Archived rows have both flags set; the standardised one only the first.
        Assert.Equal({$"{archived} True True", $"{standardised} True False"}, rows)
        Assert.True(File.Exists(root & archived) AndAlso File.Exists(root & standardised))
        Assert.False(File.Exists(root & archive) OrElse File.Exists(root & standardise))
        ' The expired segment's whole hour folder is removed, not just its file.
        Assert.False(Directory.Exists(Path.GetDirectoryName(root & expired)))
        Assert.False(File.Exists(oldTmp) OrElse File.Exists(oldJob))
    End Sub

    <Fact>
    Public Sub FailedConversionSendsTheErrorsEmail()
        ' Binding to port 0 makes the system choose a free port; the listener is stopped so that
        ' the SMTP process can bind that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port, mail = ___BRGeneral.GetTempFilename("mail")
        probe.Stop()
        Using smtp = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(Folder, "SmtpStandIn.exe")}"" /PORT={port} ""/FOLDER={mail}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            smtp.StandardOutput.ReadLine() ' it says so once it listens
            Try
                For Each setting In {"LogProcessor.EmailOnFail=1", "Application.SMTPServer=127.0.0.1", $"Application.EmailPort={port}", "Application.EnableSSLEmail=0",
                                     "Application.UseEmailCredentials=0", "Application.FromEmailAddress=logger@localhost", "Application.EmailAlertAddress.1=admin@localhost"}
                    Using conn As New SqlConnection(ConnStr)
                        conn.Open()
                        ' Each setting is split at "=" into its name and value and written through
                        ' a new connection.
                        DatabaseFn.WriteSettingToDatabase(conn, setting.Split("="c)(0), setting.Split("="c)(1), "")
                    End Using
                Next
                Dim root As String = Nothing
                ' The converter makes no MP2, so archiving fails.
                Dim id = AddLog(LoggingAudioFormat.Default, New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.AudioChannels.Stereo, 44100, 16, 128), root)
                AddSegment(id, root, 4)
                ' A missing source (the converter's 700006, 102 as an exit code) is no problem to report.
                Dim missing = AddSegment(id, root, 5)
                File.Delete(root & missing)

                ' The run still exits 0 although archiving failed.
                Assert.Equal(0, RunProcessor($"/LR={id}"))

                Dim message = File.ReadAllText(Assert.Single(Directory.GetFiles(mail)))
                Assert.Contains("Log Processor Errors", message)
                ' Removing "=" followed by a line break undoes quoted-printable soft line breaks,
                ' so the bolded log name matches even where the mail wrapped it.
                Assert.Contains($"<b>{Path.GetFileName(root.TrimEnd(Path.DirectorySeparatorChar))}</b>", message.Replace("=" & vbCrLf, ""))
                Assert.Contains("admin@localhost", message)
                Assert.DoesNotContain(Path.GetFileNameWithoutExtension(missing), message)
            Finally
                smtp.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SecondRunForTheSameLogExits2()
        ' The first run waits on a server that never answers, so it is still running when the second starts.
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        ' The first run points at the listener, which accepts nothing, with a 60-second connect
        ' timeout, so it keeps waiting; both runs use the same log ID.
        Using first = StartProcessor("/LR=987654", $"Data Source=127.0.0.1,{CType(silent.LocalEndpoint, IPEndPoint).Port};User ID=a;Password=b;Connect Timeout=60")
            Try
                ' The second run uses the shared connection string and must exit 2.
                Assert.Equal(2, RunProcessor("/LR=987654"))
            Finally
                ' Killed before the listener stops, so the first run never gets an answer.
                first.Kill()
                silent.Stop()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RunWithoutLogIdExits1()
        ' Without /LR the run must exit 1.
        Assert.Equal(1, RunProcessor("/PR=2"))
    End Sub

End Class
