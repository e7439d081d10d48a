Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Passes the recorder's levels to the user interface: each SetLevels sends 8 bytes (left and right as
''' Singles) by UDP to port 19000 + the log's ID on this computer, where the UI's log tile listens.
''' </summary>
Public Class StatusListener
    Implements IDisposable

    Private ReadOnly mClient As New UdpClient
    Private ReadOnly mEndPoint As IPEndPoint

    Public Sub New(logId As Integer)
        mEndPoint = New IPEndPoint(IPAddress.Loopback, 19000 + logId)
    End Sub

    Public Sub SetLevels(left As Single, right As Single)
        Dim packet = BitConverter.GetBytes(left).Concat(BitConverter.GetBytes(right)).ToArray
        mClient.Send(packet, packet.Length, mEndPoint)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mClient.Close()
    End Sub

End Class
