''' <summary>
''' One conversion job: the keys of the job file and what Main works out from them.
''' </summary>
Public Class ConverterParams
    Public Property JobFile As String
    Public Property SourceFile As String
    Public Property DestinationFile As String
    Public Property SourceDir As String
    Public Property DestDir As String
    Public Property TempFile As String
    Public Property LogName As String
    Public Property OutFormat As Integer
    Public Property InFormat As Integer
    Public Property InFrequency As Integer
    Public Property InChannels As Integer
    ''' <summary>
    ''' Output sample rate in Hz.
    ''' </summary>
    Public Property Frequency As Integer
    ''' <summary>
    ''' Output bits per sample (job key OUTBITS).
    ''' </summary>
    Public Property BitRate As Integer
    Public Property Channels As Integer
    Public Property Kbps As Integer
    Public Property PipelineDelay As Integer
    Public Property PipelineTimeout As Integer
    Public Property DeleteSource As Boolean
    Public Property DeleteJob As Boolean
    Public Property OutputFilenameIsSame As Boolean
    ''' <summary>
    ''' True once the converted file has been copied to the destination.
    ''' </summary>
    Public Property DestinationWritten As Boolean
End Class
