Imports System.Collections.Concurrent
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports PSqAUDIOCOMPRESS2Lib
Imports PSqAUDIOFILE2Lib


Imports System.Runtime.InteropServices
Imports System.Timers


''' <summary>
''' Writes each item's audio in order into one WAV at TempFilename. Call Initialise, fill Items,
''' call Run, then Terminate.
''' </summary>
Public Class LoggingCompiler
    Implements IDisposable

#Region "Types"

    Private Class CueFileItem
        Public Property Index As Integer
        Public Property TypeString As String
        Public Property Title As String
        Public Property Artists As String
        Public Property StartTime As TimeSpan
        Public Property EndTime As TimeSpan
        Public Property EngineItem As EngineItem
    End Class

    ''' <summary>
    ''' Items that share one TimeRange object form one row of the report, which matches them by
    ''' reference.
    ''' </summary>
    Public Class CompilationItem
        Public TimeRange As New CompilationTimeRange
        Public Information As String
        Public CompileEngineItem As EngineItem
        Public DidCompile As Boolean
        Public SecondsCompiled As Double
    End Class

#End Region


    Public Event OnError(sender As Object, e As ProgressEventArgs)
    Public Event ProgressUpdate(ByVal sender As Object, ByVal e As ProgressEventArgs)
    Public Class ProgressEventArgs
        Inherits EventArgs
        Public Info As String
        Public SecondsProcessed As ULong

        Sub New(ByRef information As String, ByVal seconds As ULong)
            Me.Info = information
            Me.SecondsProcessed = seconds
        End Sub

    End Class

    Public Event ItemCompleted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ExportStarted(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ExportCompleted(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Gets or sets the output report of the compilation process.
    ''' </summary>
    Public Property CompilationReport As String

    ''' <summary>
    ''' Gets or sets the list of items to be compiled.
    ''' </summary>
    Public Property Items As List(Of CompilationItem)

    ''' <summary>
    ''' Gets or sets the output filename.
    ''' </summary>
    Public Property OutputFilename As String

    ''' <summary>
    ''' Gets or sets the temp filename.
    ''' </summary>
    Public Property TempFilename As String

    ''' <summary>
    ''' Gets or sets the temp WAV filename.
    ''' </summary>
    Public Property TempWavFilename As String

    ''' <summary>
    ''' Gets or sets the output format.
    ''' </summary>
    Public Property OutputFormat As LoggingAudioFormat

    ''' <summary>
    ''' Gets or set a Boolean that specifies whether the process has been cancelled.
    ''' </summary>
    Public Property Cancelled As Boolean

    ''' <summary>
    ''' Gets or set the number of items that have been completed.
    ''' </summary>
    Public Property CompletedItems As Integer

    ''' <summary>
    ''' Gets or sets the <see cref="LogConnectionInfo" /> for the log.
    ''' </summary>
    Public Property LogInfo As LogConnectionInfo

    ''' <summary>
    ''' Defines whether the preview version of the audio file should be used,
    ''' if available.
    ''' </summary>
    Public Property UsePreviewAudio As Boolean

    ''' <summary>
    ''' Gets or sets a Boolean value indicating whether a CUE file should be
    ''' created, detailing the NOW event data with the time of each item
    ''' relative to the start of the compiled file.
    ''' </summary>
    Public Property CreateCueFile As Boolean

    ''' <summary>
    ''' Gets the created CUE filename, if <see cref="CreateCueFile" />
    ''' is set and compilation was successful. Otherwise returns null.
    ''' </summary>
    Public ReadOnly Property CueFile As String

    ''' <summary>
    ''' Gets or sets the start time required for the output file.
    ''' </summary>
    Public Property StartTimeUtc As DateTime

    ''' <summary>
    ''' Gets or sets the end time required for the output file.
    ''' </summary>
    Public Property EndTimeUtc As DateTime

    ''' <summary>
    ''' Must run after TempFilename is set and before items are added, since it creates that file
    ''' and replaces Items with an empty list. Returns True or throws.
    ''' </summary>
    Public Function Initialise(ByVal outputFrequency As Integer, ByVal outputChannels As Integer) As Boolean
        mOutputFrequency = outputFrequency
        mOutputChannels = outputChannels

        Items = New List(Of CompilationItem)
        Try
            mNCTDest = New PSqAUDIOFILE2Lib.AudioFile2
            mNCTDest.SetFormatArray(mOutputFrequency, mOutputChannels)
            mNCTDest.SetFormatPCM(outputFrequency, outputChannels, PSqAUDIOFILE2Lib.BitsPerSampleConstants.BPS_16_BIT)
            mNCTDest.CreateFile(TempFilename, PSqAUDIOFILE2Lib.FormatTypeConstants.WAV)

            ' 22/01/15 Fixed version 5.x
            mNCTDest.SetFormatArray(mOutputFrequency, mOutputChannels)

            mNCTCompress = New AudioCompress2

            ' A Status of 0 is taken as failure to create the file.
            If mNCTDest.Status = 0 Then
                Throw New IOException("Could not create the destination file.")
            End If

        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes both temp files, so the output must be taken from them before this is called. Delete
    ''' failures are ignored, so a missing file does not stop the reset.
    ''' </summary>
    Public Function Terminate() As Boolean
        Try
            If mNCTDest IsNot Nothing Then
                mNCTDest.CloseFile()
            End If
            mNCTDest = Nothing

            Try
                My.Computer.FileSystem.DeleteFile(TempFilename)
            Catch ex As Exception
            End Try

            Try
                My.Computer.FileSystem.DeleteFile(TempWavFilename)
            Catch ex As Exception
            End Try

            mSecondsWritten = 0

        Catch ex As Exception
            Throw
        End Try

        Return True

    End Function

    ''' <summary>
    ''' CULng rounds the fractional seconds to a whole number.
    ''' </summary>
    Public Function GetProgress() As ULong
        Return CULng(mSecondsWritten)
    End Function

    ''' <summary>
    ''' Executes the compilation logic.
    ''' </summary>
    Public Function Run() As Boolean
        ' 23/01/15 Up the byte array size times 3 (= 1 second at 48 KHz), otherwise the
        ' bitrate of the output file is set (CBR 256 kb/s) and the audio is compiled
        ' FAST, but the last ~14% of the file is actually silence. This happened when
        ' the total length of source audio was 79% of the elapsed time. Shoiuldn't be
        ' more than 20% of the time because compilation cannot be parallelised.
        Dim btSource(47999) As Short
        ' Run reads this field, not the Cancelled property. The event stays reset until the end of
        ' Run, where it is set again so StopAsync can return.
        mbCancelled = False

        ' Initialise the manual reset event so that StopAsync waits on it.
        mEvent.Reset()
        Dim opf As ILoggingAudioReader = Nothing
        Try

            Me.CompletedItems = 0

            Dim dCompiled As Double
            Dim item As CompilationItem

            'Calculate total duration of all events to export
            Dim totalTimeCompiled As TimeSpan '## When all items are done, this should be equal to the log duration.

            Dim iOffset As Integer

            RaiseEvent ExportStarted(Me, EventArgs.Empty)

            ' Each item's end time is rounded up to the next whole second and written back to its
            ' EngineItem before anything is compiled, so GetNowPlayingItems later sees the rounded
            ' ends. For example, 10.3 s becomes 11 s. The sum of these lengths is where the whole run
            ' stops writing.
            For Each citem In Me.Items
                Dim tgtItemDuration As TimeSpan = citem.CompileEngineItem.EndTimeUTC - citem.CompileEngineItem.StartTimeUTC
                Dim truncate As Boolean = citem.CompileEngineItem.FileOffset > TimeSpan.Zero
                Dim lDuration As Long = tgtItemDuration.Ticks
                If tgtItemDuration.Ticks Mod TimeSpan.TicksPerSecond > 0 Then
                    Dim adjustUp As Long = TimeSpan.TicksPerSecond - tgtItemDuration.Ticks Mod TimeSpan.TicksPerSecond
                    lDuration = TimeSpan.FromTicks(tgtItemDuration.Ticks + adjustUp).Ticks
                    citem.CompileEngineItem.EndTimeUTC = citem.CompileEngineItem.StartTimeUTC + TimeSpan.FromTicks(lDuration)
                End If
                ' A zero or negative duration adds nothing to the total. A negative remainder from Mod
                ' never triggers the rounding above.
                If lDuration > 0 Then
                    totalTimeCompiled += TimeSpan.FromTicks(lDuration)
                End If
            Next

            For i = 0 To Me.Items.Count - 1
                item = Me.Items(i)

                dCompiled = 0

                'Sept 16 If compiled logs exist, look to preview file first
                Dim dsource As String = ""
                Dim status As Integer = -1
                ' The preview file is tried only when it is asked for and present. If it will not
                ' open, the main filename is tried instead.
                If UsePreviewAudio AndAlso CheckFileExists(item.CompileEngineItem.PreviewFilename) Then

                    ' The reader is chosen by extension, ignoring case. Anything not ending in .opus
                    ' goes to NctAudioReader.
                    If item.CompileEngineItem.PreviewFilename.ToLower.EndsWith(".opus") Then
                        opf = New OpusAudioReader
                    Else
                        opf = New NctAudioReader
                    End If

                    dsource = item.CompileEngineItem.PreviewFilename
                    status = opf.OpenFile(dsource)

                    If status <> 0 Then
                        dsource = item.CompileEngineItem.Filename
                        status = opf.OpenFile(dsource)
                    End If
                Else
                    If item.CompileEngineItem.Filename.ToLower.EndsWith(".opus") Then
                        opf = New OpusAudioReader
                    Else
                        opf = New NctAudioReader
                    End If

                    dsource = item.CompileEngineItem.Filename
                    status = opf.OpenFile(dsource)
                End If

                ' A file that cannot be opened adds no audio. The shortfall shows in the report as
                ' missing audio, along with this message.
                If status <> 0 Then
                    item.DidCompile = False
                    item.Information = "Could not open file " & dsource
                    Continue For
                End If

                'The file has been opened, now reset all the buffers
                mNCTCompress.SetFormatArray(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, PSqAUDIOCOMPRESS2Lib.ChannelsConstants.STEREO)
                mNCTCompress.SetFormatPCM(mOutputFrequency, mOutputChannels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
                mNCTCompress.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)

                'If no file offset then there shouldn't be an offset based on start/end times
                If item.CompileEngineItem.FileOffset > TimeSpan.Zero Then

                    ' FileOffset in seconds, scaled by the reader's Frequency for the seek. For
                    ' example, 2.5 s at 48000 Hz seeks to 120000. An offset at or past the file's end
                    ' skips the item.
                    Dim dStartPos = item.CompileEngineItem.FileOffset.Ticks / TimeSpan.TicksPerSecond
                    If dStartPos >= opf.Duration.TotalSeconds Then
                        opf.CloseFile()
                        item.DidCompile = False
                        item.Information = "File " & dsource & " starts before the required time."
                        Continue For
                    End If
                    opf.SeekFile(CLng(dStartPos * opf.Frequency))

                End If
                ' Records where this item's audio begins in the output, taken from the seconds written
                ' before it.
                item.TimeRange.PositionInFile = TimeSpan.FromSeconds(mSecondsWritten)
                Dim bytesRead As Integer
                bytesRead = opf.ReadFile(btSource, iOffset)

                Do While bytesRead > 0
                    ' bytesRead counts Short samples here, as the copy of bytesRead * 2 bytes shows.
                    ' Only that many are passed on, so a short last read carries no stale tail.
                    Dim btSourceCopy(bytesRead - 1) As Short
                    Buffer.BlockCopy(btSource, 0, btSourceCopy, 0, bytesRead * 2)

                    ' Compress the byte data
                    Dim Arr As Array = mNCTCompress.EncodeArray(btSourceCopy)

                    ' ...the Arr array is now encoded.

                    ' The encoded data is an array of bytes.
                    Dim btBytes As Byte() = DirectCast(Arr, Byte())
                    Dim btSourceBytes(CInt(btBytes.Length / 2 - 1)) As Short
                    ' Now change the array of bytes into a fixed size array of shorts.
                    Buffer.BlockCopy(btBytes, 0, btSourceBytes, 0, btBytes.Length)

                    ' The nct.AudioFile2 does require a multiple of 2 size of written data.

                    ' We must write the array as appended onto the existing file data.
                    mNCTDest.WriteFile(btSourceBytes)

                    ' ??? If we send a byte array of <size> 10000 then the AudioFile gobbles it up and the audio length is gradually added.
                    ' If we send a byte array of < size> 20000 then the AudioFile gobbles it up but the audio length is increased by twice as much.
                    ' Instead (same as in compile version 4) the actual number of bytes read must be added to the end so that the Audio File
                    ' does not increase in size.
                    mSecondsWritten = TimeSpan.FromMilliseconds(mNCTDest.Duration).TotalSeconds

                    ' The division by 2 treats the data as two channels. For example, 96000 shorts at
                    ' 48000 Hz adds 1 second.
                    item.SecondsCompiled += btSourceBytes.Count / 2 / mNCTDest.Frequency

                    ' Reports the total seconds in the output, not this item's seconds.
                    RaiseEvent ProgressUpdate(Me, New ProgressEventArgs(dsource, CULng(mSecondsWritten)))

                    If mbCancelled Then
                        item.DidCompile = True
                        item.Information = "This item may have been truncated as the Compilation was cancelled."
                        Exit Do
                    End If

                    '###################################################################################################
                    '### This is where we implement the intelligence of the method to truncate items if they're too long.
                    '### Note: We always compile at least one second of the item, but once the item length\s is matched
                    '### we can stop adding more audio.
                    dCompiled += ModCommon.GetAudioBufferDuration(bytesRead * 2, 48000, 2).TotalSeconds
                    ' This limit is for the whole run, not for this item. Once the output reaches the
                    ' summed item lengths, the remaining buffers and items stop early. The check runs
                    ' after a buffer is written, so each opened item gets at least one buffer.
                    If TimeSpan.FromSeconds(mSecondsWritten) >= totalTimeCompiled Then
                        'We have compiled ENOUGH.
                        Exit Do
                    Else
                        ' Only truncated items stop at their own AudioLength. Others run to the end of
                        ' the source file unless the run limit is reached first.
                        If item.CompileEngineItem.IsTruncated Then
                            If dCompiled >= item.CompileEngineItem.AudioLength.TotalSeconds Then
                                Exit Do
                            End If
                        End If
                        'Keep compiling
                    End If
                    'End of new intelligence
                    '###################################################################################################

                    '###################################################################################################
                    '### This is the normal read and compile logic.
                    'Read the nct file and write it to the destination file.
                    '## 18/1/2019 Zero the btSource array here. This should allow the last buffer
                    '## to be less than the buffer size and NOT pad with silence.
                    '## This is covered by the new intelligence code above and ensures that
                    '## the audio is truncated correctly.
                    Array.Clear(btSource, 0, btSource.Length)
                    bytesRead = opf.ReadFile(btSource, iOffset)
                    '###################################################################################################

                Loop

                opf.CloseFile()
                opf.Close()

                ' Leaving here skips the reset below, so the cancelled item keeps its truncation
                ' warning and is not counted in CompletedItems.
                If mbCancelled Then Exit For

                item.Information = ""
                item.DidCompile = True

                Me.CompletedItems += 1
                RaiseEvent ItemCompleted(Me, EventArgs.Empty)
            Next i

            'Finally, close the remaining object handles.
            mNCTDest.CloseFile()

            ' 15 Jan 2020 Don't always create a CUE file.
            If mbCancelled OrElse Not CreateCueFile Then
                ' No cue file is written after a cancel or when none was requested.
                _CueFile = Nothing
            Else
                Dim nowPlayingItems = GetNowPlayingItems()
                If nowPlayingItems.Count > 0 Then
                    Try
                        ' The cue file sits beside TempFilename with the same base name, so log.tmp
                        ' gives log.cue. A failure here is reported through OnError and does not fail
                        ' the run.
                        _CueFile = IO.Path.Combine(My.Computer.FileSystem.GetParentPath(TempFilename), IO.Path.GetFileNameWithoutExtension(TempFilename) & ".cue")
                        WriteCueFile(_CueFile, nowPlayingItems)
                    Catch ex As Exception
                        RaiseEvent OnError(Me, New ProgressEventArgs("Error creating CUE file: " & ex.Message, 0UL))
                    End Try

                End If
            End If

            ' 04 Nov 2020 Generate the final report on the compilation run.
            Me.CompilationReport = GenerateCompilationReport()

            RaiseEvent ExportCompleted(Me, EventArgs.Empty)
        Finally
            ' A reader left open by an exception is closed, and the RESUME event is set.
            opf?.CloseFile()
            mEvent.Set()
        End Try

        Return True

    End Function

    Private mTempFiles As New List(Of String)
    Private mOutputFilename As String = ""
    Private mSecondsWritten As Double
    Private mbCancelled As Boolean
    Private mEvent As New System.Threading.ManualResetEvent(True)
    Private mOutputFrequency As Integer
    Private mOutputChannels As Integer
    Private mNCTDest As PSqAUDIOFILE2Lib.AudioFile2
    Private mNCTCompress As PSqAUDIOCOMPRESS2Lib.AudioCompress2
    Public Function GetNowPlayingItems() As List(Of [Event])
        Dim DebugMode As DebugMode = DebugMode.Normal
        EnterMethod2(DebugMode, "", "GetNowPlayingItems")

        Dim rv As New List(Of [Event])
        Try

            ' Errors here are logged and swallowed, leaving whatever rows were read, possibly
            ' none.
            Using cn As New SqlConnection(LogInfo.SQLConnection)
                cn.Open()
                Dim dbVersion As Single = ModCommon.ReadDatabaseVersion(cn)
                Dim sql As String = "SELECT * FROM [Events] WHERE [Type] = @Type AND [SubType] = @SubType"
                ' Selects Now Playing events that overlap the range, not only those inside it.
                ' Times are sent as fixed-format text and converted to datetime2 on the server.
                sql &= " AND [StartTime] < CONVERT(datetime2,@EndTime)"
                sql &= " AND [EndTime] > CONVERT(datetime2,@StartTime)"
                sql &= " AND [LogID] = @LogID"
                sql &= " ORDER BY [StartTime]"
                Using cm As New SqlCommand(sql, cn)
                    cm.Parameters.AddWithValue("@Type", Val([Event].EventTypeEnum.Metadata))
                    cm.Parameters.AddWithValue("@SubType", Val([Event].EventSubTypeEnum.NowPlaying))
                    cm.Parameters.AddWithValue("@EndTime", ToFixedFormat(Me.EndTimeUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    cm.Parameters.AddWithValue("@StartTime", ToFixedFormat(Me.StartTimeUtc, DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
                    cm.Parameters.AddWithValue("@LogID", LogInfo.DatabaseID)
                    Using rs As SqlDataReader = cm.ExecuteReaderRetry(5, 250)
                        While rs.Read
                            Dim ev As New [Event](Nothing)
                            With ev
                                .StartTimeUTC = CDate(rs("StartTime"))
                                .EndTimeUTC = rs("EndTime")
                                .Description = rs("Description") & ""
                                ' Title and Artist columns are read only from database version
                                ' 5.64 onward. Older rows rely on the Description split below.
                                If dbVersion >= 5.64F Then
                                    .Title = rs("Title") & ""
                                    .Artist = rs("Artist") & ""
                                End If
                                .Type = CInt(rs("Type"))
                                .SubType = CInt(rs("SubType"))
                                .Source = CInt(rs("Source") & "")
                            End With
                            rv.Add(ev)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            AppendException2(ex)
        End Try
        'Strip out duplicate Now Playing items. Basically, if the next record in the
        'list has the same Title and/or Artist, ignore it, and maybe adjust the duration
        'of the previous record. Not sure how accurate this version of the logic will be,
        'but let's start with that.
        If rv.Count = 0 Then
            Return rv
        End If
        For Each evt In rv
            ' A Description of the form "Title by Artist" is split at the last " by ", so "Me by
            ' Me by Band" gives Title "Me by Me" and Artist "Band".
            If evt.Title = "" AndAlso evt.Artist = "" AndAlso evt.Description Like "* by *" Then
                Dim pos As Integer = evt.Description.LastIndexOf(" by ")
                If pos > -1 Then
                    evt.Title = evt.Description.Substring(0, pos)
                    evt.Artist = evt.Description.Substring(pos + " by ".Length)
                Else
                    evt.Title = evt.Description
                End If
            End If
        Next
        Dim ePrev As [Event] = Nothing
        Dim rv2 As New List(Of [Event])
        ' Each compiled item takes the first Now Playing event overlapping it. An event that is
        ' the same object as the previous entry is skipped, so consecutive items inside one song
        ' give one cue entry.
        For Each item In Items
            If item.DidCompile Then
                Dim evt As [Event] = (From q As [Event] In rv
                                     Where q.StartTimeUTC < item.CompileEngineItem.EndTimeUTC AndAlso q.EndTimeUTC > item.CompileEngineItem.StartTimeUTC).FirstOrDefault
                If evt IsNot Nothing AndAlso Not Object.ReferenceEquals(ePrev, evt) Then
                    Dim evtNext As New [Event](Nothing)
                    Dim title As String
                    If evt.Title > "" Then
                        title = evt.Title
                    Else
                        title = evt.Description
                    End If
                    ' Offsets are measured from the requested StartTimeUtc, not from the compiled
                    ' audio. They are clamped to start at zero, not before the previous song's
                    ' end, and not past the range length.
                    Dim startOffset As TimeSpan = evt.StartTimeUTC - StartTimeUtc
                    ' These are the times of the END event expressed relative to the start of compilation range.
                    ' This is not STRICTLY accurate, as the end of the audio in an event may not encapsulate the end of the audio in the event.
                    Dim endOffset As TimeSpan = (startOffset + (evt.EndTimeUTC - evt.StartTimeUTC)).Value
                    If startOffset < TimeSpan.Zero Then
                        startOffset = TimeSpan.Zero
                    End If
                    If ePrev IsNot Nothing Then
                        If startOffset < ePrev.EndTimeUTC - StartTimeUtc Then
                            startOffset = (ePrev.EndTimeUTC - StartTimeUtc).Value
                        End If
                    End If
                    If endOffset > EndTimeUtc - StartTimeUtc Then
                        endOffset = EndTimeUtc - StartTimeUtc
                    End If

                    evtNext.Title = title
                    evtNext.Artist = evt.Artist
                    ' WriteCueFile uses only the time of day of these values, so the date part is
                    ' just today's date. Offsets of 24 hours or more wrap around.
                    evtNext.StartTimeUTC = Now.Date.Add(startOffset)
                    evtNext.EndTimeUTC = Now.Date.Add(endOffset)
                    rv2.Add(evtNext)
                    ePrev = evt
                End If
            End If
        Next
        Return rv2
    End Function

    ''' <summary>
    ''' Writes one block per event, numbered from 1, with ITEM, TITLE, ARTISTS, START and END lines
    ''' followed by two empty lines. CueFile is set on success and cleared before rethrowing on
    ''' failure.
    ''' </summary>
    Public Sub WriteCueFile(path As String, items As List(Of [Event]))
        Dim sb As New StringBuilder
        Dim i As Integer = 1
        For Each evt In items
            sb.AppendLine($"ITEM {i}")
            sb.AppendLine($"TITLE {evt.Title}")
            sb.AppendLine($"ARTISTS {evt.Artist}")
            sb.AppendLine($"START {evt.StartTimeUTC.TimeOfDay}")
            sb.AppendLine($"END {evt.EndTimeUTC.Value.TimeOfDay}")
            sb.AppendLine(Environment.NewLine)
            i += 1
        Next

        Try
            File.WriteAllText(path, sb.ToString)
            _CueFile = path
        Catch ex As Exception
            _CueFile = Nothing
            Throw
        Finally
            ExitMethod2(DebugMode.Normal, "", "WriteCueFile")
        End Try
    End Sub

    Private Function GetDateForReport(ByVal tr As CompilationTimeRange) As String
        Dim ci = System.Globalization.CultureInfo.CurrentCulture

        ' Only the day of year of the UTC times is compared. A differing day shows a range of
        ' local dates.
        If tr.EndTimeUtc.DayOfYear = tr.StartTimeUtc.DayOfYear Then
            Return tr.StartTimeUtc.ToLocalTime.ToString(ci.DateTimeFormat.LongDatePattern)
        Else
            Return tr.StartTimeUtc.ToLocalTime.ToString(ci.DateTimeFormat.LongDatePattern) & " - " &
                    tr.EndTimeUtc.ToLocalTime.ToString(ci.DateTimeFormat.LongDatePattern)
        End If
    End Function

    Private Function GetTimeForReport(ByVal timeUtc As DateTime) As String
        timeUtc = timeUtc.ToLocalTime
        Dim ci = System.Globalization.CultureInfo.CurrentCulture

        ' Fractional seconds are dropped before rounding.
        Dim tr As TimeSpan = New TimeSpan(timeUtc.Hour, timeUtc.Minute, timeUtc.Second)

        Return ModGeneral.RoundUpToSecond(tr).ToString("hh\:mm\:ss")

    End Function

    Private Function GetShortRangeText(ByRef rangeItems As IEnumerable(Of CompilationItem), ByRef tr As CompilationTimeRange,
                                       ByRef totalTimeCompiled As TimeSpan) As String
        ' A negative difference means missing audio. A one hour range with 00:58:30 compiled
        ' reports 00:01:30 missing. Item warnings are listed only in that case.
        Dim timeDifference As TimeSpan = totalTimeCompiled - (tr.EndTimeUtc - tr.StartTimeUtc)
        Dim rv As String = ""
        If timeDifference < TimeSpan.Zero Then
            rv = "<tr style="" margin-top:4px""><td colspan="" 7"" style="" color:red;text-align:center;border:none"">There is " _
                & ModGeneral.RoundUpToSecond(timeDifference.Duration).ToString("hh\:mm\:ss") _
                & " of audio missing from this period.</td></tr>"
            'Add any warnings generated during compilation.
            For Each itm In rangeItems
                If itm.Information IsNot Nothing AndAlso itm.Information.Trim.Length > 0 Then
                    rv &= "<tr style="" margin:1px;""><td colspan="" 7"" style="" color:red;text-align:center;border:red 1px solid"">" _
                        & itm.Information & "</td></tr>"
                End If
            Next
        End If

        Return rv

    End Function

    Private Function GenerateCompilationReport() As String
        EnterMethod()

        Dim sb As New StringBuilder(My.Resources.CoreResources.CompilationReport)
        sb = sb.Replace("#PRODUCTTITLE", "GaldeLio Myriad Logging")
        sb = sb.Replace("#PRODUCTNAME#", "GaldeLio Myriad Logging v5")
        sb = sb.Replace("#LOGNAME#", StrConv(LogInfo.LogName, VbStrConv.ProperCase))
        Try
            ' Only the lower-cased file name goes into the report. If the lookup fails, the
            ' placeholder is emptied.
            Dim fi = My.Computer.FileSystem.GetFileInfo(OutputFilename)
            sb = sb.Replace("#FILENAME#", fi.Name.ToLower)
        Catch ex As Exception
            sb = sb.Replace("#FILENAME#", "")
        End Try

        Dim groupedByTimeRange = From x In Me.Items
                                 Select x.TimeRange Distinct

        Dim sr As String = ""
        ' ts holds the compiled time of earlier rows and is printed before this row is added. For
        ' example, rows of 01:00:00 and 00:30:00 show 00:00:00 and 01:00:00 in the last column.
        Dim ts As TimeSpan = TimeSpan.Zero
        Dim totalTimeCompiled As TimeSpan
        For Each tr In groupedByTimeRange

            Dim itmsInRange = From t In Me.Items
                              Where t.TimeRange Is tr

            totalTimeCompiled = TimeSpan.FromTicks((From i In itmsInRange
                                                   Where i.DidCompile
                                                   Select TimeSpan.FromSeconds(i.SecondsCompiled).Ticks).Sum)


            ' The hh\:mm\:ss format shows hours within one day only; whole days are dropped.
            Dim r As String = "<tr><td style="" padding-left:4px"">" & GetDateForReport(tr) & "</td>" &
                "<td style="" padding-left:4px"">" & tr.Source & "</td>" &
                "<td style="" text-align:center"">" & GetTimeForReport(tr.StartTimeUtc) & "</td>" &
                "<td style="" text-align:center"">" & GetTimeForReport(tr.EndTimeUtc) & "</td>" &
                "<td style="" text-align:center"">" & (tr.EndTimeUtc - tr.StartTimeUtc).ToString("hh\:mm\:ss") & "</td>" &
                "<td style="" text-align:right;padding-right: 4px"">" & totalTimeCompiled.ToString("hh\:mm\:ss") & "</td>" &
                "<td style="" text-align:right;padding-right: 4px"">" & ts.ToString("hh\:mm\:ss") & "</td></tr>" &
                GetShortRangeText(itmsInRange, tr, totalTimeCompiled) & "<tr style="" height:50px""></tr>"

            sr &= r & Environment.NewLine
            ts += totalTimeCompiled
        Next

        sb = sb.Replace("#ROWS#", sr)


        sb.Append("</html>")

        Dim rv As String = sb.ToString()

        ExitMethod()

        Return rv

    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only the event is disposed here. The audio objects and temp files are released by Terminate.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mEvent?.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Visual Basic .NET code added by Visual Basic .NET to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

#End Region

#Region "Synch helper"


    ''' <summary>
    ''' Cancels a running export. This halts the event, but does not close the device.
    ''' The file writer must be closed and disposed manually.
    ''' </summary>
    Public Async Function StopAsync() As Task(Of Boolean)
        ' Run checks this after each buffer is written. If Run is not running, the event is
        ' already set, so the wait returns at once.
        mbCancelled = True

        Await Task.Run(Sub()
                           'Wait until the compiler task is complete.
                           mEvent.WaitOne()
                       End Sub)

        Return True

    End Function

#End Region

End Class
