' Stand-in for the COM library PSqAUDIOCOMPRESS2Lib (AudioCompress2), over NAudio.Core: turns
' interleaved 16-bit arrays of one rate and channel count into 16-bit PCM bytes of another.
Imports NAudio.Dsp

Namespace PSqAUDIOCOMPRESS2Lib

  Public Enum FrequencyConstants
    FQ_48_KHZ = 48000
  End Enum

  Public Enum ChannelsConstants
    STEREO = 2
  End Enum

  Public Enum BitsPerSampleConstants
    BPS_16_BIT = 16
  End Enum

  Public Enum FormatTypeConstants
    WAV = 1
  End Enum

  ''' <summary>
  ''' Resamples and remixes blocks of samples; the state runs on from block to block until the next
  ''' InitEncoder.
  ''' </summary>
  Public Class AudioCompress2

    Private mInFrequency As Integer
    Private mInChannels As Integer
    Private mOutFrequency As Integer
    Private mOutChannels As Integer
    Private mResampler As WdlResampler

    ''' <summary>
    ''' The format of the arrays given to EncodeArray.
    ''' </summary>
    Public Sub SetFormatArray(frequency As Integer, channels As Integer)
      mInFrequency = frequency
      mInChannels = channels
    End Sub

    ''' <summary>
    ''' The format of the PCM bytes EncodeArray returns (16-bit samples).
    ''' </summary>
    Public Sub SetFormatPCM(frequency As Integer, channels As Integer, bitsPerSample As BitsPerSampleConstants)
      mOutFrequency = frequency
      mOutChannels = channels
    End Sub

    ''' <summary>
    ''' Starts a new stream with the formats set; the output is WAV PCM data.
    ''' </summary>
    Public Sub InitEncoder(format As FormatTypeConstants)
      If mInFrequency <= 0 OrElse mInChannels <= 0 OrElse mOutFrequency <= 0 OrElse mOutChannels <= 0 Then
        Throw New InvalidOperationException("SetFormatArray and SetFormatPCM must come before InitEncoder.")
      End If
      mResampler = Nothing
      If mInFrequency <> mOutFrequency Then
        mResampler = New WdlResampler()
        mResampler.SetMode(True, 2, False)
        mResampler.SetFilterParms()
        mResampler.SetFeedMode(True)
        mResampler.SetRates(mInFrequency, mOutFrequency)
      End If
    End Sub

    ''' <summary>
    ''' Takes interleaved Short() samples in the array format and returns Byte() PCM in the output
    ''' format. A mono output is the mean of the input channels; otherwise each output channel takes
    ''' the input channel of its number (repeating the input's channels when there are fewer).
    ''' </summary>
    Public Function EncodeArray(samples As Object) As Object
      Dim input = CType(samples, Short())
      Dim frames = input.Length \ mInChannels
      Dim mixed(frames * mOutChannels - 1) As Single
      For f = 0 To frames - 1
        For c = 0 To mOutChannels - 1
          If mOutChannels = 1 Then
            Dim sum As Single = 0
            For i = 0 To mInChannels - 1
              sum += input(f * mInChannels + i)
            Next
            mixed(f) = sum / mInChannels / 32768.0F
          Else
            mixed(f * mOutChannels + c) = input(f * mInChannels + c Mod mInChannels) / 32768.0F
          End If
        Next
      Next

      Dim output = mixed
      If mResampler IsNot Nothing AndAlso frames > 0 Then
        Dim inBuffer As Single() = Nothing
        Dim inOffset As Integer
        Dim needed = mResampler.ResamplePrepare(frames, mOutChannels, inBuffer, inOffset)
        Array.Copy(mixed, 0, inBuffer, inOffset, needed * mOutChannels)
        Dim maxFrames = CInt(CLng(frames) * mOutFrequency \ mInFrequency) + 2
        output = New Single(maxFrames * mOutChannels - 1) {}
        Dim outFrames = mResampler.ResampleOut(output, 0, needed, maxFrames, mOutChannels)
        Array.Resize(output, outFrames * mOutChannels)
      End If

      Dim bytes(output.Length * 2 - 1) As Byte
      For i = 0 To output.Length - 1
        Dim s = CShort(Math.Max(-32768.0, Math.Min(32767.0, Math.Round(output(i) * 32768.0))))
        bytes(2 * i) = CByte(s And &HFF)
        bytes(2 * i + 1) = CByte((s >> 8) And &HFF)
      Next
      Return bytes
    End Function

  End Class

End Namespace
