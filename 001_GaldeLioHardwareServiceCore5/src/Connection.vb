Imports System.Drawing

''' <summary>
''' The hardware connections of one log.
''' </summary>
Public Class Connections

    Public Property Connections As New List(Of Connection)

End Class

''' <summary>
''' A client's connection to one hardware server, with the lines it subscribes there.
''' </summary>
Public Class Connection

    Public Sub New(clientKey As String)
        Me.ClientKey = clientKey
        Server = New ServerInfo
        LineConnections = New List(Of ClientLineSubscription)
    End Sub

    Public Property ClientKey As String

    Public Property ConnectionReference As String = ""

    Public Property Server As ServerInfo

    Public Property LineConnections As List(Of ClientLineSubscription)

    Public Property AutoSubscribeToLines As Boolean

End Class

''' <summary>
''' One server line that a log subscribes.
''' </summary>
Public Class ClientLineSubscription

    ''' <summary>
    ''' The ID in HardwareSubs; 0 for a new subscription.
    ''' </summary>
    Public Property Reference As Integer

    Public Property DeviceName As String = ""

    Public Property ServerDeviceIndex As Integer

    Public Property RemoteName As String = ""

    Public Property DeviceLineIndex As Integer

    Public Property LocalName As String = ""

    Public Property Colour As Color

    Public Property Tag As Object

    Public Property Parent As Connection

    Public Property Line As Line

End Class
