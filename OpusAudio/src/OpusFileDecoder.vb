Imports System.IO
Imports Concentus.Structs
Imports Concentus.Oggfile

Public Class OpusFileDecoder

  ''' <summary>
  ''' Decodes an Ogg Opus file into a 16-bit PCM WAV file, or through one into MP3 or IMA ADPCM.
  ''' </summary>
  ''' <param name="inputFilePath">Path to the Opus file which should be decoded.</param>
  ''' <param name="outputFilePath">Path to the file which should be written.</param>
  ''' <param name="outputFormat">Output file type (AudioFormat.FormatTypeEnum): MP3, else WAV.</param>
  ''' <param name="outputSampleRate">Output sample rate in Hz.</param>
  ''' <param name="outputChannels">Number of output channels.</param>
  ''' <param name="outputBitRate">Bit rate in kbit/s of an MP3 output; WAV has none.</param>
  ''' <param name="wavFormatTag">WAV format tag of a WAV output (AudioFormat.WavFormatTagsEnum): PCM or IMA ADPCM.</param>
  ''' <returns>True if successful.</returns>
  Public Function DecodeFile(inputFilePath As String, outputFilePath As String, outputFormat As Integer, outputSampleRate As Integer, outputChannels As Integer, outputBitRate As Integer, wavFormatTag As Integer) As Boolean
    Dim DebugStr As String = ""
    If Not My.Computer.FileSystem.FileExists(inputFilePath) Then
      DebugStr = String.Format("The file {0} was not found.", inputFilePath)
      ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
      Throw New System.IO.FileNotFoundException(DebugStr)
    End If

    If Not (outputChannels = 1 Or outputChannels = 2) Then
      DebugStr = "outputChannels is invalid."
      ___BRDebug.Append(DebugStr, DebugMode.Normal, DebugIndent.None)
      Throw New ArgumentException(DebugStr)
    End If

    If My.Computer.FileSystem.FileExists(outputFilePath) Then
      GeneralEx.DFSDelete(outputFilePath)
    End If

    Dim audioFile2 As New PSqAUDIOFILE2Lib.AudioFile2()
    Dim audioCompress2 As PSqAUDIOCOMPRESS2Lib.AudioCompress2 = Nothing
    ' MP3 and IMA ADPCM are written from a decoded WAV by Multimedia5's CopyAudioFile.
    Dim encoded As Boolean = outputFormat = Multimedia5.AudioFormat.FormatTypeEnum.MP3 OrElse wavFormatTag = Multimedia5.AudioFormat.WavFormatTagsEnum.IMAAudioADPCM
    Dim wavFilePath As String = If(encoded, ___BRGeneral.GetTempFilename("wav"), outputFilePath)

    Try
      Using opusInputStream As New FileStream(inputFilePath, FileMode.Open, FileAccess.Read)
        ' The decoder gives the output channel count whatever the file holds, always at 48 kHz.
        Dim oggReader As New OpusOggReadStream(New OpusDecoder(48000, outputChannels), opusInputStream)

        audioFile2.SetFormatPCM(outputSampleRate, outputChannels, PSqAUDIOFILE2Lib.BitsPerSampleConstants.BPS_16_BIT)
        audioFile2.CreateFile(wavFilePath, PSqAUDIOFILE2Lib.FormatTypeConstants.WAV)
        If audioFile2.Status = 0 Then Throw New IOException("Could not create the file " & wavFilePath)

        ' Another output rate goes through audioCompress2.
        If outputSampleRate <> 48000 Then
          audioCompress2 = New PSqAUDIOCOMPRESS2Lib.AudioCompress2()
          audioCompress2.SetFormatArray(PSqAUDIOCOMPRESS2Lib.FrequencyConstants.FQ_48_KHZ, outputChannels)
          audioCompress2.SetFormatPCM(outputSampleRate, outputChannels, PSqAUDIOCOMPRESS2Lib.BitsPerSampleConstants.BPS_16_BIT)
          audioCompress2.InitEncoder(PSqAUDIOCOMPRESS2Lib.FormatTypeConstants.WAV)
        End If

        Do
          Dim samples As Short() = oggReader.DecodeNextPacket()
          If samples Is Nothing Then Exit Do

          If audioCompress2 IsNot Nothing Then
            Dim bytes As Byte() = CType(audioCompress2.EncodeArray(samples), Byte())
            samples = New Short(bytes.Length \ 2 - 1) {}
            Buffer.BlockCopy(bytes, 0, samples, 0, bytes.Length)
          End If

          audioFile2.WriteFile(samples)
        Loop
      End Using
      audioFile2.CloseFile()

      If encoded Then
        Dim format As New Multimedia5.AudioFormat With {.FormatType = outputFormat, .BitRate = outputBitRate, .WavFormatTag = wavFormatTag, .Channels = outputChannels, .SampleRate = outputSampleRate}
        Return New Multimedia5.CopyAudioFile().CopyAudioFile(wavFilePath, outputFilePath, New Multimedia5.CopyAudioFile.CopyAudioFileParams With {.DestinationFormat = format}, True) = Multimedia5.CopyAudioFile.CopyResultEnum.Success
      End If
      Return True
    Catch ex As Exception
      ' Errors during decoding return False. Argument and file errors above throw instead.
      ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
      Return False
    Finally
      audioFile2.CloseFile()
      If encoded AndAlso My.Computer.FileSystem.FileExists(wavFilePath) Then GeneralEx.DFSDelete(wavFilePath)
    End Try

  End Function

End Class
