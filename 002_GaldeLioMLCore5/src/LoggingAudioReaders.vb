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
''' Reads WAV and MP3 files through AudioFile2, which gives them in the array format set here.
''' </summary>
Public Class NctAudioReader
    Implements ILoggingAudioReader

    Private mFile As PSqAUDIOFILE2Lib.AudioFile2
    Private mPosition As Long

    Public Function OpenFile(path As String) As Integer Implements ILoggingAudioReader.OpenFile
        mFile = New PSqAUDIOFILE2Lib.AudioFile2
        mFile.OpenFile(path, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
        If mFile.LastErrorNum <> PSqAUDIOFILE2Lib.ErrorConstants.NOERRORS Then Return CInt(mFile.LastErrorNum)
        mFile.SetFormatArray(Frequency, 2)
        mPosition = 0
        Return 0
    End Function

    Public ReadOnly Property Duration As TimeSpan Implements ILoggingAudioReader.Duration
        Get
            Return TimeSpan.FromMilliseconds(mFile.Duration)
        End Get
    End Property

    Public ReadOnly Property Frequency As Integer Implements ILoggingAudioReader.Frequency
        Get
            Return 48000
        End Get
    End Property

    Public Sub SeekFile(sample As Long) Implements ILoggingAudioReader.SeekFile
        mFile.SeekFile(CInt(sample), PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
        mPosition = sample
    End Sub

    Public Function ReadFile(buffer As Short(), ByRef position As Integer) As Integer Implements ILoggingAudioReader.ReadFile
        Dim samples = DirectCast(mFile.ReadFile(buffer.Length \ 2), Short())
        Dim count = If(samples Is Nothing, 0, Math.Min(samples.Length, buffer.Length))
        If count > 0 Then Array.Copy(samples, buffer, count)
        mPosition += count \ 2
        position = CInt(mPosition)
        Return count
    End Function

    Public Sub CloseFile() Implements ILoggingAudioReader.CloseFile
        mFile?.CloseFile()
    End Sub

    Public Sub Close() Implements ILoggingAudioReader.Close
        mFile = Nothing
    End Sub

End Class

''' <summary>
''' Reads Ogg Opus files, decoded to 48 kHz stereo.
''' </summary>
Public Class OpusAudioReader
    Implements ILoggingAudioReader

    Private mPath As String
    Private mInput As IO.FileStream
    Private mReader As Concentus.Oggfile.OpusOggReadStream
    Private mDuration As TimeSpan
    Private mPending As Short() = {}
    Private mPendingStart As Integer
    Private mPosition As Long

    ''' <summary>
    ''' Returns 0 when the file is open, -1 when it is not an Opus file that can be read.
    ''' </summary>
    Public Function OpenFile(path As String) As Integer Implements ILoggingAudioReader.OpenFile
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
        mPending = {}
        mPendingStart = 0
        mPosition = 0
    End Sub

    Public ReadOnly Property Duration As TimeSpan Implements ILoggingAudioReader.Duration
        Get
            Return mDuration
        End Get
    End Property

    Public ReadOnly Property Frequency As Integer Implements ILoggingAudioReader.Frequency
        Get
            Return 48000
        End Get
    End Property

    ''' <summary>
    ''' Decodes from the start of the file up to the sample frame asked for.
    ''' </summary>
    Public Sub SeekFile(sample As Long) Implements ILoggingAudioReader.SeekFile
        Restart()
        Dim skip(9599) As Short
        Dim position As Integer
        Do While mPosition < sample
            If ReadFile(skip, position, CInt(Math.Min(skip.Length, (sample - mPosition) * 2))) = 0 Then Exit Do
        Loop
    End Sub

    Public Function ReadFile(buffer As Short(), ByRef position As Integer) As Integer Implements ILoggingAudioReader.ReadFile
        Return ReadFile(buffer, position, buffer.Length)
    End Function

    Private Function ReadFile(buffer As Short(), ByRef position As Integer, wanted As Integer) As Integer
        Dim count = 0
        Do While count < wanted
            If mPendingStart >= mPending.Length Then
                mPending = mReader.DecodeNextPacket()
                mPendingStart = 0
                If mPending Is Nothing Then
                    mPending = {}
                    Exit Do
                End If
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

    Public Sub CloseFile() Implements ILoggingAudioReader.CloseFile
        mInput?.Dispose()
        mInput = Nothing
    End Sub

    Public Sub Close() Implements ILoggingAudioReader.Close
        mReader = Nothing
        mPending = {}
    End Sub

End Class
