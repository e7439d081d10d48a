Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' What the recorder (008) takes in while it records, each sent to its own handlers as a station would send
''' it, behind the licence check with a multi-channel licence's features (DAB, EPG and Twitter need them).
''' </summary>
Public Class CaptureTests

    ''' <summary>
    ''' A connection to the recorder's port, once it listens.
    ''' </summary>
    Private Shared Function Connect(port As Integer) As TcpClient
        ' A refused connection, while the recorder is not yet listening, gives Nothing instead of
        ' throwing, so this attempt yields no client rather than failing the test; the attempts
        ' are bounded by 30 seconds.
        Return WaitFor(Function()
                           Try
                               Return New TcpClient("127.0.0.1", port)
                           Catch ex As SocketException
                               Return Nothing
                           End Try
                       End Function, TimeSpan.FromSeconds(30))
    End Function

    Private Shared Sub Send(client As TcpClient, message As String)
        ' No line ending is added here, so each caller puts its own terminator (vbLf or a blank
        ' line) on the message.
        Dim bytes = Text.Encoding.UTF8.GetBytes(message)
        client.GetStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Sub SendAndClose(port As Integer, message As String)
        ' Each message goes over a connection of its own, which is closed as soon as the message
        ' is written.
        Using client = Connect(port)
            Send(client, message)
        End Using
    End Sub

    Private Shared Function CountEvents(id As Integer, subType As [Event].EventSubTypeEnum) As Integer
        ' Only events of this log with Type 1 and the given subtype are counted, so events of
        ' other logs in the shared database do not disturb the totals.
        Return CInt(Execute("SELECT COUNT(*) FROM [Events] WHERE [LogId] = @p0 AND [Type] = 1 AND [SubType] = @p1", id, CInt(subType)))
    End Function

    Private Shared Function WaitForEvent(id As Integer, subType As [Event].EventSubTypeEnum, description As String) As Object
        ' Gives the ID of the first matching event, looking for up to 20 seconds, since the
        ' recorder stores what it receives on its own schedule.
        Return WaitFor(Function() Execute("SELECT [ID] FROM [Events] WHERE [LogId] = @p0 AND [Type] = 1 AND [SubType] = @p1 AND [Description] = @p2", id, CInt(subType), description), TimeSpan.FromSeconds(20))
    End Function

    <Fact>
    Public Sub NowPlayingNoticesInXmlAndTextBecomeEventsAndMalformedXmlIsRefused()
        Dim port = FreePort()
        ' Now-playing capture is switched on for this log, on a port no other test run holds.
        Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String) From {{"NowPlayingMetadata.Enabled", "1"}, {"NowPlayingMetadata.Port", port.ToString}})
        Dim run = NewRecorderRun(id, GetType(CaptureRun))
        run.Start(id, ConnStr)

        SendAndClose(port, "<nowPlaying><title>Song</title><artist>Band</artist><startTime>2024-05-01T10:00:00Z</startTime><endTime>2024-05-01T10:03:00Z</endTime></nowPlaying>")
        Assert.NotNull(WaitForEvent(id, [Event].EventSubTypeEnum.NowPlaying, "Song by Band"))
        ' The notice's endTime of 10:03:00 UTC must come back unchanged, so it is neither shifted
        ' to local time nor lost in the text date form.
        Assert.Equal(New Date(2024, 5, 1, 10, 3, 0), CDate(Execute("SELECT [EndTime] FROM [Events] WHERE [LogId] = @p0", id)))
        ' Malformed XML: an unclosed title, which must give no event.
        SendAndClose(port, "<nowPlaying><title>Song</nowPlaying>")
        ' A plain-text notice ends with a blank line, so CrLf is sent twice.
        SendAndClose(port, "Band - Other Song" & vbCrLf & vbCrLf)
        Assert.NotNull(WaitForEvent(id, [Event].EventSubTypeEnum.NowPlaying, "Band - Other Song"))
        ' The well-formed XML notice and the text notice give exactly 2 events, which shows that
        ' the malformed one gave none.
        Assert.Equal(2, CountEvents(id, [Event].EventSubTypeEnum.NowPlaying))

        Assert.Equal(0, run.Shutdown(id))
    End Sub

    <Fact>
    Public Sub DabTextBecomesAnEventAndIsPassedOnAndAWrongPasswordIsRefused()
        Dim port = FreePort()
        ' Port 0 lets the system pick a free port for the relay; accepting starts before the
        ' recorder runs, so its pass-through connection is caught.
        Dim passThrough As New TcpListener(IPAddress.Loopback, 0)
        passThrough.Start()
        Dim relayed = passThrough.AcceptTcpClientAsync
        ' Both passwords go into the settings encrypted; the service name and password both hold a
        ' space, so the login line cannot be split on every space.
        Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String) From {
            {"DAB.Enabled", "1"}, {"DAB.Port", port.ToString}, {"DAB.ServiceName", "Radio One"},
            {"DAB.ServicePassword", CryptoAES.Encrypt("pass word", "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")},
            {"DAB.PassThruEnabled", "True"}, {"DAB.PassThruIP", "127.0.0.1"}, {"DAB.PassThruPort", DirectCast(passThrough.LocalEndpoint, IPEndPoint).Port.ToString},
            {"DAB.PassThruServiceName", "Relay"}, {"DAB.PassThruServicePassword", CryptoAES.Encrypt("secret", "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")}})
        Dim run = NewRecorderRun(id, GetType(CaptureRun))
        run.Start(id, ConnStr)

        Using refused = Connect(port), sender = Connect(port)
            Send(refused, "LOGIN Radio One wrong" & vbLf)
            ' The wrong password is answered ERR, and the TEXT sent after it must not count, as
            ' the count of 1 further down checks.
            Assert.Equal("ERR", New StreamReader(refused.GetStream).ReadLine)
            Send(refused, "TEXT Not taken" & vbLf)
            Send(sender, "LOGIN Radio One pass word" & vbLf)
            Assert.Equal("OK", New StreamReader(sender.GetStream).ReadLine)
            Send(sender, "TEXT Breakfast with Sam" & vbLf)

            ' The recorder must open its pass-through connection within 20 seconds.
            Assert.True(relayed.Wait(TimeSpan.FromSeconds(20)))
            Using reader As New StreamReader(relayed.Result.GetStream)
                ' The relay sees the pass-through login first, with its service name and the
                ' decrypted password, and is answered OK before the text arrives.
                Assert.Equal("LOGIN Relay secret", reader.ReadLine)
                Send(relayed.Result, "OK" & vbLf)
                Assert.Equal("TEXT Breakfast with Sam", reader.ReadLine)
            End Using
            Assert.NotNull(WaitForEvent(id, [Event].EventSubTypeEnum.DAB, "Breakfast with Sam"))
            Assert.Equal(1, CountEvents(id, [Event].EventSubTypeEnum.DAB))
        End Using

        Assert.Equal(0, run.Shutdown(id))
        ' The relay listener is stopped only after the recorder has shut down, so the recorder
        ' does not lose its relay while running.
        passThrough.Stop()
    End Sub

    <Fact>
    Public Sub AnEpgFeedBecomesEpgRows()
        Dim port = FreePort()
        Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String) From {{"EPG.Enabled", "True"}, {"EPG.Port", port.ToString}})
        Dim run = NewRecorderRun(id, GetType(CaptureRun))
        run.Start(id, ConnStr)

        SendAndClose(port, "<EPG><Programme Start=""2024-05-01T06:00:00Z"" End=""2024-05-01T09:00:00Z"" Title=""Breakfast"" Description=""News and music""/>" &
                           "<Programme Start=""2024-05-01T09:00:00Z"" End=""2024-05-01T12:00:00Z"" Title=""Mornings""/></EPG>")
        ' WaitFor is given an empty string once both programmes are stored and Nothing before
        ' that.
        Assert.NotNull(WaitFor(Function() If(CInt(Execute("SELECT COUNT(*) FROM [EPG] WHERE [LogId] = @p0", id)) = 2, "", Nothing), TimeSpan.FromSeconds(20)))
        Assert.Equal("News and music", Execute("SELECT [Description] FROM [EPG] WHERE [LogId] = @p0 AND [Title] = @p1", id, "Breakfast"))
        ' Start "2024-05-01T09:00:00Z" is expected back as 09:00, the UTC time as sent.
        Assert.Equal(New Date(2024, 5, 1, 9, 0, 0), CDate(Execute("SELECT [StartTime] FROM [EPG] WHERE [LogId] = @p0 AND [Title] = @p1", id, "Mornings")))

        Assert.Equal(0, run.Shutdown(id))
    End Sub

    <Fact>
    Public Sub TweetsThatMLTwitterFetchesBecomeEvents()
        ' Eight hex digits of a new GUID make the screen name unique, so timelines of other runs
        ' cannot match it.
        Dim timeline = ___BRGeneral.GetTempFilename("json"), account = "station" & Guid.NewGuid.ToString("N").Substring(0, 8)
        File.WriteAllText(timeline, $"[{{""StatusID"":5,""ScreenName"":""{account}"",""CreatedAt"":""2020-01-01T00:00:00Z"",""FullText"":""Before the log""}}," &
                                    $"{{""StatusID"":6,""ScreenName"":""{account}"",""CreatedAt"":""{Date.UtcNow.AddMinutes(1):o}"",""FullText"":""On air now""}}]")
        ' TwitterHandler reads this variable and the file on every query, so rewriting the file
        ' later changes what the next query gives.
        Environment.SetEnvironmentVariable("GALDELIO_TWITTER_TIMELINE", timeline)
        ' The account is set with an @, but the event's Artist holds it without one.
        Dim id = AddLog(1, AddDevice(5, 5), New Dictionary(Of String, String) From {{"MetadataCapture.CaptureTweets", "1"}, {"MetadataCapture.CaptureTwitterAccounts", "@" & account}})
        Dim run = NewRecorderRun(id, GetType(CaptureRun))
        run.Start(id, ConnStr)

        Assert.NotNull(WaitForEvent(id, [Event].EventSubTypeEnum.Twitter, "On air now"))
        Assert.Equal(account, Execute("SELECT [Artist] FROM [Events] WHERE [LogId] = @p0", id))
        ' One event: tweet 5, dated 2020, is not taken in, while tweet 6, dated a minute ahead,
        ' is.
        Assert.Equal(1, CountEvents(id, [Event].EventSubTypeEnum.Twitter))

        ' Capture switched off, and on again once the recorder has seen it off (it looks every 5 seconds), takes the new tweets in.
        Dim capture = Sub(enabled As String) Assert.True(New SQLDatabase(ConnStr).SetLogSettings(New Dictionary(Of String, String) From {{"MetadataCapture.CaptureTweets", enabled}}, id))
        capture("0")
        ' Eight seconds outlast the recorder's 5-second look, so it has seen capture off before it
        ' is switched on again.
        Threading.Thread.Sleep(8000)
        ' Tweet 7 is appended by trimming the closing bracket and adding one more element; its
        ' StatusID is above 6, so it passes the since-id filter.
        File.WriteAllText(timeline, File.ReadAllText(timeline).TrimEnd("]"c) & $",{{""StatusID"":7,""ScreenName"":""{account}"",""CreatedAt"":""{Date.UtcNow.AddMinutes(1):o}"",""FullText"":""Back on air""}}]")
        capture("1")
        Assert.NotNull(WaitForEvent(id, [Event].EventSubTypeEnum.Twitter, "Back on air"))

        Assert.Equal(0, run.Shutdown(id))
        ' The variable and file are removed so later tests see no timeline.
        Environment.SetEnvironmentVariable("GALDELIO_TWITTER_TIMELINE", Nothing)
        File.Delete(timeline)
    End Sub

End Class

''' <summary>
''' The recorder's work in an application domain of its own, as RecorderRun's, with a multi-channel licence's
''' features.
''' </summary>
Public Class CaptureRun
    Inherits RecorderRun

    Public Overrides Sub Start(logId As Integer, connStr As String)
        ' The endpoints on ports of their own, away from other test runs' logs of the same number.
        CommsManager.BasePort = FreePort() - 3 * logId
        ' The recorder runs on a pool task kept in mRecording, so Start returns at once, with the
        ' multi-channel features the DAB, EPG and Twitter capture need.
        mRecording = Task.Run(Function() ModMain.RecordLog(logId, 3000, connStr, New LicenseFeatures With {.ProductType = ProductTypeEnum.MultiChannelPlatform}))
    End Sub

End Class
