''' <summary>
''' Reads a logged audio file as 48 kHz stereo 16-bit samples, interleaved.
''' </summary>
Public Interface ILoggingAudioReader
    ''' <summary>
    ''' Returns 0 when the file is open and readable.
    ''' </summary>
    Function OpenFile(path As String) As Integer
    ReadOnly Property Duration As TimeSpan
    ''' <summary>
    ''' The sample rate of what ReadFile gives, which SeekFile counts in.
    ''' </summary>
    ReadOnly Property Frequency As Integer
    Sub SeekFile(sample As Long)
    ''' <summary>
    ''' Fills the buffer from its start and returns how many samples (shorts) it holds, 0 at the
    ''' end; position is set to the sample frame reached in the file.
    ''' </summary>
    Function ReadFile(buffer As Short(), ByRef position As Integer) As Integer
    Sub CloseFile()
    Sub Close()
End Interface

''' <summary>
''' Hands out the blocks a reader decodes in buffers of any size.
''' </summary>
Public MustInherit Class LoggingAudioReaderBase
    Implements ILoggingAudioReader

    Private mPending As Short() = {}
    Private mPendingStart As Integer
    Protected mPosition As Long

    Public MustOverride Function OpenFile(path As String) As Integer Implements ILoggingAudioReader.OpenFile
    Public MustOverride ReadOnly Property Duration As TimeSpan Implements ILoggingAudioReader.Duration
    Public MustOverride Sub SeekFile(sample As Long) Implements ILoggingAudioReader.SeekFile
    Public MustOverride Sub CloseFile() Implements ILoggingAudioReader.CloseFile
    Public MustOverride Sub Close() Implements ILoggingAudioReader.Close

    ''' <summary>
    ''' The next block of 48 kHz stereo samples, or Nothing or an empty block at the end.
    ''' </summary>
    Protected MustOverride Function DecodeNext() As Short()

    Public ReadOnly Property Frequency As Integer Implements ILoggingAudioReader.Frequency
        Get
            Return 48000
        End Get
    End Property

    ''' <summary>
    ''' Drops what was decoded but not handed out, and starts counting from the sample frame given.
    ''' </summary>
    Protected Sub ResetPosition(sample As Long)
        mPending = {}
        mPendingStart = 0
        mPosition = sample
    End Sub

    Public Function ReadFile(buffer As Short(), ByRef position As Integer) As Integer Implements ILoggingAudioReader.ReadFile
        Return ReadFile(buffer, position, buffer.Length)
    End Function

    Protected Function ReadFile(buffer As Short(), ByRef position As Integer, wanted As Integer) As Integer
        Dim count = 0
        Do While count < wanted
            If mPendingStart >= mPending.Length Then
                mPending = If(DecodeNext(), {})
                mPendingStart = 0
                If mPending.Length = 0 Then Exit Do
            End If
            Dim n = Math.Min(wanted - count, mPending.Length - mPendingStart)
            Array.Copy(mPending, mPendingStart, buffer, count, n)
            mPendingStart += n
            count += n
        Loop
        mPosition += count \ 2
        position = CInt(mPosition)
        Return count
    End Function

End Class

''' <summary>
''' Reads WAV and MP3 files through AudioFile2, which converts them to the array format set here.
''' </summary>
Public Class NctAudioReader
    Inherits LoggingAudioReaderBase

    Private mFile As PSqAUDIOFILE2Lib.AudioFile2
    Private mFileFrequency As Integer

    Public Overrides Function OpenFile(path As String) As Integer
        mFile = New PSqAUDIOFILE2Lib.AudioFile2
        mFile.OpenFile(path, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
        If mFile.LastErrorNum <> PSqAUDIOFILE2Lib.ErrorConstants.NOERRORS Then Return CInt(mFile.LastErrorNum)
        mFileFrequency = CInt(mFile.Frequency)
        mFile.SetFormatArray(Frequency, 2)
        ResetPosition(0)
        Return 0
    End Function

    Public Overrides ReadOnly Property Duration As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(mFile.Duration)
        End Get
    End Property

    ''' <summary>
    ''' The sample frame is counted at 48 kHz; the file counts at its own rate.
    ''' </summary>
    Public Overrides Sub SeekFile(sample As Long)
        mFile.SeekFile(sample * mFileFrequency \ Frequency, PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
        ResetPosition(sample)
    End Sub

    Protected Overrides Function DecodeNext() As Short()
        Return DirectCast(mFile.ReadFile(mFileFrequency \ 10), Short())
    End Function

    Public Overrides Sub CloseFile()
        mFile?.CloseFile()
    End Sub

    Public Overrides Sub Close()
        mFile = Nothing
    End Sub

End Class

''' <summary>
''' Reads Ogg Opus files, decoded to 48 kHz stereo.
''' </summary>
Public Class OpusAudioReader
    Inherits LoggingAudioReaderBase

    Private mPath As String
    Private mInput As IO.FileStream
    Private mReader As Concentus.Oggfile.OpusOggReadStream
    Private mDuration As TimeSpan

    ''' <summary>
    ''' Returns 0 when the file is open, -1 when it is not an Opus file that can be read.
    ''' </summary>
    Public Overrides Function OpenFile(path As String) As Integer
        Dim api = GaldeLio.OpusAudio.OpusApi.CreateApi
        Try
            Dim samples As Long
            If GaldeLio.OpusAudio.OpusApi.OpenFile(api, path) <> GaldeLio.OpusAudio.OpusApi.OpusErrorCodeEnum.Success Then Return -1
            Dim result = GaldeLio.OpusAudio.OpusApi.GetSampleCount(api, samples)
            GaldeLio.OpusAudio.OpusApi.CloseFile(api)
            If result <> GaldeLio.OpusAudio.OpusApi.OpusErrorCodeEnum.Success Then Return -1
            mDuration = TimeSpan.FromSeconds(samples / Frequency)
            mPath = path
            Restart()
            Return 0
        Catch ex As Exception
            ___BRDebug.AppendException(ex)
            Return -1
        Finally
            GaldeLio.OpusAudio.OpusApi.DestroyApi(api)
        End Try
    End Function

    Private Sub Restart()
        mInput?.Dispose()
        mInput = New IO.FileStream(mPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
        mReader = New Concentus.Oggfile.OpusOggReadStream(New Concentus.Structs.OpusDecoder(Frequency, 2), mInput)
        ResetPosition(0)
    End Sub

    Public Overrides ReadOnly Property Duration As TimeSpan
        Get
            Return mDuration
        End Get
    End Property

    ''' <summary>
    ''' Decodes from the start of the file up to the sample frame asked for.
    ''' </summary>
    Public Overrides Sub SeekFile(sample As Long)
        Restart()
        Dim skip(9599) As Short
        Dim position As Integer
        Do While mPosition < sample
            If ReadFile(skip, position, CInt(Math.Min(skip.Length, (sample - mPosition) * 2))) = 0 Then Exit Do
        Loop
    End Sub

    Protected Overrides Function DecodeNext() As Short()
        Return mReader.DecodeNextPacket()
    End Function

    Public Overrides Sub CloseFile()
        mInput?.Dispose()
        mInput = Nothing
    End Sub

    Public Overrides Sub Close()
        mReader = Nothing
    End Sub

End Class
