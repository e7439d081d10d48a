Imports System.IO
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders

''' <summary>
''' Copies an audio file (WAV PCM, WAV IMA ADPCM, MP3, AAC or WMA) into a new file of the asked format,
''' rate and channels (WAV PCM, WAV IMA ADPCM or MP3). WAV PCM is read and written here, MP3 is
''' decoded here; the other codecs are run through ffmpeg.
''' </summary>
Public Class CopyAudioFile

    Public Enum CopyResultEnum
        Success = 0
        SourceNotFound = 1
        DestinationExists = 2
        ConversionFailed = 3
        Cancelled = 4
    End Enum

    Public Class CopyAudioFileParams
        Public Property DestinationFormat As New AudioFormat
    End Class

    ''' <summary>
    ''' Raised after every block written; setting cancel stops the copy and removes the destination.
    ''' </summary>
    Public Event AddAudioProgressEvent(percentComplete As Single, ByRef cancel As Boolean)

    Public Function CopyAudioFile(sourceFile As String, destinationFile As String, params As CopyAudioFileParams, overwrite As Boolean) As CopyResultEnum

        If Not ___BRGeneral.CheckFileExists(sourceFile) Then Return CopyResultEnum.SourceNotFound
        If File.Exists(destinationFile) AndAlso Not overwrite Then Return CopyResultEnum.DestinationExists

        Dim fmt As AudioFormat = params.DestinationFormat
        Dim tempFiles As New List(Of String)
        Dim reader As IDisposable = Nothing
        Dim ret As CopyResultEnum = CopyResultEnum.ConversionFailed

        Try
            ' Open the source as samples, through ffmpeg when neither NAudio nor NLayer read it
            Dim source As ISampleProvider
            Dim duration As TimeSpan
            If Path.GetExtension(sourceFile).Equals(".mp3", StringComparison.OrdinalIgnoreCase) Then
                Dim mp3 As New MpegSampleProvider(sourceFile)
                reader = mp3
                source = mp3
                duration = mp3.Duration
            Else
                Dim wavFile As String = sourceFile
                If Not IsPlainWav(sourceFile) Then
                    wavFile = ___BRGeneral.GetTempFilename("wav")
                    tempFiles.Add(wavFile)
                    If Not RunFfmpeg($"-i ""{sourceFile}"" -vn -c:a pcm_s16le -f wav ""{wavFile}""") Then Return ret
                End If
                Dim wav As New WaveFileReader(wavFile)
                reader = wav
                source = wav.ToSampleProvider()
                duration = wav.TotalTime
            End If

            ' Channels, then rate
            If source.WaveFormat.Channels = 1 AndAlso fmt.Channels = AudioFormat.ChannelsEnum.Stereo Then
                source = New MonoToStereoSampleProvider(source)
            ElseIf source.WaveFormat.Channels = 2 AndAlso fmt.Channels = AudioFormat.ChannelsEnum.Mono Then
                source = New StereoToMonoSampleProvider(source)
            End If
            If source.WaveFormat.SampleRate <> fmt.SampleRate Then source = New WdlResamplingSampleProvider(source, fmt.SampleRate)

            ' WAV PCM is written straight to the destination; MP3 and IMA ADPCM are encoded by ffmpeg
            ' from 16 bit PCM
            Dim isPcm As Boolean = fmt.FormatType <> AudioFormat.FormatTypeEnum.MP3 AndAlso fmt.WavFormatTag = AudioFormat.WavFormatTagsEnum.Wav
            Dim pcmFile As String = destinationFile
            If Not isPcm Then
                pcmFile = ___BRGeneral.GetTempFilename("wav")
                tempFiles.Add(pcmFile)
            End If
            Dim samples As IWaveProvider = If(isPcm AndAlso fmt.BitsPerSample = 24, New SampleToWaveProvider24(source), New SampleToWaveProvider16(source))

            ret = WritePcm(samples, pcmFile, duration)
            If ret <> CopyResultEnum.Success OrElse isPcm Then Return ret

            ret = CopyResultEnum.ConversionFailed
            ' An IMA ADPCM block of 1024 bytes holds (1024 - 4 * channels) * 2 / channels + 1 samples;
            ' ffmpeg writes the header's byte rate from the bit rate it is given
            Dim ch As Integer = samples.WaveFormat.Channels
            Dim imaBitRate As Long = CLng(8L * samples.WaveFormat.SampleRate * 1024 / ((1024 - 4 * ch) * 2 \ ch + 1))
            Dim codec As String = If(fmt.FormatType = AudioFormat.FormatTypeEnum.MP3, $"libmp3lame -b:a {CInt(fmt.BitRate)}k -f mp3", $"adpcm_ima_wav -block_size 1024 -b:a {imaBitRate} -f wav")
            If RunFfmpeg($"-i ""{pcmFile}"" -c:a {codec} ""{destinationFile}""") Then ret = CopyResultEnum.Success

        Catch ex As Exception
            ___BRDebug.AppendException(ex)
            ret = CopyResultEnum.ConversionFailed
        Finally
            reader?.Dispose()
            For Each f In tempFiles
                If File.Exists(f) Then File.Delete(f)
            Next
            If ret <> CopyResultEnum.Success AndAlso File.Exists(destinationFile) Then File.Delete(destinationFile)
        End Try

        Return ret

    End Function

    ''' <summary>
    ''' Writes the samples as a WAV file in blocks of a tenth of a second, raising the progress event
    ''' after each block.
    ''' </summary>
    Private Function WritePcm(samples As IWaveProvider, fileName As String, duration As TimeSpan) As CopyResultEnum
        Dim wf As WaveFormat = samples.WaveFormat
        Dim total As Double = Math.Max(1, duration.TotalSeconds * wf.AverageBytesPerSecond)
        Dim buffer((wf.SampleRate \ 10) * wf.BlockAlign - 1) As Byte
        Using writer As New WaveFileWriter(fileName, wf)
            Do
                Dim read As Integer = samples.Read(buffer, 0, buffer.Length)
                If read = 0 Then Return CopyResultEnum.Success
                writer.Write(buffer, 0, read)
                Dim cancel As Boolean
                RaiseEvent AddAudioProgressEvent(CSng(Math.Min(100, writer.Length * 100 / total)), cancel)
                If cancel Then Return CopyResultEnum.Cancelled
            Loop
        End Using
    End Function

    ''' <summary>
    ''' True for a RIFF WAVE file holding PCM or float samples, which NAudio reads itself.
    ''' </summary>
    Private Shared Function IsPlainWav(fileName As String) As Boolean
        Try
            Using r As New WaveFileReader(fileName)
                Return r.WaveFormat.Encoding = WaveFormatEncoding.Pcm OrElse r.WaveFormat.Encoding = WaveFormatEncoding.IeeeFloat OrElse r.WaveFormat.Encoding = WaveFormatEncoding.Extensible
            End Using
        Catch ex As FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs ffmpeg (from the path) on the arguments, overwriting its output; True when it succeeded.
    ''' </summary>
    Private Shared Function RunFfmpeg(arguments As String) As Boolean
        Dim psi As New ProcessStartInfo("ffmpeg", "-hide_banner -loglevel error -nostdin -y " & arguments) With {
            .UseShellExecute = False, .CreateNoWindow = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(psi)
            Dim errors As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then ___BRDebug.Append($"ffmpeg {arguments} failed: {errors}", DebugMode.Normal)
            Return p.ExitCode = 0
        End Using
    End Function

    ''' <summary>
    ''' An MP3 file as float samples, decoded by NLayer.
    ''' </summary>
    Private Class MpegSampleProvider
        Implements ISampleProvider, IDisposable

        Private ReadOnly mFile As NLayer.MpegFile

        Public Sub New(fileName As String)
            mFile = New NLayer.MpegFile(fileName)
            WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(mFile.SampleRate, mFile.Channels)
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements ISampleProvider.WaveFormat

        Public ReadOnly Property Duration As TimeSpan
            Get
                Return mFile.Duration
            End Get
        End Property

        Public Function Read(buffer() As Single, offset As Integer, count As Integer) As Integer Implements ISampleProvider.Read
            Return mFile.ReadSamples(buffer, offset, count)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mFile.Dispose()
        End Sub
    End Class

End Class
