Imports System.IO
Imports GaldeLio.Multimedia5
Imports NAudio.Wave
Imports Xunit

Public Class MultimediaTests

    ' One second of a 440 Hz tone, 44.1 kHz stereo 16 bit.
    Private Shared Function MakeWav() As String
        Dim file As String = ___BRGeneral.GetTempFilename("wav")
        Using w As New WaveFileWriter(file, New WaveFormat(44100, 16, 2))
            For i = 0 To 44099
                ' A 440 Hz sine at half amplitude, written once for left and once for right; 44100
                ' frames at 44100 Hz make one second.
                Dim v = CSng(Math.Sin(i * 2 * Math.PI * 440 / 44100) * 0.5)
                w.WriteSample(v) : w.WriteSample(v)
            Next
        End Using
        Return file
    End Function

    Private Shared Function Copy(source As String, destination As String, format As AudioFormat) As CopyAudioFile.CopyResultEnum
        ' Every copy through this helper sets only the destination format and passes True as the
        ' last argument.
        Return New CopyAudioFile().CopyAudioFile(source, destination, New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = format}, True)
    End Function

    <Fact>
    Public Sub CopyAudioFileResamplesWavToMono()
        Dim src = MakeWav(), dst = ___BRGeneral.GetTempFilename("wav")
        Dim caf As New CopyAudioFile, lastPercent As Single
        ' The handler keeps only the latest percentage, so the final report is what gets checked.
        AddHandler caf.AddAudioProgressEvent, Sub(percent As Single, ByRef cancel As Boolean) lastPercent = percent
        Dim ret = caf.CopyAudioFile(src, dst, New CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = New AudioFormat With {.Channels = AudioFormat.ChannelsEnum.Mono, .SampleRate = AudioFormat.SamplerateEnum.Rate22050Hz}}, True)
        Assert.Equal(CopyAudioFile.CopyResultEnum.Success, ret)
        Assert.InRange(lastPercent, 99.0F, 100.0F)
        Using r As New WaveFileReader(dst)
            ' Rate and channels change to 22050 Hz mono, while the bit depth stays at the source's
            ' 16.
            Assert.Equal(New WaveFormat(22050, 16, 1), r.WaveFormat)
            Assert.InRange(r.TotalTime.TotalSeconds, 0.98, 1.02)
        End Using
        File.Delete(src) : File.Delete(dst)
    End Sub

    <Fact>
    Public Sub CopyAudioFileEncodesMp3AndImaAdpcm()
        Dim src = MakeWav(), mp3 = ___BRGeneral.GetTempFilename("mp3"), ima = ___BRGeneral.GetTempFilename("wav")
        ' Only the format type and a bit rate of 64 are set, and the MP3 keeps the source's 44100
        ' Hz stereo.
        Assert.Equal(CopyAudioFile.CopyResultEnum.Success, Copy(src, mp3, New AudioFormat With {.FormatType = AudioFormat.FormatTypeEnum.MP3, .BitRate = 64}))
        Using m As New NLayer.MpegFile(mp3)
            Assert.Equal(44100, m.SampleRate)
            Assert.Equal(2, m.Channels)
        End Using
        ' The MP3 is copied again to IMA ADPCM, 16000 Hz mono, which NAudio reports as DviAdpcm.
        Assert.Equal(CopyAudioFile.CopyResultEnum.Success, Copy(mp3, ima, New AudioFormat With {.WavFormatTag = AudioFormat.WavFormatTagsEnum.IMAAudioADPCM, .Channels = 1, .SampleRate = 16000}))
        Using r As New WaveFileReader(ima)
            Assert.Equal(WaveFormatEncoding.DviAdpcm, r.WaveFormat.Encoding)
            Assert.Equal(16000, r.WaveFormat.SampleRate)
            Assert.Equal(1, r.WaveFormat.Channels)
            ' The upper bound is wider than for the WAV copy, because this audio went through MP3
            ' decoding.
            Assert.InRange(r.TotalTime.TotalSeconds, 0.98, 1.2)
        End Using
        File.Delete(src) : File.Delete(mp3) : File.Delete(ima)
    End Sub

End Class
