Imports System.Drawing
Imports System.ServiceModel

''' <summary>
''' The hardware connections of one log.
''' </summary>
Public Class Connections

    ''' <summary>
    ''' Each entry connects to one server.
    ''' </summary>
    Public Property Connections As New List(Of Connection)

End Class

''' <summary>
''' A client's connection to one hardware server, with the lines it subscribes there.
''' </summary>
Public Class Connection

    ''' <summary>
    ''' These are raised on the thread that WCF delivers the server's call on, as the
    ''' CallbackReceiver uses no synchronization context, so a UI handler must marshal to its own
    ''' thread.
    ''' </summary>
    Public Event OnHardwareEvents(sender As Object, e As HardwareEventArgs)
    Public Event DeviceUnavailable(sender As Object, e As HardwareServerEventArgs)
    Public Event LineUnavailable(sender As Object, e As HardwareServerEventArgs)
    Public Event ConfigurationChanged(sender As Object, e As HardwareConfigEventArgs)
    Public Event OnServiceTerminating(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Raised when the channel faults. The channel is not closed then, so ConnectionState reports
    ''' Faulted until Disconnect or another Connect.
    ''' </summary>
    Public Event Faulted(sender As Object, e As EventArgs)

    ''' <summary>
    ''' Connect sets these two together and CloseChannel clears them together; a mChannel of Nothing
    ''' means Disconnected.
    ''' </summary>
    Private mFactory As DuplexChannelFactory(Of IHardwareService)
    Private mChannel As IHardwareService

    ''' <summary>
    ''' Connect sends the client key to the server along with ConnectionReference.
    ''' </summary>
    Public Sub New(clientKey As String)
        Me.ClientKey = clientKey
        Server = New ServerInfo
        LineConnections = New List(Of ClientLineSubscription)
    End Sub

    Public Property ClientKey As String

    Public Property ConnectionReference As String = ""

    Public Property Server As ServerInfo

    Public Property LineConnections As List(Of ClientLineSubscription)

    ''' <summary>
    ''' When True, Connect subscribes every line of LineConnections.
    ''' </summary>
    Public Property AutoSubscribeToLines As Boolean

    ''' <summary>
    ''' The message of the last failed call.
    ''' </summary>
    Public Property LastError As String = ""

    Public ReadOnly Property ConnectionState As HardwareCommunicationState
        Get
            If mChannel Is Nothing Then Return HardwareCommunicationState.Disconnected
            ' The proxy from CreateChannel is also an ICommunicationObject; its WCF state is
            ' mapped here, and Closing and Closed count as Disconnected.
            Select Case DirectCast(mChannel, ICommunicationObject).State
                Case CommunicationState.Opened
                    Return HardwareCommunicationState.Connected
                Case CommunicationState.Created, CommunicationState.Opening
                    Return HardwareCommunicationState.Connecting
                Case CommunicationState.Faulted
                    Return HardwareCommunicationState.Faulted
                Case Else
                    Return HardwareCommunicationState.Disconnected
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Connects to the server and, with AutoSubscribeToLines, subscribes the lines; a line the server cannot give
    ''' raises DeviceUnavailable or LineUnavailable and keeps UpdateSourceID 0.
    ''' </summary>
    Public Function Connect() As HardwareReturnCodeEnum
        Dim result As HardwareReturnCodeEnum
        Try
            ' Each Connect builds its own factory. The CallbackReceiver in the InstanceContext
            ' routes the server's duplex calls back to this instance.
            mFactory = New DuplexChannelFactory(Of IHardwareService)(New InstanceContext(New CallbackReceiver(Me)), HardwareService.CreateBinding, New EndpointAddress(HardwareService.ServiceUri(Server.Address, Server.Port)))
            mChannel = mFactory.CreateChannel
            ' Hooked before the first call, so a fault during Connect or the subscriptions raises
            ' Faulted.
            AddHandler DirectCast(mChannel, ICommunicationObject).Faulted, AddressOf ChannelFaulted
            result = mChannel.Connect(ClientKey, ConnectionReference)
            ' A refusal returns the server's own code and leaves no channel open.
            If result <> HardwareReturnCodeEnum.OK Then
                LastError = $"The server refused the connection: {result}"
                CloseChannel()
                Return result
            End If
            If AutoSubscribeToLines Then
                For i As Integer = 0 To LineConnections.Count - 1
                    Dim lineSub = LineConnections(i)
                    ' Reset first, so a line that fails keeps UpdateSourceID 0.
                    lineSub.Line = New SubscribedLine
                    ' The server gets i + 1 as the ID, so IDs start at 1 and none is the 0 of an
                    ' unsubscribed line. With three lines where the second reports
                    ' DeviceUnavailable, the IDs are 1, 0 and 3.
                    Select Case mChannel.SubscribeLine(i + 1, lineSub.ServerDeviceIndex, lineSub.DeviceLineIndex)
                        Case HardwareReturnCodeEnum.OK
                            lineSub.Line = New SubscribedLine With {.UpdateSourceID = i + 1, .DeviceIndex = lineSub.ServerDeviceIndex, .DeviceLineIndex = lineSub.DeviceLineIndex}
                        Case HardwareReturnCodeEnum.DeviceUnavailable
                            RaiseEvent DeviceUnavailable(Me, New HardwareServerEventArgs(Server))
                        Case Else
                            RaiseEvent LineUnavailable(Me, New HardwareServerEventArgs(Server))
                    End Select
                Next
            End If
            ' A refused line does not fail the connection; the result is still OK.
            Return HardwareReturnCodeEnum.OK
        Catch ex As Exception
            ' Any exception, whether from building the channel or from a call, ends in
            ' CommunicationError with the channel closed.
            LastError = ex.Message
            CloseChannel()
            Return HardwareReturnCodeEnum.CommunicationError
        End Try
    End Function

    Public Function Disconnect() As HardwareReturnCodeEnum
        Dim result As HardwareReturnCodeEnum = HardwareReturnCodeEnum.OK
        ' Never connected, or already closed: there is nothing to tell the server.
        If mChannel Is Nothing Then Return result
        Try
            result = mChannel.Disconnect()
        Catch ex As Exception
            LastError = ex.Message
            result = HardwareReturnCodeEnum.CommunicationError
        End Try
        ' The channel is closed even when the server's Disconnect failed.
        CloseChannel()
        Return result
    End Function

    ''' <summary>
    ''' True when the server answers.
    ''' </summary>
    Public Function Ping() As Boolean
        If mChannel Is Nothing Then Return False
        Try
            Return mChannel.Ping()
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    Private Sub CloseChannel()
        ' Detached first, so a fault of the dropped channel no longer raises Faulted on this
        ' connection.
        If mChannel IsNot Nothing Then RemoveHandler DirectCast(mChannel, ICommunicationObject).Faulted, AddressOf ChannelFaulted
        mChannel = Nothing
        ' Close throws on a faulted factory, and in that case Abort tears it down.
        Try
            mFactory?.Close()
        Catch ex As Exception
            mFactory?.Abort()
        End Try
        mFactory = Nothing
    End Sub

    Private Sub ChannelFaulted(sender As Object, e As EventArgs)
        LastError = "The connection to the hardware server faulted."
        RaiseEvent Faulted(Me, EventArgs.Empty)
    End Sub

    Private Sub ReceiveHardwareEvents(e As HardwareEventArgs)
        RaiseEvent OnHardwareEvents(Me, e)
    End Sub

    Private Sub ReceiveServiceTerminating()
        RaiseEvent OnServiceTerminating(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Takes the server's calls for its connection.
    ''' </summary>
    <CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
    Private Class CallbackReceiver
        Implements IHardwareServiceCallback

        ''' <summary>
        ''' Each InstanceContext holds one receiver, tied to one Connection.
        ''' </summary>
        Private ReadOnly mConnection As Connection

        Public Sub New(connection As Connection)
            mConnection = connection
        End Sub

        ''' <summary>
        ''' With ConcurrencyMode.Multiple, calls can run at the same time, so OnHardwareEvents
        ''' handlers may be entered concurrently.
        ''' </summary>
        Public Sub HardwareEvents(e As HardwareEventArgs) Implements IHardwareServiceCallback.HardwareEvents
            mConnection.ReceiveHardwareEvents(e)
        End Sub

        Public Sub ServiceTerminating() Implements IHardwareServiceCallback.ServiceTerminating
            mConnection.ReceiveServiceTerminating()
        End Sub

    End Class

End Class

''' <summary>
''' A line as the server subscribed it for a client: its events carry UpdateSourceID as their LineData.
''' </summary>
Public Class SubscribedLine

    ''' <summary>
    ''' The ID that the connection gave the server in SubscribeLine: the line's index in
    ''' LineConnections plus one.
    ''' </summary>
    Public Property UpdateSourceID As Integer

    Public Property DeviceIndex As Integer

    Public Property DeviceLineIndex As Integer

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

    ''' <summary>
    ''' The index of the device on the server; it is passed to SubscribeLine together with
    ''' DeviceLineIndex.
    ''' </summary>
    Public Property ServerDeviceIndex As Integer

    Public Property RemoteName As String = ""

    Public Property DeviceLineIndex As Integer

    Public Property LocalName As String = ""

    Public Property Colour As Color

    Public Property Tag As Object

    Public Property Parent As Connection

    ''' <summary>
    ''' The server's subscription of the line; its UpdateSourceID stays 0, which no event carries, until the
    ''' connection subscribes the line.
    ''' </summary>
    Public Property Line As New SubscribedLine

End Class
