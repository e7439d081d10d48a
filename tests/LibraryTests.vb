Imports System.IO
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' The library jobs that no program calls: the Log status tile (007), LoggingCompiler and Catalogue.Filter,
''' against the SQL Server stand-in that .ci/run starts.
''' </summary>
Public Class LibraryTests

    Private Shared Function AddLog() As Integer
        ' SCOPE_IDENTITY returns the new Log row's ID, so each test works on a log of its own and
        ' never sees another test's rows.
        Return CInt(Execute("USE MyriadLogging;INSERT INTO [Log] ([Name],[RequestedState]) VALUES ('Studio',1);SELECT SCOPE_IDENTITY()"))
    End Function

    Private Shared Sub AddNowPlaying(logId As Integer, startUtc As Date, title As String, artist As String, description As String)
        ' Each item lasts three seconds from startUtc, and Insert must report success.
        Assert.True(New [Event](ConnStr) With {.LogId = logId, .Type = [Event].EventTypeEnum.Metadata, .SubType = [Event].EventSubTypeEnum.NowPlaying,
                    .StartTimeUTC = startUtc, .EndTimeUTC = startUtc.AddSeconds(3), .Title = title, .Artist = artist, .Description = description}.Insert)
    End Sub

    <Fact>
    Public Sub LogTileShowsALateFileAndTheLatestNowPlaying()
        Dim id = AddLog()
        ' The value -1 is True as a VB number, which switches now-playing display on for this log.
        Execute("USE MyriadLogging;INSERT INTO [LogSettings] ([LogId],[Name],[Value]) VALUES (@p0,'NowPlayingMetadata.Enabled','-1')", id)
        Dim lastEnd = Date.UtcNow.AddMinutes(-10)
        ' The last segment ended ten minutes ago, which the tile is expected to show as a late
        ' file.
        Execute("USE MyriadLogging;INSERT INTO [Segment] ([LogID],[Filename],[StartTime],[EndTime]) VALUES (@p0,'a.wav',@p1,@p2)", id, lastEnd.AddMinutes(-1), lastEnd)
        AddNowPlaying(id, lastEnd.AddMinutes(-2), "Song", "Band", "Now Playing")

        Using form As New Form, tile As New Log
            form.Controls.Add(tile)
            form.Show()
            tile.LogInfo = New LogStateInfo With {.Log = New LogConnectionInfo With {.SQLConnection = ConnStr, .DatabaseID = id, .LogName = "Studio"}}
            Dim check = Sub()
                            ' The check pumps the form's message loop while it waits instead of
                            ' blocking on the task. Wait then rethrows any exception the task
                            ' ended with.
                            Dim t = tile.CheckLog
                            Do Until t.IsCompleted
                                Application.DoEvents()
                            Loop
                            t.Wait()
                        End Sub
            check()
            Assert.Equal(Log.StateEnum.LateFile, tile.State)
            ' The time shown is the last segment's end in local time, as hours and minutes.
            Assert.Equal(lastEnd.ToLocalTime.ToString("HH:mm"), tile.Controls("lblLastFile").Text)
            ' Title and Artist are shown together as "Title by Artist".
            Assert.Equal("Song by Band", tile.Controls("lblNowPlaying").Text)

            ' A newer item without Title and Artist shows its description.
            AddNowPlaying(id, lastEnd.AddMinutes(-1), Nothing, Nothing, "Other Song")
            ' The second item starts one minute before the end, later than the first one's two
            ' minutes, so it counts as the latest.
            check()
            Assert.Equal("Other Song", tile.Controls("lblNowPlaying").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CompilerJoinsTwoSegmentsWithACueFile()
        Dim id = AddLog()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        ' The range is six seconds long and is filled by two three-second segments.
        Dim range As New CompilationTimeRange With {.StartTimeUtc = New Date(2024, 5, 1, 10, 0, 0, DateTimeKind.Utc), .EndTimeUtc = New Date(2024, 5, 1, 10, 0, 6, DateTimeKind.Utc), .Source = "Studio"}
        Dim compiler As New LoggingCompiler With {.TempFilename = Path.Combine(folder, "out.wav"), .OutputFilename = Path.Combine(folder, "Out.wav"), .CreateCueFile = True,
            .StartTimeUtc = range.StartTimeUtc, .EndTimeUtc = range.EndTimeUtc,
            .LogInfo = New LogConnectionInfo With {.SQLConnection = ConnStr, .DatabaseID = id, .LogName = "studio"}}
        ' The output is 44100 Hz stereo while the segments below are 48000 Hz, so the compiler has
        ' to resample.
        compiler.Initialise(44100, 2)
        For i = 0 To 1
            Dim segment = Path.Combine(folder, $"segment{i}.wav")
            Using writer As New WaveFileWriter(segment, New WaveFormat(48000, 16, 2))
                ' Three seconds × 48000 frames × 4 bytes per stereo 16-bit frame gives 576000
                ' bytes of silence.
                writer.Write(New Byte(3 * 48000 * 4 - 1) {}, 0, 3 * 48000 * 4)
            End Using
            ' With i at 0 and 1, the segments start at 0 s and 3 s into the range.
            Dim startUtc = range.StartTimeUtc.AddSeconds(3 * i)
            compiler.Items.Add(New LoggingCompiler.CompilationItem With {.TimeRange = range,
                .CompileEngineItem = New EngineItem With {.Filename = segment, .StartTimeUTC = startUtc, .EndTimeUTC = startUtc.AddSeconds(3)}})
            AddNowPlaying(id, startUtc, $"Song {i}", "Band", "Now Playing")
        Next

        Dim reportAtEnd As String = Nothing
        ' The report captured when ExportCompleted fires must equal the final one, so the report
        ' is complete by the time that event is raised.
        AddHandler compiler.ExportCompleted, Sub(sender, e) reportAtEnd = compiler.CompilationReport
        Assert.True(compiler.Run)

        Using reader As New WaveFileReader(compiler.TempFilename)
            Assert.Equal(44100, reader.WaveFormat.SampleRate)
            ' Two segments of three seconds each make six seconds, with 0.1 s of leeway either
            ' way.
            Assert.InRange(reader.TotalTime.TotalSeconds, 5.9, 6.1)
        End Using
        Dim cue = File.ReadAllText(Path.Combine(folder, "out.cue"))
        Assert.Contains("TITLE Song 0", cue)
        ' The second song begins three seconds into the compiled file.
        Assert.Contains("START 00:00:03", cue)
        Assert.Contains("TITLE Song 1", cue)
        Assert.Contains("Studio", compiler.CompilationReport)
        Assert.EndsWith("</html>", compiler.CompilationReport)
        Assert.Equal(compiler.CompilationReport, reportAtEnd)
        compiler.Terminate()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub CompilerThatFailsLetsStopAsyncReturn()
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N"))).FullName
        ' Without LogInfo the report can't be built, so Run fails.
        Using compiler As New LoggingCompiler With {.TempFilename = Path.Combine(folder, "out.wav")}
            compiler.Initialise(44100, 2)
            ' Run throws here instead of returning False.
            Assert.ThrowsAny(Of Exception)(Function() compiler.Run)
            ' After the failure, StopAsync must still complete within 5 s.
            Assert.True(compiler.StopAsync.Wait(5000))
            compiler.Terminate()
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub CatalogueFilterDropsAnEntryWhoseLogIsMissing()
        Dim id = AddLog()
        Dim cat As New Catalogue
        cat.Items.Add(New Catalogue.CatalogueEntry(id, "Studio", ConnStr))
        ' An ID a million above a fresh one has no log row, so this entry points at a log that
        ' doesn't exist.
        cat.Items.Add(New Catalogue.CatalogueEntry(id + 1000000, "Gone", ConnStr))
        ' Filter returns text naming the entries it dropped, and it removes them from Items.
        Assert.Contains("Gone", cat.Filter())
        Assert.Equal("Studio", Assert.Single(cat.Items).Name)
    End Sub

End Class
