Imports System.Text.RegularExpressions

''' <summary>
''' The audio format of a log's files, held in the settings as text of the form
''' Format="WAV" Channels="2" Frequency="44100" BitRate="128" BitsPerSample="16".
''' </summary>
Public Class LoggingAudioFormat

    ''' <summary>
    ''' These numbers travel in converter job files (InFormat, OutFormat), so they must not change.
    ''' 0 is no format.
    ''' </summary>
    Public Enum FileFormat
        WAV = 1
        MP3 = 2
        WMA = 3
        AAC = 4
        OPUS = 5
        IMAADPCM = 6
        MP2 = 7
    End Enum

    ''' <summary>
    ''' The kind of source a log records, stored in [Log].[StreamType]. The parts name the sound card
    ''' kind and the internet kind in several ways; each name below is one of these two values.
    ''' </summary>
    Public Enum StreamType
        Soundcard = 1
        DirectShow = Soundcard
        Device = Soundcard
        Hardware = Soundcard
        eHardwareInput = Soundcard
        DABRadio = Soundcard
        NetworkStream = 2
        Network = NetworkStream
        eInternetStream = NetworkStream
    End Enum

    ''' <summary>
    ''' The number is the channel count.
    ''' </summary>
    Public Enum AudioChannels
        Mono = 1
        Stereo = 2
    End Enum

    ''' <summary>
    ''' The number is the sample rate in Hz.
    ''' </summary>
    Public Enum AudioFrequency
        Hz44100 = 44100
        Hz48000 = 48000
    End Enum

    Public Enum AudioBitsPerSample
        br16Bit = 16
    End Enum

    ''' <summary>
    ''' The number is the bit rate in kbps.
    ''' </summary>
    Public Enum AudioBitRate
        Kbps_64 = 64
        Kbps_128 = 128
    End Enum

    Public Property Format As FileFormat
    Public Property Channels As AudioChannels
    Public Property Frequency As AudioFrequency
    Public Property BitsPerSample As AudioBitsPerSample
    Public Property BitRate As AudioBitRate

    Public Sub New(format As FileFormat, channels As AudioChannels, frequency As AudioFrequency, bitsPerSample As AudioBitsPerSample, bitRate As AudioBitRate)
        Me.Format = format
        Me.Channels = channels
        Me.Frequency = frequency
        Me.BitsPerSample = bitsPerSample
        Me.BitRate = bitRate
    End Sub

    ''' <summary>
    ''' The file extension of this format, with its dot. IMA ADPCM is held in a WAV file.
    ''' </summary>
    Public ReadOnly Property Extension As String
        Get
            If Format = FileFormat.IMAADPCM Then Return ".wav"
            Return "." & Format.ToString.ToLower
        End Get
    End Property

    Public Shared Function [Default]() As LoggingAudioFormat
        Return New LoggingAudioFormat(FileFormat.WAV, AudioChannels.Stereo, AudioFrequency.Hz44100, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_128)
    End Function

    Public Shared Function DefaultPreviewFormat() As LoggingAudioFormat
        Return New LoggingAudioFormat(FileFormat.OPUS, AudioChannels.Stereo, AudioFrequency.Hz48000, AudioBitsPerSample.br16Bit, AudioBitRate.Kbps_64)
    End Function

    ''' <summary>
    ''' Reads the text that ToString writes. Format may be a name or its number. Returns Nothing when
    ''' a field is missing or not a number, the format is unknown, or channels, frequency or bits are
    ''' not above zero.
    ''' </summary>
    Public Shared Function FromString(text As String) As LoggingAudioFormat
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(If(text, ""), "(\w+)\s*=\s*""([^""]*)""")
            fields(m.Groups(1).Value) = m.Groups(2).Value.Trim
        Next
        For Each name In {"Format", "Channels", "Frequency", "BitRate", "BitsPerSample"}
            If Not fields.ContainsKey(name) Then Return Nothing
        Next

        Dim fmt As FileFormat
        If Not [Enum].TryParse(fields("Format"), True, fmt) OrElse Not [Enum].IsDefined(GetType(FileFormat), fmt) Then Return Nothing

        Dim numbers(3) As Integer
        Dim names = {"Channels", "Frequency", "BitRate", "BitsPerSample"}
        For i = 0 To 3
            If Not Integer.TryParse(fields(names(i)), numbers(i)) OrElse numbers(i) < If(i = 2, 0, 1) Then Return Nothing
        Next
        Return New LoggingAudioFormat(fmt, numbers(0), numbers(1), numbers(3), numbers(2))
    End Function

    Public Overrides Function ToString() As String
        Return $"Format=""{Format}"" Channels=""{CInt(Channels)}"" Frequency=""{CInt(Frequency)}"" BitRate=""{CInt(BitRate)}"" BitsPerSample=""{CInt(BitsPerSample)}"""
    End Function

    ''' <summary>
    ''' For people, e.g. "OPUS, 128 kbps, 44100 Hz, Stereo"; PCM formats show no bit rate.
    ''' </summary>
    Public Function ToNiceString() As String
        Dim rate = If(Format = FileFormat.WAV OrElse Format = FileFormat.IMAADPCM, $"{CInt(BitsPerSample)} bit", $"{CInt(BitRate)} kbps")
        Dim ch = If(Channels = AudioChannels.Mono, "Mono", If(Channels = AudioChannels.Stereo, "Stereo", $"{CInt(Channels)} channels"))
        Return $"{Format}, {rate}, {CInt(Frequency)} Hz, {ch}"
    End Function

    ''' <summary>
    ''' The bytes that this many minutes of audio take in this format: PCM from rate, channels and bits,
    ''' IMA ADPCM at 4 bits a sample, the others from their bit rate.
    ''' </summary>
    Public Function GetAudioFormatByteCount(minutes As Integer) As Long
        Dim seconds = CLng(minutes) * 60
        Select Case Format
            Case FileFormat.WAV
                Return seconds * CInt(Frequency) * CInt(Channels) * CInt(BitsPerSample) \ 8
            Case FileFormat.IMAADPCM
                Return seconds * CInt(Frequency) * CInt(Channels) \ 2
            Case Else
                Return seconds * CInt(BitRate) * 1000 \ 8
        End Select
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, LoggingAudioFormat)
        Return other IsNot Nothing AndAlso other.Format = Format AndAlso other.Channels = Channels AndAlso other.Frequency = Frequency AndAlso
            other.BitsPerSample = BitsPerSample AndAlso other.BitRate = BitRate
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ToString.GetHashCode
    End Function

End Class
