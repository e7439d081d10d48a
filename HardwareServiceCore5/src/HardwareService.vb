Imports System.ServiceModel

''' <summary>
''' The hardware service, one instance per client session: it registers the client with the engine
''' (HardwareServer.Instance), keeps the client's line subscriptions and sends it the events of those lines.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.PerSession, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class HardwareService
    Implements IHardwareService

    Public Const ServicePath As String = "HardwareServer"

    Private mCallback As IHardwareServiceCallback
    Private mClientKey As String = ""
    Private mConnectionReference As String = ""
    Private ReadOnly mSubscriptions As New List(Of SubscribedLine)

    ''' <summary>
    ''' The service's address; a server address that names its own port (host:port) keeps that port.
    ''' </summary>
    Public Shared Function ServiceUri(address As String, port As Integer) As Uri
        If address.Contains(":") Then Return New Uri($"net.tcp://{address}/{ServicePath}")
        Return New Uri($"net.tcp://{address}:{port}/{ServicePath}")
    End Function

    ''' <summary>
    ''' net.tcp without security. A session stays open while idle; calls give up after 10 seconds. Mono's
    ''' net.tcp always has a transaction flow element, which leaves a transaction on the thread that opens a
    ''' channel factory or a listener (that thread's later SQL connections would join it), so it is left out.
    ''' </summary>
    Public Shared Function CreateBinding() As Channels.Binding
        Dim tcp As New NetTcpBinding(SecurityMode.None) With {
            .OpenTimeout = TimeSpan.FromSeconds(10),
            .SendTimeout = TimeSpan.FromSeconds(10),
            .ReceiveTimeout = TimeSpan.FromDays(20)}
        Return New Channels.CustomBinding(tcp.CreateBindingElements.Where(Function(element) TypeOf element IsNot Channels.TransactionFlowBindingElement)) With {
            .OpenTimeout = tcp.OpenTimeout, .SendTimeout = tcp.SendTimeout, .ReceiveTimeout = tcp.ReceiveTimeout}
    End Function

    ''' <summary>
    ''' Registers the client for events; refused while the engine is not running.
    ''' </summary>
    Public Function Connect(clientKey As String, connectionReference As String) As HardwareReturnCodeEnum Implements IHardwareService.Connect
        If Not HardwareServer.Instance.IsRunning Then Return HardwareReturnCodeEnum.CommunicationError
        mClientKey = clientKey
        mConnectionReference = connectionReference
        mCallback = OperationContext.Current.GetCallbackChannel(Of IHardwareServiceCallback)()
        Dim remove As EventHandler = Sub(sender, e) HardwareServer.Instance.RemoveClient(Me)
        AddHandler OperationContext.Current.Channel.Closed, remove
        AddHandler OperationContext.Current.Channel.Faulted, remove
        HardwareServer.Instance.AddClient(Me)
        Return HardwareReturnCodeEnum.OK
    End Function

    Public Function SubscribeLine(updateSourceId As Integer, deviceIndex As Integer, lineIndex As Integer) As HardwareReturnCodeEnum Implements IHardwareService.SubscribeLine
        Dim device = HardwareServer.Instance.FindOpenDevice(deviceIndex)
        If device Is Nothing Then Return HardwareReturnCodeEnum.DeviceUnavailable
        If Not device.Lines.Any(Function(l) l.LineIndex = lineIndex) Then Return HardwareReturnCodeEnum.LineUnavailable
        SyncLock mSubscriptions
            mSubscriptions.Add(New SubscribedLine With {.UpdateSourceID = updateSourceId, .DeviceIndex = deviceIndex, .DeviceLineIndex = lineIndex})
        End SyncLock
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' True while the server polls its devices.
    ''' </summary>
    Public Function Ping() As Boolean Implements IHardwareService.Ping
        Return HardwareServer.Instance.IsRunning
    End Function

    Public Function Disconnect() As HardwareReturnCodeEnum Implements IHardwareService.Disconnect
        HardwareServer.Instance.RemoveClient(Me)
        Return HardwareReturnCodeEnum.OK
    End Function

    ''' <summary>
    ''' Sends the client the events of its subscribed lines, one per subscription.
    ''' </summary>
    Friend Sub SendEvents(events As List(Of HardwareEvent))
        Dim clientEvents As New List(Of HardwareEvent)
        SyncLock mSubscriptions
            For Each hwEvent In events
                For Each subscription In mSubscriptions.Where(Function(s) s.DeviceIndex = hwEvent.ServiceDeviceIndex AndAlso s.DeviceLineIndex = hwEvent.DeviceLineIndex)
                    clientEvents.Add(hwEvent.ForSubscription(subscription.UpdateSourceID))
                Next
            Next
        End SyncLock
        If clientEvents.Count <> 0 Then mCallback.HardwareEvents(New HardwareEventArgs With {.Events = clientEvents, .ClientKey = mClientKey})
    End Sub

    Friend Sub SendServiceTerminating()
        mCallback.ServiceTerminating()
    End Sub

    Public Overrides Function ToString() As String
        Return $"{mConnectionReference} ({mClientKey})"
    End Function

End Class
