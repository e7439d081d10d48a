Imports System.Runtime.Serialization

''' <summary>
''' The state of one hardware line of a log, as the recorder reports it to the UI.
''' </summary>
<DataContract>
Public Class CurrentHardwareState

    ''' <summary>
    ''' The line's ID in HardwareSubs.
    ''' </summary>
    <DataMember>
    Public Property LineId As Integer

    <DataMember>
    Public Property State As Boolean

End Class
