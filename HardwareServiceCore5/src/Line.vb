Imports System.Runtime.Serialization

''' <summary>
''' One input or output line of a device. WasOn and PreviousState hold the values before the last change,
''' until the device's reset copies the current ones into them.
''' </summary>
<DataContract()>
Public Class Line

    <DataMember()>
    Public Property LineIndex As Integer

    <DataMember()>
    Public Property LineType As HardwareLineTypeEnum

    <DataMember()>
    Public Property Description As String = ""

    ''' <summary>
    ''' The colour as ARGB.
    ''' </summary>
    <DataMember()>
    Public Property Color As Integer

    <DataMember()>
    Public Property ActiveLow As Boolean

    <DataMember()>
    Public Property Available As Boolean

    <DataMember()>
    Public Property IsOn As Boolean

    <DataMember()>
    Public Property WasOn As Boolean

    <DataMember()>
    Public Property State As HardwareLineStateEnum = HardwareLineStateEnum.Clear

    <DataMember()>
    Public Property PreviousState As HardwareLineStateEnum = HardwareLineStateEnum.Clear

    <DataMember()>
    Public Property PulseEnd As Date

    <DataMember()>
    Public Property PulseDuration As TimeSpan

    ''' <summary>
    ''' What the driver keeps with the line, e.g. the socket or port that sent the last change.
    ''' </summary>
    <IgnoreDataMember()>
    Public Property Tag As Object

End Class
