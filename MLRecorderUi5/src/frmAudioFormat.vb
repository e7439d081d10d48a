Imports GaldeLio.MLCore5

''' <summary>
''' Picks the audio format of one kind of a log's files (production, standard, archive or preview), among the
''' formats that a log's settings keep.
''' </summary>
Public Class frmAudioFormat

    Private ReadOnly mFormats As LoggingAudioFormat.FileFormat() = {LoggingAudioFormat.FileFormat.WAV, LoggingAudioFormat.FileFormat.MP3,
                                                                    LoggingAudioFormat.FileFormat.MP2, LoggingAudioFormat.FileFormat.OPUS}
    Private ReadOnly mChannels As Array = [Enum].GetValues(GetType(LoggingAudioFormat.AudioChannels))
    Private ReadOnly mFrequencies As Array = [Enum].GetValues(GetType(LoggingAudioFormat.AudioFrequency))
    Private ReadOnly mBitRates As Array = [Enum].GetValues(GetType(LoggingAudioFormat.AudioBitRate))

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        cboFormat.Items.AddRange(mFormats.Select(Function(f) CObj(f.ToString)).ToArray)
        cboChannels.Items.AddRange(mChannels.Cast(Of Object).Select(Function(c) CObj(c.ToString)).ToArray)
        cboFrequency.Items.AddRange(mFrequencies.Cast(Of Integer).Select(Function(f) CObj(f & " Hz")).ToArray)
        cboBitRate.Items.AddRange(mBitRates.Cast(Of Integer).Select(Function(b) CObj(b & " kbps")).ToArray)

    End Sub

    ''' <summary>
    ''' The format as the boxes show it. PCM (WAV) is always 16 bit; its bit rate follows from the rest.
    ''' </summary>
    Public Property Format As LoggingAudioFormat
        Get
            Return New LoggingAudioFormat(mFormats(cboFormat.SelectedIndex), CType(mChannels.GetValue(cboChannels.SelectedIndex), LoggingAudioFormat.AudioChannels),
                                          CType(mFrequencies.GetValue(cboFrequency.SelectedIndex), LoggingAudioFormat.AudioFrequency),
                                          LoggingAudioFormat.AudioBitsPerSample.br16Bit, CType(mBitRates.GetValue(cboBitRate.SelectedIndex), LoggingAudioFormat.AudioBitRate))
        End Get
        Set(value As LoggingAudioFormat)
            cboFormat.SelectedIndex = Math.Max(0, Array.IndexOf(mFormats, value.Format))
            cboChannels.SelectedIndex = Math.Max(0, Array.IndexOf(mChannels, value.Channels))
            cboFrequency.SelectedIndex = Math.Max(0, Array.IndexOf(mFrequencies, value.Frequency))
            cboBitRate.SelectedIndex = Math.Max(0, Array.IndexOf(mBitRates, value.BitRate))
        End Set
    End Property

    Private Sub cboFormat_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboFormat.SelectedIndexChanged
        lblBitRate.Enabled = (mFormats(cboFormat.SelectedIndex) <> LoggingAudioFormat.FileFormat.WAV)
        cboBitRate.Enabled = lblBitRate.Enabled
    End Sub

End Class
