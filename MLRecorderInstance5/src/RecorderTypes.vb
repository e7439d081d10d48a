''' <summary>
''' A segment that the capture engine has closed; the times are UTC.
''' </summary>
Public Structure NewSegmentInfo
    Public StartTime As Date
    Public EndTime As Date
    Public Path As String
End Structure

''' <summary>
''' What a short file check found; the sizes are -1 where the check cannot tell them.
''' </summary>
Public Class ShortFileCheckResult
    Public Property IsShort As Boolean
    Public Property ActualBytes As Long
    Public Property ExpectedBytes As Long
    Public Property FileBytesPerSecond As Long
End Class

''' <summary>
''' The stages of the start-up that succeeded, so that the shut-down undoes only those.
''' </summary>
Public Class StartupState
    Public Property RecorderInitialised As Boolean
    Public Property RecorderStarted As Boolean
    Public Property VuTimerStarted As Boolean
    Public Property CommsServerInitialised As Boolean
    Public Property HardwareInitialised As Boolean
    Public Property DabInitialised As Boolean
End Class
