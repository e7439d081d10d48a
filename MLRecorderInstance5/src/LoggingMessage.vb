''' <summary>
''' A message of the capture engine, read from one of its mapped file slots as "#&lt;type number&gt;|&lt;text&gt;".
''' </summary>
Public Class LoggingMessage

    Public Enum MessageType
        RecordAutoStoppedDueToCallback = 1
        RecordAutoStoppedDueToBufferError = 2
        RecordStopError = 3
        RecordAutoStoppedDueToFileError = 4
        RecordAutoStoppedDueToDeviceLoss = 5
        RecordFileClosed = 6
        RecordMetadataUpdated = 7
        RecordStartErrorExclusiveMode = 8
        SplashText = 9
    End Enum

    Public Property MessageID As MessageType
    Public Property MessageText As String

    ''' <summary>
    ''' Nothing for a blank slot (spaces, or the NULs of a slot never written) and for text that is not a
    ''' message.
    ''' </summary>
    Public Shared Function ParseRecorderMessage(text As String) As LoggingMessage
        text = If(text, "").TrimEnd(" "c, ChrW(0))
        Dim separator = text.IndexOf("|"c)
        Dim id As Integer
        If Not text.StartsWith("#") OrElse separator < 2 OrElse Not Integer.TryParse(text.Substring(1, separator - 1), id) _
            OrElse Not [Enum].IsDefined(GetType(MessageType), id) Then Return Nothing
        Return New LoggingMessage With {.MessageID = CType(id, MessageType), .MessageText = text.Substring(separator + 1)}
    End Function

End Class
