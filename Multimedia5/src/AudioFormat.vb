''' <summary>
''' The format an audio file is written in. The numbers of the rate, channel and bit rate enums
''' are the values themselves (Hz, channels, kbps), so callers cast raw numbers into them.
''' </summary>
Public Class AudioFormat

    Public Enum FormatTypeEnum
        PCM
        WAV_PCM
        MP3
    End Enum

    ''' <summary>
    ''' The format tag of a WAV file's fmt chunk.
    ''' </summary>
    Public Enum WavFormatTagsEnum
        Wav = 1
        IMAAudioADPCM = 17
    End Enum

    Public Enum SamplerateEnum
        Rate8000Hz = 8000
        Rate11025Hz = 11025
        Rate16000Hz = 16000
        Rate22050Hz = 22050
        Rate32000Hz = 32000
        Rate44100Hz = 44100
        Rate48000Hz = 48000
    End Enum

    Public Enum ChannelsEnum
        Mono = 1
        Stereo = 2
    End Enum

    Public Enum BitRateEnum
        Rate32Kbps = 32
        Rate64Kbps = 64
        Rate96Kbps = 96
        Rate128Kbps = 128
        Rate192Kbps = 192
        Rate256Kbps = 256
        Rate320Kbps = 320
    End Enum

    Public Property FormatType As FormatTypeEnum = FormatTypeEnum.WAV_PCM
    ''' <summary>
    ''' Only used for MP3.
    ''' </summary>
    Public Property BitRate As BitRateEnum = BitRateEnum.Rate128Kbps
    ''' <summary>
    ''' Only used for WAV files.
    ''' </summary>
    Public Property WavFormatTag As WavFormatTagsEnum = WavFormatTagsEnum.Wav
    Public Property BitsPerSample As Integer = 16
    Public Property Channels As ChannelsEnum = ChannelsEnum.Stereo
    Public Property SampleRate As SamplerateEnum = SamplerateEnum.Rate44100Hz

End Class
