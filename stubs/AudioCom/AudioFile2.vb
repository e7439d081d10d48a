' Stand-in for the COM library PSqAUDIOFILE2Lib (AudioFile2), over NAudio.Core (WAV) and NLayer
' (MP3): opens a WAV or MP3 file and reads its samples, or creates a 16-bit PCM WAV file and writes it.
Imports System.IO
Imports NAudio.Wave
Imports NLayer

Namespace PSqAUDIOFILE2Lib

  Public Enum FormatTypeConstants
    [DEFAULT] = 0
    WAV = 1
  End Enum

  Public Enum FlagOpen
    READ = 1
  End Enum

  Public Enum ErrorConstants
    NOERRORS = 0
    OPENFILE_FAILED = 1
    CREATEFILE_FAILED = 2
  End Enum

  Public Enum FrequencyConstants
    FQ_44_KHZ = 44100
    FQ_48_KHZ = 48000
  End Enum

  Public Enum BitsPerSampleConstants
    BPS_16_BIT = 16
  End Enum

  Public Enum FileSeekConstants
    BEGIN_POS = 0
  End Enum

  ''' <summary>
  ''' One audio file, open either for reading (OpenFile) or for writing (CreateFile).
  ''' </summary>
  Public Class AudioFile2

    Private mWav As WaveFileReader
    Private mWavSamples As ISampleProvider
    Private mMp3 As MpegFile
    Private mFileBytes As Long
    Private mWriter As WaveFileWriter
    Private mFramesWritten As Long
    Private mPcmFrequency As Integer
    Private mPcmChannels As Integer
    Private mPcmBits As Integer = 16
    Private mConverter As PSqAUDIOCOMPRESS2Lib.AudioCompress2

    Public ReadOnly Property LastErrorNum As ErrorConstants

    ''' <summary>
    ''' 0 when no file is open (also after a failed OpenFile or CreateFile), 1 otherwise.
    ''' </summary>
    Public ReadOnly Property Status As Integer
      Get
        Return If(mWav IsNot Nothing OrElse mMp3 IsNot Nothing OrElse mWriter IsNot Nothing, 1, 0)
      End Get
    End Property

    Public ReadOnly Property nChannels As Integer
      Get
        If mWav IsNot Nothing Then Return mWav.WaveFormat.Channels
        If mMp3 IsNot Nothing Then Return mMp3.Channels
        Return If(mWriter IsNot Nothing, mPcmChannels, 0)
      End Get
    End Property

    ''' <summary>
    ''' The sample rate in Hz.
    ''' </summary>
    Public ReadOnly Property Frequency As FrequencyConstants
      Get
        If mWav IsNot Nothing Then Return CType(mWav.WaveFormat.SampleRate, FrequencyConstants)
        If mMp3 IsNot Nothing Then Return CType(mMp3.SampleRate, FrequencyConstants)
        Return CType(If(mWriter IsNot Nothing, mPcmFrequency, 0), FrequencyConstants)
      End Get
    End Property

    ''' <summary>
    ''' Bits per second: the WAV header's rate, or an MP3's size over its duration.
    ''' </summary>
    Public ReadOnly Property Bitrate As Integer
      Get
        If mWav IsNot Nothing Then Return mWav.WaveFormat.AverageBytesPerSecond * 8
        If mMp3 IsNot Nothing AndAlso mMp3.Duration > TimeSpan.Zero Then Return CInt(mFileBytes * 8 / mMp3.Duration.TotalSeconds)
        Return If(mWriter IsNot Nothing, mWriter.WaveFormat.AverageBytesPerSecond * 8, 0)
      End Get
    End Property

    ''' <summary>
    ''' The WAVE format tag (1 PCM, 17 IMA ADPCM, 85 MPEG layer 3).
    ''' </summary>
    Public ReadOnly Property FormatTag As Integer
      Get
        If mWav IsNot Nothing Then Return CInt(mWav.WaveFormat.Encoding)
        If mMp3 IsNot Nothing Then Return CInt(WaveFormatEncoding.MpegLayer3)
        Return If(mWriter IsNot Nothing, CInt(WaveFormatEncoding.Pcm), 0)
      End Get
    End Property

    ''' <summary>
    ''' Length in milliseconds: of the file read, or of what has been written so far.
    ''' </summary>
    Public ReadOnly Property Duration As Double
      Get
        If mWav IsNot Nothing Then Return mWav.TotalTime.TotalMilliseconds
        If mMp3 IsNot Nothing Then Return mMp3.Duration.TotalMilliseconds
        Return If(mWriter IsNot Nothing, mFramesWritten * 1000.0 / mPcmFrequency, 0)
      End Get
    End Property

    ''' <summary>
    ''' Opens a file for reading. DEFAULT tells WAV from MP3 by the RIFF header.
    ''' </summary>
    Public Sub OpenFile(path As String, format As FormatTypeConstants, flag As FlagOpen)
      CloseFile()
      _LastErrorNum = ErrorConstants.NOERRORS
      Try
        Dim riff(3) As Byte
        Using f = File.OpenRead(path)
          f.Read(riff, 0, 4)
          mFileBytes = f.Length
        End Using
        If format = FormatTypeConstants.WAV OrElse Text.Encoding.ASCII.GetString(riff) = "RIFF" Then
          mWav = New WaveFileReader(path)
        Else
          mMp3 = New MpegFile(path)
          If mMp3.SampleRate <= 0 Then Throw New InvalidDataException("Not an MPEG audio file: " & path)
        End If
        SetFormatArray(Frequency, nChannels)
      Catch ex As Exception
        CloseFile()
        _LastErrorNum = ErrorConstants.OPENFILE_FAILED
      End Try
    End Sub

    ''' <summary>
    ''' The format of the arrays ReadFile returns. When it differs from the file read, ReadFile
    ''' converts the samples to it. WriteFile takes arrays in the format of SetFormatPCM.
    ''' </summary>
    Public Sub SetFormatArray(frequency As Integer, channels As Integer)
      mConverter = Nothing
      If mWav IsNot Nothing OrElse mMp3 IsNot Nothing Then
        If frequency <> CInt(Me.Frequency) OrElse channels <> nChannels Then
          mConverter = New PSqAUDIOCOMPRESS2Lib.AudioCompress2()
          mConverter.SetFormatArray(Me.Frequency, nChannels)
          mConverter.SetFormatPCM(frequency, channels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
          mConverter.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
        End If
      End If
    End Sub

    ''' <summary>
    ''' The format of the file CreateFile makes.
    ''' </summary>
    Public Sub SetFormatPCM(frequency As Integer, channels As Integer, bitsPerSample As BitsPerSampleConstants)
      mPcmFrequency = frequency
      mPcmChannels = channels
      mPcmBits = bitsPerSample
    End Sub

    Public Sub CreateFile(path As String, format As FormatTypeConstants)
      CloseFile()
      _LastErrorNum = ErrorConstants.NOERRORS
      Try
        mWriter = New WaveFileWriter(path, New WaveFormat(mPcmFrequency, mPcmBits, mPcmChannels))
        mFramesWritten = 0
      Catch ex As Exception
        mWriter = Nothing
        _LastErrorNum = ErrorConstants.CREATEFILE_FAILED
      End Try
    End Sub

    ''' <summary>
    ''' Moves the read position to a sample frame of the file.
    ''' </summary>
    Public Sub SeekFile(sample As Long, origin As FileSeekConstants)
      If mWav IsNot Nothing Then
        mWav.Position = Math.Min(sample * mWav.WaveFormat.BlockAlign, mWav.Length)
      ElseIf mMp3 IsNot Nothing Then
        mMp3.Time = TimeSpan.FromSeconds(sample / mMp3.SampleRate)
      End If
      If mConverter IsNot Nothing Then mConverter.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
    End Sub

    ''' <summary>
    ''' Reads up to frames sample frames of the file and returns them as interleaved Short() in the
    ''' array format; an empty array at the end of the file.
    ''' </summary>
    Public Function ReadFile(frames As Integer) As Object
      Dim buffer(frames * nChannels - 1) As Single
      Dim got = 0
      Do While got < buffer.Length
        Dim n As Integer
        If mMp3 IsNot Nothing Then
          n = mMp3.ReadSamples(buffer, got, buffer.Length - got)
        Else
          If mWavSamples Is Nothing Then mWavSamples = mWav.ToSampleProvider()
          n = mWavSamples.Read(buffer, got, buffer.Length - got)
        End If
        If n <= 0 Then Exit Do
        got += n
      Loop

      Dim samples(got - 1) As Short
      For i = 0 To got - 1
        samples(i) = CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(buffer(i) * 32768.0))))
      Next
      If mConverter Is Nothing Then Return samples

      Dim bytes = CType(mConverter.EncodeArray(samples), Byte())
      Dim converted(bytes.Length \ 2 - 1) As Short
      System.Buffer.BlockCopy(bytes, 0, converted, 0, bytes.Length)
      Return converted
    End Function

    ''' <summary>
    ''' Appends interleaved 16-bit samples to the file made by CreateFile.
    ''' </summary>
    Public Sub WriteFile(samples As Object)
      Dim data = CType(samples, Short())
      Dim bytes(data.Length * 2 - 1) As Byte
      System.Buffer.BlockCopy(data, 0, bytes, 0, bytes.Length)
      mWriter.Write(bytes, 0, bytes.Length)
      mFramesWritten += data.Length \ mPcmChannels
    End Sub

    Public Sub CloseFile()
      mWavSamples = Nothing
      mConverter = Nothing
      If mWav IsNot Nothing Then mWav.Dispose()
      mWav = Nothing
      If mMp3 IsNot Nothing Then mMp3.Dispose()
      mMp3 = Nothing
      If mWriter IsNot Nothing Then mWriter.Dispose()
      mWriter = Nothing
    End Sub

  End Class

End Namespace
