' Stands in for the native capture engine (MLRecorderCore5) behind ClientRecorder.
' Capture devices are the .wav files in the folder named by the environment variable GALDELIO_CAPTURE_DEVICES
' (default: the CaptureDevices folder beside this library); the device ID is the file's name, and the file is
' played in a loop in real time. A network stream is an http:// URL that answers with WAV PCM (16 bit); when the
' server sends icy-metaint, its ICY metadata (StreamTitle='...';) is posted as RecordMetadataUpdated.
' The audio is written as 16-bit stereo WAV at the log's frequency, one segment per wall-clock minute, to
' <root>\yyyyMMdd\HH\yyyyMMdd-HHmmss.wav (UTC), kept as .tmp while it is written. Each closed segment is posted
' as RecordFileClosed "start | end | path" (UTC) into the recorder's mapped file slots
' Global\MLRecorderMMF_<1-3>_<log id>, which the engine creates in the recorder's own process. A message in a
' slot reads "#<LoggingMessage.MessageType number>|<text>".

Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.Net
Imports System.Text
Imports System.Threading
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

Public Class ClientRecorder

    ''' <summary>
    ''' The codes Initialise and Start return (0 is success), also posted as the text of a stop message.
    ''' </summary>
    Private Enum RecorderErrorEnum
        NotInitialised = 1
        DeviceNotFound = 2
        StreamConnectFailed = 3
        FormatNotSupported = 4
        FolderNotWritable = 5
        StreamLost = 6
        FileWriteFailed = 7
    End Enum

    Private Shared ReadOnly mErrorDescriptions As New Dictionary(Of Integer, String) From {
        {RecorderErrorEnum.NotInitialised, "The recorder is not initialised"},
        {RecorderErrorEnum.DeviceNotFound, "The capture device was not found"},
        {RecorderErrorEnum.StreamConnectFailed, "Could not connect to the stream"},
        {RecorderErrorEnum.FormatNotSupported, "The audio format is not supported"},
        {RecorderErrorEnum.FolderNotWritable, "The log folder cannot be written"},
        {RecorderErrorEnum.StreamLost, "The stream connection was lost"},
        {RecorderErrorEnum.FileWriteFailed, "Failed to write the segment file"}}

    ''' <summary>
    ''' The numbers of the recorder's LoggingMessage.MessageType that the engine posts.
    ''' </summary>
    Private Enum MessageTypeEnum
        RecordAutoStoppedDueToCallback = 1
        RecordAutoStoppedDueToFileError = 4
        RecordFileClosed = 6
        RecordMetadataUpdated = 7
    End Enum

    Private Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

    Private Shared mDevices As New List(Of String)

    Private ReadOnly mRootDirectory As String
    Private mSlots As MessageSlots
    Private mChannels As LogChannels
    Private mFrequency As Integer
    Private mCacheSamples As Integer
    Private mSource As ISampleProvider
    Private mDeviceReader As WaveFileReader
    Private mNetworkBuffer As BufferedWaveProvider
    Private mResponse As WebResponse
    Private mBody As IO.Stream
    Private mMetaInterval As Integer, mUntilMeta As Integer
    Private mCaptureThread As Thread, mReaderThread As Thread
    Private mStopping As Boolean
    Private mCaptureStart As Date, mFramesDone As Long
    Private mSegmentStart As Date, mSegmentPath As String, mWriter As WaveFileWriter
    Private ReadOnly mCache As New List(Of Single)
    Private ReadOnly mPeakLock As New Object
    Private mPeakLeft As Single, mPeakRight As Single

    Public Sub New(rootDirectory As String)
        mRootDirectory = rootDirectory
    End Sub

    Private Shared ReadOnly Property DeviceFolder As String
        Get
            Return If(Environment.GetEnvironmentVariable("GALDELIO_CAPTURE_DEVICES"),
                      Path.Combine(Path.GetDirectoryName(GetType(ClientRecorder).Assembly.Location), "CaptureDevices"))
        End Get
    End Property

    Public Shared Function GetErrorDescription(code As Integer) As String
        Dim text As String = Nothing
        mErrorDescriptions.TryGetValue(code, text)
        Return If(text, "")
    End Function

    Public Shared Function EnumerateCaptureDevices() As Integer
        mDevices = If(Directory.Exists(DeviceFolder), Directory.GetFiles(DeviceFolder, "*.wav").OrderBy(Function(f) f).ToList, New List(Of String))
        Return mDevices.Count
    End Function

    Public Shared Function GetCaptureDeviceID(index As Integer) As String
        Return Path.GetFileName(mDevices(index))
    End Function

    Public Shared Function GetDeviceName(index As Integer) As String
        Return Path.GetFileNameWithoutExtension(mDevices(index))
    End Function

    ''' <summary>
    ''' Opens the device file or connects to the stream and reads its WAV header. Only WAV output is written,
    ''' so fileFormat and logName are not needed here.
    ''' </summary>
    Public Function Initialise(logId As Integer, type As LoggingAudioFormat.StreamType, deviceIdOrUrl As String,
                               fileFormat As LoggingAudioFormat.FileFormat, channels As LogChannels, frequencyHz As Integer,
                               logName As String, rootDirectory As String, recordCacheMs As Integer) As Integer
        mSlots = MessageSlots.ForLog(logId)
        mChannels = channels
        mFrequency = frequencyHz
        mCacheSamples = CInt(2L * frequencyHz * Math.Max(recordCacheMs, 0) \ 1000)
        Try
            Directory.CreateDirectory(rootDirectory)
        Catch ex As Exception
            Return RecorderErrorEnum.FolderNotWritable
        End Try

        Dim input As ISampleProvider
        If type = LoggingAudioFormat.StreamType.NetworkStream Then
            Dim format As WaveFormat
            Try
                Dim request = WebRequest.Create(deviceIdOrUrl)
                request.Headers.Add("Icy-MetaData", "1")
                request.Timeout = 10000
                mResponse = request.GetResponse
                mBody = mResponse.GetResponseStream
                mMetaInterval = CInt(Val(mResponse.Headers("icy-metaint")))
                mUntilMeta = mMetaInterval
                format = ReadWavHeader()
            Catch ex As Exception
                Terminate()
                Return RecorderErrorEnum.StreamConnectFailed
            End Try
            If format Is Nothing Then
                Terminate()
                Return RecorderErrorEnum.FormatNotSupported
            End If
            mNetworkBuffer = New BufferedWaveProvider(format) With {.ReadFully = False, .DiscardOnBufferOverflow = True, .BufferDuration = TimeSpan.FromSeconds(30)}
            input = mNetworkBuffer.ToSampleProvider
        Else
            Dim file As String = Nothing
            For i = 0 To EnumerateCaptureDevices() - 1
                If String.Compare(GetCaptureDeviceID(i), deviceIdOrUrl, True) = 0 Then file = mDevices(i)
            Next
            If file Is Nothing Then Return RecorderErrorEnum.DeviceNotFound
            Try
                mDeviceReader = New WaveFileReader(file)
                input = New LoopingSampleProvider(mDeviceReader)
            Catch ex As Exception
                Terminate()
                Return RecorderErrorEnum.FormatNotSupported
            End Try
        End If

        If input.WaveFormat.Channels = 1 Then input = New MonoToStereoSampleProvider(input)
        If input.WaveFormat.Channels <> 2 Then
            Terminate()
            Return RecorderErrorEnum.FormatNotSupported
        End If
        If input.WaveFormat.SampleRate <> frequencyHz Then input = New WdlResamplingSampleProvider(input, frequencyHz)
        mSource = input
        Return 0
    End Function

    Public Function Start() As Integer
        If mSource Is Nothing Then Return RecorderErrorEnum.NotInitialised
        mStopping = False
        mCaptureStart = Date.UtcNow
        mFramesDone = 0
        mCaptureThread = New Thread(AddressOf CaptureLoop) With {.IsBackground = True, .Name = "Capture"}
        mCaptureThread.Start()
        If mNetworkBuffer IsNot Nothing Then
            mReaderThread = New Thread(AddressOf ReadStream) With {.IsBackground = True, .Name = "Stream reader"}
            mReaderThread.Start()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Ends the capture; the segment being written is closed and posted.
    ''' </summary>
    Public Sub [Stop]()
        mStopping = True
        mCaptureThread?.Join(10000)
        mCaptureThread = Nothing
        mResponse?.Close()
        mReaderThread?.Join(5000)
        mReaderThread = Nothing
    End Sub

    Public Sub Terminate()
        If mCaptureThread IsNot Nothing Then [Stop]()
        mResponse?.Close()
        mResponse = Nothing
        mDeviceReader?.Dispose()
        mDeviceReader = Nothing
        mSource = Nothing
    End Sub

    ''' <summary>
    ''' The highest levels (0 to 1) of the left and right channels since the last call.
    ''' </summary>
    Public Sub GetPeaks(ByRef left As Single, ByRef right As Single)
        SyncLock mPeakLock
            left = mPeakLeft
            right = mPeakRight
            mPeakLeft = 0
            mPeakRight = 0
        End SyncLock
    End Sub

    Private Sub CaptureLoop()
        Dim buffer(2 * mFrequency * 2 - 1) As Single
        Try
            Do
                Dim stopping = mStopping
                Dim nowUtc = Date.UtcNow
                If mWriter Is Nothing Then OpenSegment(If(mFramesDone = 0, mCaptureStart, nowUtc))
                Dim wanted = buffer.Length \ 2
                If mNetworkBuffer Is Nothing Then wanted = CInt(Math.Min(wanted, Math.Floor((nowUtc - mCaptureStart).TotalSeconds * mFrequency) - mFramesDone))
                Dim frames = If(wanted > 0, mSource.Read(buffer, 0, wanted * 2) \ 2, 0)

                Dim boundary = New Date(mSegmentStart.Ticks - mSegmentStart.Ticks Mod TimeSpan.TicksPerMinute, DateTimeKind.Utc).AddMinutes(1)
                Dim toBoundary = Long.MaxValue
                If nowUtc >= boundary Then
                    toBoundary = If(mNetworkBuffer Is Nothing, Math.Max(0, CLng(Math.Floor((boundary - mCaptureStart).TotalSeconds * mFrequency)) - mFramesDone), frames)
                End If
                If toBoundary <= frames Then
                    WriteFrames(buffer, 0, CInt(toBoundary))
                    CloseSegment(boundary)
                    OpenSegment(boundary)
                    WriteFrames(buffer, CInt(toBoundary), CInt(frames - toBoundary))
                Else
                    WriteFrames(buffer, 0, frames)
                End If
                mFramesDone += frames

                If stopping Then
                    CloseSegment(nowUtc)
                    Exit Do
                End If
                Thread.Sleep(100)
            Loop
        Catch ex As Exception
            mSlots.Post(MessageTypeEnum.RecordAutoStoppedDueToFileError, CStr(RecorderErrorEnum.FileWriteFailed))
        End Try
    End Sub

    Private Sub OpenSegment(startUtc As Date)
        mSegmentStart = startUtc
        Dim folder = Path.Combine(mRootDirectory, startUtc.ToString("yyyyMMdd"), startUtc.ToString("HH"))
        Directory.CreateDirectory(folder)
        mSegmentPath = Path.Combine(folder, startUtc.ToString("yyyyMMdd-HHmmss") & ".wav")
        mWriter = New WaveFileWriter(Path.ChangeExtension(mSegmentPath, ".tmp"), New WaveFormat(mFrequency, 16, 2))
    End Sub

    Private Sub CloseSegment(endUtc As Date)
        FlushCache()
        mWriter.Dispose()
        mWriter = Nothing
        File.Move(Path.ChangeExtension(mSegmentPath, ".tmp"), mSegmentPath)
        mSlots.Post(MessageTypeEnum.RecordFileClosed, $"{mSegmentStart.ToString(TimeFormat)} | {endUtc.ToString(TimeFormat)} | {mSegmentPath}")
    End Sub

    ''' <summary>
    ''' Takes in frames (left and right samples) of the source, keeping the log's channel and the peaks; the
    ''' audio is written once the record cache holds enough of it.
    ''' </summary>
    Private Sub WriteFrames(buffer() As Single, firstFrame As Integer, count As Integer)
        For i = firstFrame * 2 To (firstFrame + count) * 2 - 1 Step 2
            If mChannels = LogChannels.LeftOnly Then buffer(i + 1) = buffer(i)
            If mChannels = LogChannels.RightOnly Then buffer(i) = buffer(i + 1)
            SyncLock mPeakLock
                mPeakLeft = Math.Max(mPeakLeft, Math.Min(1, Math.Abs(buffer(i))))
                mPeakRight = Math.Max(mPeakRight, Math.Min(1, Math.Abs(buffer(i + 1))))
            End SyncLock
            mCache.Add(buffer(i))
            mCache.Add(buffer(i + 1))
        Next
        If mCache.Count >= mCacheSamples Then FlushCache()
    End Sub

    Private Sub FlushCache()
        mWriter.WriteSamples(mCache.ToArray, 0, mCache.Count)
        mCache.Clear()
    End Sub

    Private Sub ReadStream()
        Dim bytes(16383) As Byte
        Dim held = 0
        Dim align = mNetworkBuffer.WaveFormat.BlockAlign
        Try
            Do Until mStopping
                Dim count = ReadBody(bytes, held, bytes.Length - held)
                If count <= 0 Then Exit Do
                held += count
                mNetworkBuffer.AddSamples(bytes, 0, held - held Mod align)
                Array.Copy(bytes, held - held Mod align, bytes, 0, held Mod align)
                held = held Mod align
            Loop
        Catch ex As Exception
        End Try
        If Not mStopping Then mSlots.Post(MessageTypeEnum.RecordAutoStoppedDueToCallback, CStr(RecorderErrorEnum.StreamLost))
    End Sub

    ''' <summary>
    ''' Reads up to count bytes of the stream's audio into buffer at offset, taking out the ICY metadata
    ''' blocks (a length byte times 16, then text) that come every icy-metaint bytes; 0 at the end.
    ''' </summary>
    Private Function ReadBody(buffer() As Byte, offset As Integer, count As Integer) As Integer
        If mMetaInterval > 0 AndAlso mUntilMeta = 0 Then
            Dim length = mBody.ReadByte * 16
            If length < 0 Then Return 0
            Dim text = Encoding.UTF8.GetString(ReadExactly(length)).TrimEnd(ChrW(0)).Trim
            If text <> "" Then mSlots.Post(MessageTypeEnum.RecordMetadataUpdated, $"{Date.UtcNow.ToString(TimeFormat)} | {text}")
            mUntilMeta = mMetaInterval
        End If
        Dim read = mBody.Read(buffer, offset, If(mMetaInterval > 0, Math.Min(count, mUntilMeta), count))
        mUntilMeta -= read
        Return read
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim read = mBody.Read(result, done, count - done)
            If read <= 0 Then Throw New EndOfStreamException
            done += read
        End While
        Return result
    End Function

    ''' <summary>
    ''' Reads the RIFF/WAVE header up to the start of the data chunk; Nothing unless it is 16-bit PCM.
    ''' </summary>
    Private Function ReadWavHeader() As WaveFormat
        Dim header = ReadBodyExactly(12)
        If Encoding.ASCII.GetString(header, 0, 4) <> "RIFF" OrElse Encoding.ASCII.GetString(header, 8, 4) <> "WAVE" Then Return Nothing
        Dim format As WaveFormat = Nothing
        Do
            Dim chunk = ReadBodyExactly(8)
            Dim id = Encoding.ASCII.GetString(chunk, 0, 4)
            If id = "data" Then Return format
            Dim data = ReadBodyExactly(BitConverter.ToInt32(chunk, 4))
            If id = "fmt " AndAlso BitConverter.ToInt16(data, 0) = 1 AndAlso BitConverter.ToInt16(data, 14) = 16 Then
                format = New WaveFormat(BitConverter.ToInt32(data, 4), 16, BitConverter.ToInt16(data, 2))
            End If
        Loop
    End Function

    Private Function ReadBodyExactly(count As Integer) As Byte()
        Dim result(count - 1) As Byte
        Dim done = 0
        While done < count
            Dim read = ReadBody(result, done, count - done)
            If read <= 0 Then Throw New EndOfStreamException
            done += read
        End While
        Return result
    End Function

    ''' <summary>
    ''' A device file's samples, from its start again whenever it ends.
    ''' </summary>
    Private Class LoopingSampleProvider
        Implements ISampleProvider

        Private ReadOnly mReader As WaveFileReader
        Private ReadOnly mSamples As ISampleProvider

        Public Sub New(reader As WaveFileReader)
            mReader = reader
            mSamples = reader.ToSampleProvider
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat
            Get
                Return mSamples.WaveFormat
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Dim total = 0
            While total < count
                Dim got = mSamples.Read(buffer, offset + total, count - total)
                If got = 0 Then
                    If mReader.Position = 0 Then Exit While
                    mReader.Position = 0
                End If
                total += got
            End While
            Return total
        End Function
    End Class

    ''' <summary>
    ''' The three mapped file slots of one log, created once in this process and kept while it runs, and the
    ''' messages waiting for a free slot. A slot is free once the recorder has read it (it no longer starts
    ''' with #); the text is written before its leading #, so the recorder never reads half a message.
    ''' </summary>
    Private Class MessageSlots
        Private Const SlotSize As Integer = 1024
        Private Shared ReadOnly mAll As New Dictionary(Of Integer, MessageSlots)
        Private ReadOnly mMaps As New List(Of MemoryMappedFile)
        Private ReadOnly mViews As New List(Of MemoryMappedViewStream)
        Private ReadOnly mQueue As New Queue(Of Byte())
        Private ReadOnly mTimer As Timer

        Public Shared Function ForLog(logId As Integer) As MessageSlots
            SyncLock mAll
                If Not mAll.ContainsKey(logId) Then mAll(logId) = New MessageSlots(logId)
                Return mAll(logId)
            End SyncLock
        End Function

        Private Sub New(logId As Integer)
            For i = 1 To 3
                mMaps.Add(MemoryMappedFile.CreateOrOpen($"Global\MLRecorderMMF_{i}_{logId}", SlotSize))
                mViews.Add(mMaps.Last.CreateViewStream(0, SlotSize))
            Next
            mTimer = New Timer(AddressOf Flush, Nothing, 200, 200)
        End Sub

        Public Sub Post(type As MessageTypeEnum, text As String)
            SyncLock mQueue
                mQueue.Enqueue(Encoding.Default.GetBytes($"#{CInt(type)}|{text}"))
            End SyncLock
            Flush(Nothing)
        End Sub

        Private Sub Flush(state As Object)
            SyncLock mQueue
                For Each view In mViews
                    If mQueue.Count = 0 Then Exit For
                    view.Position = 0
                    If view.ReadByte = AscW("#"c) Then Continue For
                    Dim bytes = mQueue.Dequeue
                    view.Position = 1
                    view.Write(bytes, 1, Math.Min(bytes.Length, SlotSize) - 1)
                    view.Position = 0
                    view.Write(bytes, 0, 1)
                Next
            End SyncLock
        End Sub
    End Class

End Class
