' Encodes a whole audio file, or a tick-bounded section of it, into an Ogg Opus file and raises
' ProgressChanged as it goes. EncodeFile forwards to EncodeFileEx with -1 for both offsets.
' EncodeFileEx checks its arguments, deletes any existing output and reads an optional per-block
' delay from the 32-bit registry view. It then opens the input with the PSqAUDIOFILE2Lib reader
' and reads blocks of 16-bit samples, one second at a time. Each block goes straight to a
' Concentus OpusOggWriteStream, or first through an AudioCompress2 PCM converter. The Finally
' block closes the input, finishes the Ogg stream and reports 100 if it has not been reported yet.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common.Logging
Imports Concentus.Enums
Imports Concentus.Structs
Imports Concentus.Oggfile
Imports Microsoft.Win32

Public Class OpusFileEncoder

  ''' <summary>
  ''' Report progress 0-100.
  ''' </summary>
  Public Event ProgressChanged(sender As Object, e As ProgressChangedEventArgs)

  ''' <summary>
  ''' Encodes an audio file.
  ''' </summary>
  ''' <param name="inputFilePath">Path to file which should be encoded.</param>
  ''' <param name="outputFilePath">Path to encoded audio file which should be written.</param>
  ''' <param name="outputChannels">Number of output channels.</param>
  ''' <param name="encoderComplexity">Desired complexity value (0-10).</param>
  ''' <param name="outputBitRate">Audio bit rate in kbit/s.</param>
  ''' <returns>True if successful.</returns>
  Public Function EncodeFile(inputFilePath As String, outputFilePath As String, outputChannels As Integer, Optional encoderComplexity As Integer = 10, Optional outputBitRate As Integer = 128) As Boolean
    ' Passing -1 for both offsets makes EncodeFileEx skip seeking and read to the end of the file.
    Return EncodeFileEx(inputFilePath, -1, -1, outputFilePath, outputChannels, encoderComplexity, outputBitRate)
  End Function

  ''' <summary>
  ''' Encodes a section of an audio file.
  ''' </summary>
  ''' <param name="inputFilePath">Path to file which should be encoded.</param>
  ''' <param name="startOffsetTicks">Start offset in ticks.</param>
  ''' <param name="endOffsetTicks">End offset in ticks.</param>
  ''' <param name="outputFilePath">Path to encoded audio file which should be written.</param>
  ''' <param name="outputChannels">Number of output channels.</param>
  ''' <param name="encoderComplexity">Desired complexity value (0-10).</param>
  ''' <param name="outputBitRate">Audio bit rate in kbit/s.</param>
  ''' <returns>True if successful.</returns>
  Public Function EncodeFileEx(inputFilePath As String, startOffsetTicks As Long, endOffsetTicks As Long, outputFilePath As String, outputChannels As Integer, Optional encoderComplexity As Integer = 10, Optional outputBitRate As Integer = 128) As Boolean
    ' DebugStr is reused for every logged message and as the text of each exception thrown here.
    Dim DebugStr As String = ""
    ___BRDebug.InitDebug(DebugStr, Environment.GetCommandLineArgs().ToList())
    If Not My.Computer.FileSystem.FileExists(inputFilePath) Then
      DebugStr = String.Format("The file {0} was not found.", inputFilePath)
      ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
      Throw New System.IO.FileNotFoundException(DebugStr)
    End If

    If String.IsNullOrWhiteSpace(outputFilePath) Then
      DebugStr = "outputFilePath cannot be empty."
      ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
      Throw New ArgumentException(DebugStr)
    End If

    ' Only mono or stereo pass, matching the channel counts the Opus encoder is created with
    ' below.
    If Not (outputChannels = 1 Or outputChannels = 2) Then
      DebugStr = "outputChannels is invalid."
      ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
      Throw New ArgumentException(DebugStr)
    End If

    ' Any existing output is removed first. If the delete fails, the error is logged and rethrown,
    ' so encoding never starts.
    If My.Computer.FileSystem.FileExists(outputFilePath) Then
      Try
        GeneralEx.DFSDelete(outputFilePath)
      Catch ex As Exception
        ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
        Throw
      End Try
    End If

    Const KEY_PATH_OPUS As String = "SOFTWARE\GaldeLio\Converters\Opus"

    Dim delayMS As Integer = 0
    ' If the key is missing, OpenSubKey returns Nothing and the GetValue call throws. The empty
    ' Catch swallows that, so the delay stays 0.
    Try
      Using hklm As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32)
        Using keyOpus As RegistryKey = hklm.OpenSubKey(KEY_PATH_OPUS, False)

          delayMS = CInt(keyOpus.GetValue("ProcessDelayMs", delayMS))
        End Using
      End Using
    Catch ex As Exception
    End Try
    ' The delay passes through ModGeneral.ToRange with limits 0 and 2000 before it is used as a
    ' sleep per block.
    delayMS = ModGeneral.ToRange(delayMS, 0, 2 * 1000)

    DebugStr = String.Format("Opus encoding pass delay is {0}", delayMS)
    ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)

    Dim opusOggWriteStream As OpusOggWriteStream = Nothing

    Dim audioFile2 As New PSqAUDIOFILE2Lib.AudioFile2()
    Dim audioCompress2 As PSqAUDIOCOMPRESS2Lib.AudioCompress2 = Nothing

    Dim secondsRead As Double = 0
    Dim startOffsetSamples As Long = 0
    Dim endOffsetSamples As Long = 0

    Dim reportedProgress As Integer = -1

    audioFile2.OpenFile(inputFilePath, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)

    Dim requireAudioCompressorPCM As Boolean

    ' At 44 kHz input, or when the input channel count differs from outputChannels, the reader
    ' keeps the file's own format and AudioCompress2 converts it. Otherwise the reader itself is
    ' asked for 48 kHz with outputChannels.
    If audioFile2.Frequency = PSqAUDIOFILE2Lib.FrequencyConstants.FQ_44_KHZ Or audioFile2.nChannels <> outputChannels Then
      audioFile2.SetFormatArray(audioFile2.Frequency, audioFile2.nChannels)
      requireAudioCompressorPCM = True
    Else
      audioFile2.SetFormatArray(PSqAUDIOFILE2Lib.FrequencyConstants.FQ_48_KHZ, outputChannels)
    End If

    'Calculate start and end offsets in samples.
    If startOffsetTicks > -1 Then
      ' Ticks become seconds, then samples per channel at the file frequency. For example,
      ' 10,000,000 ticks (one second) at 48000 Hz give 48000.
      startOffsetSamples = CLng(TimeSpan.FromTicks(startOffsetTicks).TotalSeconds * CInt(audioFile2.Frequency))

      If startOffsetSamples > 0 Then
        audioFile2.SeekFile(CInt(startOffsetSamples), PSqAUDIOFILE2Lib.FileSeekConstants.BEGIN_POS)
      End If
    End If

    ' An end offset at or before the start is ignored. In that case endOffsetSamples stays 0 and
    ' reading runs to the end of the file.
    If endOffsetTicks > -1 AndAlso endOffsetTicks > startOffsetTicks Then
      endOffsetSamples = CLng(TimeSpan.FromTicks(endOffsetTicks).TotalSeconds * CInt(audioFile2.Frequency))
    End If

    'Calculate total amount of audio reading.
    Dim totalMs As Double
    Dim sampleIndex As Long = 0
    Dim lastBlock As Boolean

    If endOffsetSamples > 0 Then
      ' Milliseconds, to match Duration and the seconds * 1000 in the progress formula. For
      ' example, 96000 samples at 48000 Hz give 2000 ms.
      totalMs = (endOffsetSamples - startOffsetSamples) / CInt(audioFile2.Frequency) * 1000 'Range ms.
    Else
      ' Without an end, reading runs from the start offset to the end of the file.
      totalMs = audioFile2.Duration - startOffsetSamples / CInt(audioFile2.Frequency) * 1000
    End If

    ' The converter takes the input format as its source and 16-bit PCM at 48 kHz with
    ' outputChannels as its target. The source format is set both before and after the target.
    If requireAudioCompressorPCM Then
      audioCompress2 = New PSqAUDIOCOMPRESS2Lib.AudioCompress2()
      audioCompress2.SetFormatArray(CInt(audioFile2.Frequency), audioFile2.nChannels)
      audioCompress2.SetFormatPCM(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, outputChannels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
      audioCompress2.SetFormatArray(CInt(audioFile2.Frequency), audioFile2.nChannels)
      audioCompress2.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
    End If

    Using opusOutputStream As New FileStream(outputFilePath, FileMode.Create)


      Try
        ' The encoder always runs at 48000 Hz, which is the rate both sample paths above aim at.
        Dim enc = New OpusEncoder(48000, outputChannels, OpusApplication.OPUS_APPLICATION_AUDIO)
        ' A complexity outside 0 to 10 falls back to 10.
        If encoderComplexity >= 0 AndAlso encoderComplexity <= 10 Then
          enc.Complexity = encoderComplexity
        Else
          enc.Complexity = 10
        End If

        ' The kbit/s value passes through ToRange with 6 and 510 and is then multiplied by 1024,
        ' so the default 128 gives 131072.
        enc.Bitrate = ModGeneral.ToRange(outputBitRate, 6, 510) * 1024
        opusOggWriteStream = New OpusOggWriteStream(enc, opusOutputStream)
        ' Each read asks for one second of audio at the file frequency.
        Dim readSamples As Integer = CInt(audioFile2.Frequency)
        Do
          ' When the next block would reach the end offset, it is cut to the remaining samples and
          ' marked last. For example, start 0, with 48000 already read and an end of 90000, leaves
          ' a final block of 42000.
          If endOffsetSamples > 0 AndAlso (startOffsetSamples + sampleIndex + readSamples) >= endOffsetSamples Then
            readSamples = CInt(endOffsetSamples - (startOffsetSamples + sampleIndex))
            lastBlock = True
          End If

          ' A zero or negative count stops the loop without reading. This happens, for example,
          ' when the position already lies at or past the end offset.
          If readSamples <= 0 Then Exit Do

          Dim inputSamples As Short() = CType(audioFile2.ReadFile(readSamples), Short())

          ' A Nothing or empty array means the input is exhausted.
          If inputSamples Is Nothing OrElse inputSamples.Length = 0 Then Exit Do

          ' A frame count per channel. For example, 96000 stereo shorts give 48000 frames.
          Dim readFrames = CLng(inputSamples.Length / audioFile2.nChannels)

          sampleIndex = sampleIndex + readFrames

          secondsRead = secondsRead + (readFrames / CInt(audioFile2.Frequency))

          ' The configured delay is applied once per block, after counting and before encoding.
          Thread.Sleep(delayMS)

          If requireAudioCompressorPCM Then
            ' The converter returns bytes. BlockCopy turns each pair of bytes into one Short in
            ' machine byte order, so 4096 bytes become 2048 samples.
            Dim bytes As Byte() = CType(audioCompress2.EncodeArray(inputSamples), Byte())

            Dim bufferShorts As Short() = New Short(bytes.Length / 2 - 1) {}
            Buffer.BlockCopy(bytes, 0, bufferShorts, 0, bytes.Length)

            opusOggWriteStream.WriteSamples(bufferShorts, 0, bufferShorts.Length)
          Else
            opusOggWriteStream.WriteSamples(inputSamples, 0, inputSamples.Length)
          End If

          ' Progress is the time read as a share of totalMs, turned into a percentage and limited
          ' by ToRange to 0 through 100. For example, 1 second read of a 2000 ms range gives 50.
          Dim progress As Integer = CInt(ModGeneral.ToRange((secondsRead * 1000) / totalMs * 100, 0.0, 100.0))
          ' A value is raised only when it changes, so repeated percentages are not reported
          ' twice.
          If progress <> reportedProgress Then
            RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(progress, Nothing))
            reportedProgress = progress
          End If

        Loop Until lastBlock

        ' Any exception during encoding makes the function return False instead of propagating,
        ' and the Finally block still runs.
        Return True
      Catch ex As Exception
        Return False
      Finally
        audioFile2.CloseFile()

        If opusOggWriteStream IsNot Nothing Then
          ' Finish is called before the enclosing Using disposes the FileStream it writes to.
          opusOggWriteStream.Finish()
          opusOggWriteStream = Nothing
        End If

        ' A final 100 is reported on every exit from the Try block, including an early stop or an
        ' exception, unless 100 was already raised.
        If reportedProgress < 100 Then RaiseEvent ProgressChanged(Me, New ProgressChangedEventArgs(100, Nothing))
      End Try


    End Using

  End Function

End Class
