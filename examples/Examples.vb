Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

''' <summary>
''' One short example for each library job that no program calls: the Log status tiles (007),
''' LoggingCompiler and Catalogue.Filter. The SQL connection is read from the registry, as the
''' programs read it.
''' </summary>
Module Examples

    ''' <summary>
    ''' The first argument picks the job, in any letter case, and no argument shows the usage. The
    ''' tiles and compile jobs return 0 when they finish, filter returns its own code, and the usage
    ''' returns 1.
    ''' </summary>
    Function Main(args As String()) As Integer
        Select Case If(args.Length > 0, args(0).ToLower, "")
            Case "tiles"
                ShowTiles()
            Case "compile"
                If args.Length < 5 Then Return Usage()
                ' A start time with no zone is taken as UTC, and one with an offset is converted
                ' to UTC. A date that cannot be parsed throws out of Main. Every argument from the
                ' fifth on is a segment, so at least one segment is needed.
                Compile(CInt(args(1)), Date.Parse(args(2), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal), args(3), args.Skip(4).ToArray)
            Case "filter"
                If args.Length < 2 Then Return Usage()
                Return FilterCatalogue(args(1))
            Case Else
                Return Usage()
        End Select
        Return 0
    End Function

    Private Function Usage() As Integer
        Console.WriteLine("GaldeLioExamples tiles | compile <log ID> <start UTC> <out.wav> <segment>... | filter <file.cat>")
        Return 1
    End Function

    Private Function ConnectionString() As String
        Dim settings As New SQLConnSettings
        ' The registry key is read again on each call. ShowTiles reads it once and gives the same
        ' string to every tile.
        settings.ReadSettings(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\GaldeLio\Myriad Logging v5\Server")
        Return settings.AdvancedSettingsString
    End Function

    Private Function LogName(logId As Integer) As String
        Using conn As New SqlConnection(ConnectionString), cmd As New SqlCommand("USE MyriadLogging;SELECT [Name] FROM [Log] WHERE [ID] = @ID", conn)
            conn.Open()
            cmd.Parameters.AddWithValue("@ID", logId)
            ' Concatenating with an empty string turns a missing row into an empty name instead of
            ' Nothing.
            Return cmd.ExecuteScalar & ""
        End Using
    End Function

    ''' <summary>
    ''' A window with a status tile for each log of the database, checked every 10 seconds.
    ''' </summary>
    Private Sub ShowTiles()
        Dim form As New Form With {.Text = "Logs", .Width = 600, .Height = 400}
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True}
        form.Controls.Add(panel)
        Dim tiles As New List(Of Log)
        Dim connection = ConnectionString()
        ' Only logs whose RequestedState is not 2 get a tile, listed by name in the top-down
        ' panel.
        Using conn As New SqlConnection(connection), cmd As New SqlCommand("USE MyriadLogging;SELECT [ID],[Name] FROM [Log] WHERE [RequestedState] <> 2 ORDER BY [Name]", conn)
            conn.Open()
            Using reader = cmd.ExecuteReader
                While reader.Read
                    Dim tile As New Log
                    panel.Controls.Add(tile)
                    tile.LogInfo = New LogStateInfo With {.Log = New LogConnectionInfo With {.SQLConnection = connection, .DatabaseID = reader("ID"), .LogName = reader("Name") & ""}}
                    tiles.Add(tile)
                End While
            End Using
        End Using
        ' This is a Windows Forms timer, so its ticks run on the UI thread and only once
        ' Application.Run has started the message loop.
        Dim timer As New Timer With {.Interval = 10000, .Enabled = True}
        AddHandler timer.Tick, Sub() tiles.ForEach(Sub(t) t.CheckLog())
        ' Checking on Shown fills the tiles at once instead of after the first 10-second tick.
        AddHandler form.Shown, Sub() tiles.ForEach(Sub(t) t.CheckLog())
        Application.Run(form)
    End Sub

    ''' <summary>
    ''' Joins a log's segments, one after the other from the start time, into one WAV, with a .cue
    ''' file of the log's Now Playing items and the HTML report beside it.
    ''' </summary>
    Private Sub Compile(logId As Integer, startUtc As Date, output As String, segments As String())
        Dim name = LogName(logId)
        ' The range starts empty, with its end equal to its start, and each segment moves the end
        ' on by its duration.
        Dim range As New CompilationTimeRange With {.StartTimeUtc = startUtc, .EndTimeUtc = startUtc, .Source = name}
        Dim compiler As New LoggingCompiler With {.TempFilename = Path.ChangeExtension(output, ".tmp"), .OutputFilename = output, .CreateCueFile = True,
            .LogInfo = New LogConnectionInfo With {.SQLConnection = ConnectionString(), .DatabaseID = logId, .LogName = name}}
        compiler.Initialise(44100, 2)
        For Each segment In segments
            ' Files ending in .opus, in any case, get the Opus reader, and every other file gets
            ' the Nct reader. A segment that cannot be opened stops the job before the compiler
            ' runs.
            Dim reader As ILoggingAudioReader = If(segment.ToLower.EndsWith(".opus"), New OpusAudioReader, New NctAudioReader)
            If reader.OpenFile(segment) <> 0 Then Throw New IOException("Cannot read " & segment)
            ' Segments are laid end to end. With segments of 10 s and 20 s, the items span start
            ' to start+10 s and start+10 s to start+30 s, and the range ends at start+30 s.
            Dim item As New EngineItem With {.Filename = segment, .StartTimeUTC = range.EndTimeUtc, .EndTimeUTC = range.EndTimeUtc + reader.Duration}
            reader.CloseFile()
            range.EndTimeUtc = item.EndTimeUTC
            compiler.Items.Add(New LoggingCompiler.CompilationItem With {.TimeRange = range, .CompileEngineItem = item})
        Next
        compiler.StartTimeUtc = range.StartTimeUtc
        compiler.EndTimeUtc = range.EndTimeUtc

        compiler.Run()
        ' Run writes the audio to TempFilename, which is the output path with .tmp, and the copy
        ' then overwrites the output.
        File.Copy(compiler.TempFilename, output, True)
        File.WriteAllText(Path.ChangeExtension(output, ".html"), compiler.CompilationReport)
        ' The two-argument If prints the cue file unless CueFile is Nothing.
        Console.WriteLine($"{output}: {compiler.GetProgress} s; cue file: {If(compiler.CueFile, "none (no Now Playing items)")}")
        compiler.Terminate()
    End Sub

    ''' <summary>
    ''' Lists the entries of a catalogue whose log can be reached.
    ''' </summary>
    Private Function FilterCatalogue(file As String) As Integer
        Dim catalogue As New Catalogue
        If Not catalogue.Read(file) Then
            Console.WriteLine("Cannot read " & file)
            Return 1
        End If
        ' The count is taken before Filter, so the difference is what Filter removed. For example,
        ' 12 entries with 9 left prints "3 of 12 entries dropped".
        Dim count = catalogue.Items.Count
        catalogue.Filter()
        For Each entry In catalogue.Items
            Console.WriteLine($"{entry.ID} {entry.Name}")
        Next
        Console.WriteLine($"{count - catalogue.Items.Count} of {count} entries dropped")
        Return 0
    End Function

End Module
