Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' 002's jobs; those with a database run against the SQL Server stand-in that .ci/run starts.
''' </summary>
Public Class CoreTests

    ''' <summary>
    ''' Inserts a Log row with Channels 3, the given stream type, a root directory under temp named
    ''' after the log, and requested state 1. SCOPE_IDENTITY returns the new ID as a numeric value,
    ''' which CInt converts.
    ''' </summary>
    Private Shared Function AddLog(name As String, streamType As Integer) As Integer
        Return CInt(Execute("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[Channels],[RootDirectory],[MetadataFormat],[RequestedState]) VALUES (@p0,@p1,3,@p2,'%StreamTitle%',1);SELECT SCOPE_IDENTITY()",
                            name, streamType, Path.Combine(Path.GetTempPath, name)))
    End Function

    <Fact>
    Public Sub StreamLoadsALogWithItsSettingsAndHardware()
        Dim name = "Load " & Guid.NewGuid.ToString("N")
        ' Stream type 2 is read back as NetworkStream.
        Dim id = AddLog(name, 2)
        Dim settings As New Dictionary(Of String, String) From {
            {"Audio.StandardFormat", New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Mono, 22050, 16, 64).ToString},
            {"SilenceDetector.StartTrigger", "15"},
            {"DAB.ServicePassword", CryptoAES.Encrypt("dab", "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")}}
        Assert.True(New SQLDatabase(ConnStr).SetLogSettings(settings, id))
        Dim server = CInt(Execute("USE MyriadLogging;INSERT INTO [HardwareServers] ([Address],[Description]) VALUES ('127.0.0.1','Rack');SELECT SCOPE_IDENTITY()"))
        ' Links the log to the hardware server through one line at index 3 with capture enabled.
        Execute("USE MyriadLogging;INSERT INTO [HardwareSubs] ([LogId],[ServerID],[RemoteLineName],[RemoteLineIndex],[CaptureEnabled],[DisplayEnabled],[DisplayIndex]) VALUES (@p0,@p1,'Mic live',3,1,0,0)", id, server)

        Dim stream As New MLCore5.Stream
        ' LastError is the failure message if the load fails.
        Assert.True(stream.Load(ConnStr, id, True, True, True), stream.LastError)

        Assert.Equal(name, stream.Name)
        Assert.Equal(LoggingAudioFormat.StreamType.NetworkStream, stream.StreamType)
        ' Channels 3 loads as Both.
        Assert.Equal(LogChannels.Both, stream.AudioChannels)
        Assert.Equal("%StreamTitle%", stream.MetadataFormat)
        Assert.Equal(LoggingAudioFormat.FileFormat.MP3, stream.StandardFormat.Format)
        Assert.Equal(22050, CInt(stream.StandardFormat.Frequency))
        ' No archive setting was written, so the default format is used.
        Assert.Equal(LoggingAudioFormat.Default, stream.ArchiveFormat)
        Assert.Equal(15, stream.SilenceStartTriggerSec)
        Assert.Equal("dab", stream.DABServicePass)
        Dim connection = Assert.Single(stream.Hardware.Connections)
        Assert.Equal("127.0.0.1", connection.Server.Address)
        Assert.Equal(GetHardwareConnectionReference(name), connection.ConnectionReference)
        Dim line = Assert.Single(connection.LineConnections)
        Assert.Equal("Mic live", line.RemoteName)
        Assert.True(DirectCast(line.Tag, SQLDatabase.HardwareLineUiInfo).CaptureEnabled)
    End Sub

    <Fact>
    Public Sub InsertNewSegmentStoresPathsBelowTheRootAndDeletedLogsAreNotListed()
        Dim name = "Seg " & Guid.NewGuid.ToString("N")
        ' The root ends with a separator, so removing it from the segment path leaves a relative
        ' path.
        Dim stream As New MLCore5.Stream With {.ID = AddLog(name, 1), .RootDirectory = Path.Combine(Path.GetTempPath, name) & Path.DirectorySeparatorChar}
        Dim deleted = AddLog(name & " old", 1)
        ' Marked deleted, so GetLogNamesAndIds must leave it out.
        SQLDatabase.MarkLogAsDeleted(ConnStr, deleted)
        Dim startUtc = New Date(2026, 1, 2, 10, 0, 0), file = Path.Combine(stream.RootDirectory, "20260102", "10", "seg.wav")

        SQLDatabase.InsertNewSegment(ConnStr, stream, file, Nothing, startUtc, startUtc.AddMinutes(1))

        ' The Filename column holds the path relative to the log's root.
        Assert.Equal(Path.Combine("20260102", "10", "seg.wav"), Execute("USE MyriadLogging;SELECT [Filename] FROM [Segment] WHERE [LogID] = @p0", stream.ID))
        Assert.Equal(startUtc.AddMinutes(1), CDate(Execute("USE MyriadLogging;SELECT [EndTime] FROM [Segment] WHERE [LogID] = @p0", stream.ID)))
        Dim logs = New SQLDatabase(ConnStr).GetLogNamesAndIds(ConnStr)
        Assert.Contains(Tuple.Create(Of Integer, String)(stream.ID, name), logs)
        Assert.DoesNotContain(logs, Function(l) l.Item1 = deleted)
    End Sub

    <Fact>
    Public Sub EventRowsAreInsertedStartedAndEnded()
        Dim logId = AddLog("Events " & Guid.NewGuid.ToString("N"), 2)
        Dim startUtc = New Date(2026, 3, 4, 5, 6, 7)
        Dim whole As New [Event](ConnStr) With {.LogId = logId, .Description = "Song by Band", .Type = [Event].EventTypeEnum.Metadata,
            .SubType = [Event].EventSubTypeEnum.NowPlaying, .StartTimeUTC = startUtc, .EndTimeUTC = startUtc.AddMinutes(3)}
        Assert.True(whole.Insert())

        Dim open As New [Event](ConnStr) With {.LogId = logId, .Description = "Stream title", .Type = [Event].EventTypeEnum.Audio,
            .SubType = [Event].EventSubTypeEnum.Metadata, .Source = [Event].EventSourceEnum.MediaLogger, .StartTimeUTC = startUtc}
        ' WriteStart inserts the row with no end time; WriteEnd later updates that same row by
        ' EventId.
        open.WriteStart()
        Assert.True(open.EventId > whole.EventId)
        Assert.True(IsDBNull(Execute("USE MyriadLogging;SELECT [EndTime] FROM [Events] WHERE [ID] = @p0", open.EventId)))
        open.WriteEnd(startUtc.AddSeconds(30))

        Assert.Equal(startUtc.AddSeconds(30), CDate(Execute("USE MyriadLogging;SELECT [EndTime] FROM [Events] WHERE [ID] = @p0", open.EventId)))
        ' The subtype is stored as its number, 4.
        Assert.Equal(4, CInt(Execute("USE MyriadLogging;SELECT [SubType] FROM [Events] WHERE [ID] = @p0", open.EventId)))
        Assert.Equal("Song by Band", Execute("USE MyriadLogging;SELECT [Description] FROM [Events] WHERE [ID] = @p0", whole.EventId))
    End Sub

    <Fact>
    Public Sub ApplicationSettingsAreWrittenAndReadBack()
        Dim name = "Test." & Guid.NewGuid.ToString("N")
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            ' A missing setting gives the default passed in, 7.
            Assert.Equal(7, ReadSettingFromDatabase(conn, name, 7))
            WriteSettingToDatabase(conn, name, 42, 0, False)
            WriteSettingToDatabase(conn, name, 43, 0, True)
            ' Still 42, so the write flagged True left the existing value as it was.
            Assert.Equal(42, ReadSettingFromDatabase(Of Integer)(conn, name, 0, False))
            WriteSettingToDatabase(conn, name, True, False)
            Assert.True(ReadSettingFromDatabase(Of Boolean)(conn, name, False))
        End Using
    End Sub

    <Fact>
    Public Sub CatalogueWritesMovesAndReadsBackEntries()
        ' A temp file name with the given extension.
        Dim file = ___BRGeneral.GetTempFilename("cat")
        Dim cat As New Catalogue
        cat.Items.Add(New Catalogue.CatalogueEntry(1, "Studio A", "Data Source=127.0.0.1;User ID=u;Password=p"))
        cat.Items.Add(New Catalogue.CatalogueEntry(2, "Studio B", "Data Source=127.0.0.1;Integrated Security=True"))
        cat.Items.Add(New Catalogue.CatalogueEntry(3, "News", "Data Source=srv2;User ID=u;Password=p") With {.ClientOverridePath = "\\srv2\news", .UseClientOverridePath = True})
        ' Moves News from index 2 to index 0, giving News, Studio A, Studio B.
        cat.MoveItem(2, 0)
        Assert.True(cat.Write(file))

        Dim back As New Catalogue
        Assert.True(back.Read(file))

        Assert.Equal({"News", "Studio A", "Studio B"}, back.Items.Select(Function(e) e.Name))
        Assert.Equal({3, 1, 2}, back.Items.Select(Function(e) e.ID))
        Assert.Equal("\\srv2\news", back.Items(0).ClientOverridePath)
        ' The short form shows the server and the kind of authentication.
        Assert.Equal("127.0.0.1 {SQL Server Auth}", back.Items(1).ConnectionStrShort)
        Assert.False(back.BeenEdited)

        ' A file that can't be written leaves the edits marked unsaved.
        back.Items.RemoveAt(0)
        ' The folder does not exist, so Write returns False.
        Assert.False(back.Write(Path.Combine(file & ".none", "a.cat")))
        Assert.True(back.BeenEdited)
    End Sub

    <Fact>
    Public Sub CryptoAESDecryptsWhatItEncrypted()
        Dim secret = CryptoAES.Encrypt("pässword 1", "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
        Assert.NotEqual("pässword 1", secret)
        Assert.Equal("pässword 1", CryptoAES.Decrypt(secret, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"))
    End Sub

    <Fact>
    Public Sub SQLConnSettingsBuildsAndParsesAConnectionString()
        Dim built As New SQLConnSettings With {.ServerNameInstance = "127.0.0.1,14330", .AuthenticationMode = SQLConnSettings.SQLAuthMode.SQLAuthentication,
            .LoginName = "logger", .Password = "pw", .AdditionalParameters = "Initial Catalog=MyriadLogging"}
        ' Builds AdvancedSettingsString from the separate fields.
        built.UpdateAdvancedString()

        ' Setting the string parses it back into the separate fields.
        Dim parsed As New SQLConnSettings With {.AdvancedSettingsString = built.AdvancedSettingsString}

        Assert.Equal("127.0.0.1,14330", parsed.ServerNameInstance)
        Assert.Equal(SQLConnSettings.SQLAuthMode.SQLAuthentication, parsed.AuthenticationMode)
        Assert.Equal("logger", parsed.LoginName)
        Assert.Equal("pw", parsed.Password)
        Assert.Equal("MyriadLogging", New SqlClient.SqlConnectionStringBuilder(parsed.AdditionalParameters).InitialCatalog)
        parsed.UpdateAdvancedString()
        ' The round trip rebuilds exactly the same string.
        Assert.Equal(built.AdvancedSettingsString, parsed.AdvancedSettingsString)
    End Sub

    <Fact>
    Public Sub LoggingAudioFormatReadsFormatNamesAndNumbers()
        Dim byName = LoggingAudioFormat.FromString("Format=""WAV"" Channels=""2"" Frequency=""44100"" BitRate=""128"" BitsPerSample=""16""")
        ' Swaps the format's name for its number, 1.
        Dim byNumber = LoggingAudioFormat.FromString(byName.ToString.Replace("""WAV""", """1"""))

        Assert.Equal(byName, byNumber)
        Assert.Equal(".wav", byNumber.Extension)
        ' An unknown format number gives Nothing.
        Assert.Null(LoggingAudioFormat.FromString(byName.ToString.Replace("""WAV""", """99""")))
        ' A string with required fields missing gives Nothing.
        Assert.Null(LoggingAudioFormat.FromString("Format=""MP3"" Channels=""2"""))
    End Sub

    <Fact>
    Public Sub NowPlayingServerTakesATextNoticeEndingInCrLf()
        ' Port 0 lets the system choose a free port, which is then released for the server to use.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Using server As New NowPlayingServer With {.Port = CUShort(port)}
            Dim received As String = Nothing
            ' Raised on the server's side; the test waits for the value with SpinUntil.
            AddHandler server.DataReceived, Sub(sender, e) received = e.Description
            ' A start on a port in use fails, and starts once the port is free.
            Dim blocker As New TcpListener(IPAddress.Loopback, port)
            blocker.Start()
            ' Fails while another listener holds the port.
            Assert.ThrowsAny(Of SocketException)(Sub() server.Start())
            blocker.Stop()
            server.Start()
            ' A client that connects and sends nothing doesn't hold up the next one.
            Using idle As New TcpClient("127.0.0.1", port), client As New TcpClient("127.0.0.1", port)
                ' Ends with two CRLFs; the description received has them stripped.
                Dim bytes = Text.Encoding.UTF8.GetBytes("Café del Mar" & vbCrLf & vbCrLf)
                client.GetStream.Write(bytes, 0, bytes.Length)
                ' Waits up to five seconds for the notice.
                Threading.SpinWait.SpinUntil(Function() received IsNot Nothing, 5000)
            End Using
            server.Stop()
            Assert.Equal("Café del Mar", received)
        End Using
    End Sub

End Class
