Imports System.Runtime.Serialization

''' <summary>
''' A change of one line of one device, as the server sends it to its clients.
''' </summary>
<DataContract()>
Public Class HardwareEvent

    Public Sub New(device As DeviceBase, line As Line, server As ServerInfo)
        ServiceDeviceIndex = device.DeviceIndex
        DeviceLineIndex = line.LineIndex
        NewState = line.State
        IsOn = line.IsOn
        WasOn = line.WasOn
        Timestamp = Date.Now
        Me.Server = server
    End Sub

    <DataMember()>
    Public Property ServiceDeviceIndex As Integer

    <DataMember()>
    Public Property DeviceLineIndex As Integer

    <DataMember()>
    Public Property NewState As HardwareLineStateEnum

    <DataMember()>
    Public Property IsOn As Boolean

    <DataMember()>
    Public Property WasOn As Boolean

    ''' <summary>
    ''' Local time of the event.
    ''' </summary>
    <DataMember()>
    Public Property Timestamp As Date

    <DataMember()>
    Public Property Server As ServerInfo

    ''' <summary>
    ''' The ID of the client's subscription that the event is sent for (SubscribedLine.UpdateSourceID).
    ''' </summary>
    <DataMember()>
    Public Property LineData As Integer

    ''' <summary>
    ''' The device's index on its server (ServiceDeviceIndex).
    ''' </summary>
    Public ReadOnly Property Device As Integer
        Get
            Return ServiceDeviceIndex
        End Get
    End Property

    ''' <summary>
    ''' A copy of the event for one subscription of a client.
    ''' </summary>
    Friend Function ForSubscription(updateSourceId As Integer) As HardwareEvent
        Dim copy = DirectCast(MemberwiseClone(), HardwareEvent)
        copy.LineData = updateSourceId
        Return copy
    End Function

End Class
