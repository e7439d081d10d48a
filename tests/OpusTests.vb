Imports System.IO
Imports GaldeLio.OpusAudio
Imports NAudio.Wave
Imports Xunit

Public Class OpusTests
    ''' <summary>
    ''' Writes a 16-bit WAV of a 440 Hz tone at half amplitude. The sample count is frames times
    ''' channels, and i \ channels is the frame index, so every channel of a frame holds the same
    ''' value: 2 channels and 48480 frames give 96960 samples.
    ''' </summary>
    Private Shared Function MakeWav(rate As Integer, channels As Integer, frames As Integer) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".wav")
        Using w As New WaveFileWriter(path, New WaveFormat(rate, 16, channels))
            For i = 0 To frames * channels - 1
                w.WriteSample(CSng(0.5 * Math.Sin(2 * Math.PI * 440 * (i \ channels) / rate)))
            Next
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Opens the file, reads its sample count and header, then closes the file before destroying
    ''' the handle. The channel count comes back through the ByRef argument, and only the open's
    ''' result is checked.
    ''' </summary>
    Private Shared Function OpusSamples(path As String, ByRef channels As Integer) As Long
        Dim api = OpusApi.CreateApi()
        Dim count As Long
        Dim header As New OpusApiHeader
        Assert.Equal(OpusApi.OpusErrorCodeEnum.Success, OpusApi.OpenFile(api, path))
        OpusApi.GetSampleCount(api, count)
        OpusApi.GetHeader(api, header)
        OpusApi.CloseFile(api)
        OpusApi.DestroyApi(api)
        channels = header.ChannelCount
        Return count
    End Function

    <Fact>
    Public Sub EncodedWavDecodesBackToTheSameLength()
        ' 48480 frames end inside a 20 ms packet, so the last granule position must cut the padding.
        Dim wav = MakeWav(48000, 2, 48480), opus = wav & ".opus", back = wav & ".back.wav"
        Assert.True(New OpusFileEncoder().EncodeFile(wav, opus, 2, 10, 128))
        Dim channels As Integer
        Assert.Equal(48480L, OpusSamples(opus, channels))
        Assert.Equal(2, channels)

        ' The decoded file must have the same length, and the peak of its first channel must lie
        ' near the 0.5 amplitude written.
        Assert.True(New OpusFileDecoder().DecodeFile(opus, back, 0, 48000, 2, 128, 0))
        Using r As New WaveFileReader(back)
            Assert.Equal(48480L, r.SampleCount)
            Dim peak = 0.0F
            Dim sample As Single()
            Do
                sample = r.ReadNextSampleFrame()
                If sample IsNot Nothing Then peak = Math.Max(peak, Math.Abs(sample(0)))
            Loop While sample IsNot Nothing
            Assert.InRange(peak, 0.4F, 0.6F)
        End Using
    End Sub

    <Fact>
    Public Sub CdRateMonoIsResampledAndRemixedBothWays()
        ' 44.1 kHz mono to stereo goes through AudioCompress2 on the way in (the encoder runs at 48 kHz),
        ' and back to 44.1 kHz mono on the way out.
        Dim wav = MakeWav(44100, 1, 44100), opus = wav & ".opus", back = wav & ".back.wav"
        Assert.True(New OpusFileEncoder().EncodeFile(wav, opus, 2))
        Dim channels As Integer
        ' One second at 44.1 kHz is 44100 frames, which is 48000 at 48 kHz; the range allows the
        ' resampling to lose up to 50 of them.
        Assert.InRange(OpusSamples(opus, channels), 47950L, 48000L)
        Assert.Equal(2, channels)

        Assert.True(New OpusFileDecoder().DecodeFile(opus, back, 0, 44100, 1, 128, 0))
        Using r As New WaveFileReader(back)
            Assert.Equal(44100, r.WaveFormat.SampleRate)
            Assert.Equal(1, r.WaveFormat.Channels)
            ' The way back allows up to 100 frames fewer than the 44100 written.
            Assert.InRange(r.SampleCount, 44000L, 44100L)
        End Using
    End Sub
End Class
