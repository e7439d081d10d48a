Imports System.IO
Imports Xunit

''' <summary>
''' MLConverter5.exe (004) run under mono on job files; sources are a second of tone made by ffmpeg,
''' destinations are read back by ffprobe.
''' </summary>
Public Class ConverterTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temp directory per instance; xUnit creates a new instance for each test, and Dispose
    ''' deletes the directory with all its contents.
    ''' </summary>
    Private ReadOnly mDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString)).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mDir, True)
    End Sub

    ' Runs ffmpeg or ffprobe and gives its output.
    Private Shared Function Ffmpeg(program As String, arguments As String) As String
        ' "-v error" keeps the tools quiet except for errors. Output is read to the end before
        ' WaitForExit, so a full pipe cannot stall the tool.
        Using p = Process.Start(New ProcessStartInfo(program, "-v error " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim
        End Using
    End Function

    ' Codec, rate and channels of the file's audio.
    Private Shared Function Probe(file As String) As String
        ' Prints one line per stream such as "pcm_s16le,22050,1", the form the expected values
        ' use.
        Return Ffmpeg("ffprobe", $"-show_entries stream=codec_name,sample_rate,channels -of csv=p=0 ""{file}""")
    End Function

    ' Seconds (one unless given) of 440 Hz stereo tone in the file's format (by its extension).
    Private Function MakeSource(name As String, Optional seconds As Integer = 1) As String
        Dim file = Path.Combine(mDir, name)
        ' Opus sources are made at 48000 Hz and all other sources at 44100 Hz; two channels in
        ' either case.
        Ffmpeg("ffmpeg", $"-f lavfi -i sine=d={seconds} -ac 2 -ar {If(name.EndsWith(".opus"), 48000, 44100)} ""{file}""")
        Return file
    End Function

    ' Writes the job file (when given lines) and runs the converter on it; Linux keeps the exit code's low byte only.
    Private Shared Function Convert(job As String, ParamArray lines As String()) As Integer
        ' With no lines, the job file is not written, so a missing job path stays missing.
        If lines.Length > 0 Then File.WriteAllLines(job, lines.Concat({"INFREQUENCY=44100", "INCHANNELS=2", "OUTBITS=16", "TIMEOUT=60000"}))
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MLConverter5.exe")
        Using p = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" ""/JOB={job}""") With {.UseShellExecute = False})
            p.WaitForExit()
            ' Masks to the low byte, so results compare equal with Code's values.
            Return p.ExitCode And &HFF
        End Using
    End Function

    Private Shared Function Code(value As ModCommon.ConverterReturnCodeEnum) As Integer
        ' Keeps the low byte only, as the exit code does; for example 257 gives 1.
        Return value And &HFF
    End Function

    ''' <summary>
    ''' Each row gives the source name and format number, the destination name and format number,
    ''' the rate, the channels, the kbps, and the line ffprobe should print.
    ''' </summary>
    <Theory>
    <InlineData("in.wav", 1, "out.wav", 1, 22050, 1, 0, "pcm_s16le,22050,1")>
    <InlineData("in.wav", 1, "out.wav", 1, 44100, 2, 0, "pcm_s16le,44100,2")>
    <InlineData("in.wav", 1, "out.mp3", 2, 44100, 2, 128, "mp3,44100,2")>
    <InlineData("in.wav", 1, "out.wav", 6, 22050, 1, 0, "adpcm_ima_wav,22050,1")>
    <InlineData("in.mp3", 2, "out.wav", 1, 48000, 2, 0, "pcm_s16le,48000,2")>
    <InlineData("in.wav", 1, "out.opus", 5, 48000, 1, 64, "opus,48000,1")>
    <InlineData("in.opus", 5, "out.wav", 1, 44100, 2, 0, "pcm_s16le,44100,2")>
    <InlineData("in.opus", 5, "out.opus", 5, 48000, 1, 32, "opus,48000,1")>
    <InlineData("in.wav", 1, "out.aac", 4, 44100, 2, 128, "aac,44100,2")>
    Public Sub ConvertsEachRoute(source As String, inFormat As Integer, dest As String, outFormat As Integer, rate As Integer, channels As Integer, kbps As Integer, expected As String)
        Dim src = MakeSource(source), dst = Path.Combine(mDir, dest)
        ' 0 is the converter's success code.
        Assert.Equal(0, Convert(Path.Combine(mDir, "a.job"), "SOURCE=" & src, "DEST=" & dst, $"INFORMAT={inFormat}", $"OUTFORMAT={outFormat}", $"OUTFREQUENCY={rate}", $"OUTCHANNELS={channels}", $"OUTKBPS={kbps}"))
        Assert.Equal(expected, Probe(dst))
    End Sub

    <Fact>
    Public Sub MissingJobFileIsReported()
        Assert.Equal(Code(ModCommon.ConverterReturnCodeEnum.JobFileNotFound), Convert(Path.Combine(mDir, "none.job")))
    End Sub

    <Fact>
    Public Sub MissingSourceIsOkOnlyWhenDestExists()
        Dim job = Path.Combine(mDir, "a.job"), dst = Path.Combine(mDir, "out.wav")
        Dim lines = {"SOURCE=" & Path.Combine(mDir, "none.wav"), "DEST=" & dst, "INFORMAT=1", "OUTFORMAT=1", "OUTFREQUENCY=22050", "OUTCHANNELS=1"}
        ' No source and no destination gives SourceFileNotFound.
        Assert.Equal(Code(ModCommon.ConverterReturnCodeEnum.SourceFileNotFound), Convert(job, lines))
        File.WriteAllText(dst, "earlier run")
        ' With the destination present, the same job returns 0 and leaves the destination
        ' untouched.
        Assert.Equal(0, Convert(job, lines))
        Assert.Equal("earlier run", File.ReadAllText(dst))
    End Sub

    <Fact>
    Public Sub InvalidOutFormatWritesNothing()
        Dim dst = Path.Combine(mDir, "out.mp2")
        ' Format number 7 is rejected, and no destination file is created.
        Assert.Equal(Code(ModCommon.ConverterReturnCodeEnum.InvalidFormat), Convert(Path.Combine(mDir, "a.job"), "SOURCE=" & MakeSource("in.wav"), "DEST=" & dst, "INFORMAT=1", "OUTFORMAT=7", "OUTFREQUENCY=44100", "OUTCHANNELS=2"))
        Assert.False(File.Exists(dst))
    End Sub

    <Fact>
    Public Sub DeleteSrcDeletesOnlyAnotherSource()
        Dim job = Path.Combine(mDir, "a.job"), src = MakeSource("in.wav"), dst = Path.Combine(mDir, "out.wav")
        ' Converting to a different file with DELETESRC=1 removes the source.
        Assert.Equal(0, Convert(job, "SOURCE=" & src, "DEST=" & dst, "INFORMAT=1", "OUTFORMAT=1", "OUTFREQUENCY=22050", "OUTCHANNELS=1", "DELETESRC=1"))
        Assert.False(File.Exists(src))
        ' Converted in place: the source is the new file and stays.
        Assert.Equal(0, Convert(job, "SOURCE=" & dst, "DEST=" & dst, "INFORMAT=1", "OUTFORMAT=1", "OUTFREQUENCY=8000", "OUTCHANNELS=1", "DELETESRC=1"))
        ' 8000 Hz shows the in-place conversion happened and the file was kept.
        Assert.Equal("pcm_s16le,8000,1", Probe(dst))
    End Sub

    <Fact>
    Public Sub CtrlCEndsTheRunAndKeepsTheSource()
        ' 120 seconds of audio, so encoding is still running when Ctrl+C arrives three seconds
        ' later.
        Dim job = Path.Combine(mDir, "a.job"), src = MakeSource("in.wav", 120), dst = Path.Combine(mDir, "out.opus")
        ' This content must survive the interrupted run.
        File.WriteAllText(dst, "earlier run")
        File.WriteAllLines(job, {"SOURCE=" & src, "DEST=" & dst, "INFORMAT=1", "OUTFORMAT=5", "OUTFREQUENCY=48000", "OUTCHANNELS=2", "OUTKBPS=64", "DELETESRC=1", "INFREQUENCY=44100", "INCHANNELS=2"})
        ' script runs the converter on a terminal, where Ctrl+C is typed while it encodes.
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MLConverter5.exe")
        ' script -q -c runs the command on a pseudo-terminal, with the typescript sent to
        ' /dev/null, so a typed Ctrl+C reaches the converter as a terminal interrupt.
        Using p = Process.Start(New ProcessStartInfo("script", $"-qc ""mono '{exe}' '/JOB={job}'"" /dev/null") With {.UseShellExecute = False, .RedirectStandardInput = True})
            Threading.Thread.Sleep(3000)
            ' ChrW(3) is the character the terminal turns into an interrupt.
            p.StandardInput.Write(ChrW(3))
            p.StandardInput.Flush()
            ' The run must end within five seconds of the interrupt.
            Assert.True(p.WaitForExit(5000))
        End Using
        Assert.True(File.Exists(src))
        Assert.Equal("earlier run", File.ReadAllText(dst))
    End Sub

    <Fact>
    Public Sub FileConverterTimesTheConversion()
        Dim converter As New MLCore5.FileConverter With {.ConverterPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MLConverter5.exe")}
        ' RootDir ends with a separator.
        Dim args As New MLCore5.FileConverter.FileConverterParams With {.SourceFile = MakeSource("in.wav", 60), .DestFile = Path.Combine(mDir, "out.opus"),
            .RootDir = mDir & Path.DirectorySeparatorChar, .IsLogProcessorConversion = False, .InFrequency = 44100, .InChannels = 2,
            .OutFormat = New MLCore5.LoggingAudioFormat(MLCore5.LoggingAudioFormat.FileFormat.OPUS, MLCore5.LoggingAudioFormat.AudioChannels.Stereo, 48000, 16, 64)}
        Dim watch = Stopwatch.StartNew
        Assert.Equal(0, converter.Convert(args))
        ' Whole seconds with a one-second margin below; for example, 4.3 s elapsed allows 3 to 5.
        Assert.InRange(converter.TimeTakenSs, Math.Floor(watch.Elapsed.TotalSeconds) - 1, Math.Ceiling(watch.Elapsed.TotalSeconds))
    End Sub

    <Fact>
    Public Sub DeleteJobDeletesTheJobFile()
        Dim job = Path.Combine(mDir, "a.job")
        ' DELETEJOB=1 makes the converter remove its own job file after the run.
        Assert.Equal(0, Convert(job, "SOURCE=" & MakeSource("in.wav"), "DEST=" & Path.Combine(mDir, "out.wav"), "INFORMAT=1", "OUTFORMAT=1", "OUTFREQUENCY=22050", "OUTCHANNELS=1", "DELETEJOB=1"))
        Assert.False(File.Exists(job))
    End Sub

End Class
