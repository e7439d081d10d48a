Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' Opens the service's, the recorders' and the log processors' endpoints and connects to them. Each
''' endpoint is one ServiceHost on its own port of 127.0.0.1 over net.tcp (named pipes don't carry
''' sessions on every platform the programs run on). The endpoint name, the last part of the address
''' the callers give, chooses the port: RuntimeGlobal is BasePort; for log n, RuntimeRecorder_n is
''' BasePort + 3n, RuntimeUI_n BasePort + 3n + 1 and Recorder_n BasePort + 3n + 2. Calls that arrive
''' raise this object's events.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class CommsManager
    Implements IServiceEndpoint, IServiceRecorderEndpoint, IRecorderEndpoint, IDisposable

    Public Const DefaultBasePort As Integer = 15000
    ''' <summary>
    ''' The longest send timeout that net.tcp takes everywhere (about 24 days is the limit).
    ''' </summary>
    Public Shared ReadOnly MaxSendTimeout As TimeSpan = TimeSpan.FromDays(20)

    Private Shared mBasePort As Integer

    ''' <summary>
    ''' Under Mono each open listener and session of net.tcp holds a pool thread, and the pool adds
    ''' threads beyond its minimum (the number of processors) only rarely, so timers and calls would
    ''' wait. The minimum is raised for every program that uses the endpoints; Mono takes it only
    ''' before its pool has started (a test host needs MONO_THREADS_PER_CPU instead).
    ''' </summary>
    Shared Sub New()
        Dim workers, ports As Integer
        Threading.ThreadPool.GetMinThreads(workers, ports)
        Threading.ThreadPool.SetMinThreads(Math.Max(workers, 200), Math.Max(ports, 200))
    End Sub

    Public Event RuntimeGlobal_OnCheckLicense(sender As Object, e As GenericEventArgs(Of Tuple(Of Integer, LicenseFeatures)))
    Public Event RuntimeGlobal_OnDeleteLog(sender As Object, e As GenericEventArgs(Of Integer))
    Public Event RuntimeGlobal_OnLogSettingsChanged(sender As Object, e As GenericEventArgs(Of Integer))
    Public Event RuntimeGlobal_OnNewLogCreated(sender As Object, e As GenericEventArgs(Of Integer))
    Public Event RuntimeGlobal_OnPing(sender As Object, e As EventArgs)

    Public Event RuntimeRecorder_OnConnect(sender As Object, e As EventArgs)
    Public Event RuntimeRecorder_OnDisconnect(sender As Object, e As EventArgs)
    Public Event RuntimeRecorder_OnHardwareEvents(sender As Object, e As GenericEventArgs(Of Tuple(Of Date, HardwareEventArgs)))
    Public Event RuntimeRecorder_OnMetadataChanged(sender As Object, e As GenericEventArgs(Of String))
    Public Event RuntimeRecorder_OnNewSegmentRecorded(sender As Object, e As GenericEventArgs(Of String))
    Public Event RuntimeRecorder_OnRecorderEvent(sender As Object, e As GenericEventArgs(Of Tuple(Of Date, String)))
    Public Event RuntimeRecorder_OnHardwareStates(sender As Object, e As List(Of CurrentHardwareState))

    Public Event Recorder_OnShutdown(sender As Object, e As EventArgs)
    Public Event Recorder_OnRestart(sender As Object, e As EventArgs)
    Public Event Recorder_OnGetHardwareStates(sender As Object, e As EventArgs)

    Private mRuntimeGlobalHost As ServiceHost
    Private mRuntimeRecorderHost As ServiceHost
    Private mRecorderHost As ServiceHost
    Private mFactories As New List(Of ICommunicationObject)

    ''' <summary>
    ''' The first port of the endpoints: the registry value CommsBasePort beside the SQL settings, or
    ''' DefaultBasePort.
    ''' </summary>
    Public Shared Property BasePort As Integer
        Get
            If mBasePort = 0 Then
                Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server", False)
                    mBasePort = CInt(If(key?.GetValue("CommsBasePort"), DefaultBasePort))
                End Using
            End If
            Return mBasePort
        End Get
        Set(value As Integer)
            mBasePort = value
        End Set
    End Property

    ''' <summary>
    ''' The net.tcp address of an endpoint, given by its name (RuntimeUI_5) or by an address ending in it.
    ''' </summary>
    Public Shared Function GetTcpAddress(address As String) As String
        Dim name = address.Substring(address.LastIndexOf("/"c) + 1)
        Dim parts = name.Split("_"c)
        Dim port As Integer
        Select Case parts(0)
            Case "RuntimeGlobal" : port = BasePort
            Case "RuntimeRecorder" : port = BasePort + 3 * CInt(parts(1))
            Case "RuntimeUI" : port = BasePort + 3 * CInt(parts(1)) + 1
            Case "Recorder" : port = BasePort + 3 * CInt(parts(1)) + 2
            Case Else : Throw New ArgumentException("Unknown endpoint " & name, NameOf(address))
        End Select
        Return $"net.tcp://127.0.0.1:{port}/MyriadLogging5Comms/{name}"
    End Function

    ''' <summary>
    ''' The binding of every endpoint: net.tcp without security, sessions kept however long they idle.
    ''' Hosts and factories take it through WithoutTransactionFlow.
    ''' </summary>
    Public Shared Function CreateBinding() As NetTcpBinding
        Return New NetTcpBinding(SecurityMode.None) With {.ReceiveTimeout = TimeSpan.MaxValue}
    End Function

    ''' <summary>
    ''' The binding without its transaction flow element, which the endpoints don't use. Mono's net.tcp
    ''' always has one, and it leaves a transaction on the thread that opens a channel factory or a
    ''' listener, which that thread's later SQL connections would join (and fail on once it is complete).
    ''' </summary>
    Public Shared Function WithoutTransactionFlow(binding As Binding) As Binding
        Dim elements = binding.CreateBindingElements().Where(Function(element) TypeOf element IsNot TransactionFlowBindingElement)
        Return New CustomBinding(elements) With {.OpenTimeout = binding.OpenTimeout, .CloseTimeout = binding.CloseTimeout,
                                                 .SendTimeout = binding.SendTimeout, .ReceiveTimeout = binding.ReceiveTimeout}
    End Function

#Region "Servers"

    Public Function OpenRuntimeGlobalServer(address As String) As Boolean
        Return OpenServer(mRuntimeGlobalHost, GetType(IServiceEndpoint), address)
    End Function

    Public Sub CloseRuntimeGlobalServer()
        CloseServer(mRuntimeGlobalHost)
    End Sub

    Public Function OpenRuntimeRecorderServer(address As String) As Boolean
        Return OpenServer(mRuntimeRecorderHost, GetType(IServiceRecorderEndpoint), address)
    End Function

    Public Sub CloseRuntimeRecorderServer()
        CloseServer(mRuntimeRecorderHost)
    End Sub

    Public Function OpenRecorderServer(address As String) As Boolean
        Return OpenServer(mRecorderHost, GetType(IRecorderEndpoint), address)
    End Function

    Private Function OpenServer(ByRef host As ServiceHost, contract As Type, address As String) As Boolean
        ___BRDebug.EnterMethod(DebugMode.Normal, address)
        Dim tcpAddress = GetTcpAddress(address)
        Try
            host = New ServiceHost(Me, New Uri(tcpAddress))
            host.AddServiceEndpoint(contract, WithoutTransactionFlow(CreateBinding()), tcpAddress)
            host.Open()
            ___BRDebug.ExitMethod(DebugMode.Normal, tcpAddress)
            Return True
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            host?.Abort()
            host = Nothing
            ___BRDebug.ExitMethod(DebugMode.Normal)
            Return False
        End Try
    End Function

    Private Sub CloseServer(ByRef host As ServiceHost)
        If host Is Nothing Then Return
        Try
            host.Close()
        Catch ex As Exception
            host.Abort()
        End Try
        host = Nothing
    End Sub

#End Region

#Region "Clients"

    ''' <summary>
    ''' Connects to the service's global endpoint.
    ''' </summary>
    Public Function GetGlobalClient(ByRef client As IServiceEndpoint) As Boolean
        Return GetClient("RuntimeGlobal", client)
    End Function

    ''' <summary>
    ''' Connects to the log's endpoint in the service, as its recorder or its log processor.
    ''' </summary>
    Public Function GetRecorderToRuntimeClient(logId As Integer, ByRef client As IServiceRecorderEndpoint) As Boolean
        Return GetClient("RuntimeRecorder_" & logId, client)
    End Function

    ''' <summary>
    ''' Connects to the log's recorder.
    ''' </summary>
    Public Function GetRuntimeToRecorderClient(logId As Integer, ByRef client As IRecorderEndpoint) As Boolean
        Return GetClient("Recorder_" & logId, client)
    End Function

    ''' <summary>
    ''' An opened channel to the endpoint, or False when it can't be reached. The channel lives until
    ''' it is closed or this object is disposed.
    ''' </summary>
    Private Function GetClient(Of T)(name As String, ByRef client As T) As Boolean
        Dim factory As New ChannelFactory(Of T)(WithoutTransactionFlow(CreateBinding()), New EndpointAddress(GetTcpAddress(name)))
        Try
            Dim channel = factory.CreateChannel()
            DirectCast(channel, ICommunicationObject).Open()
            SyncLock mFactories
                mFactories.Add(factory)
            End SyncLock
            client = channel
            Return True
        Catch ex As Exception
            ___BRDebug.Append2(DebugMode.Detailed, $"Cannot connect to {name}: {ex.Message}")
            factory.Abort()
            Return False
        End Try
    End Function

#End Region

#Region "IServiceEndpoint"

    Private Sub DeleteLog(logId As Integer) Implements IServiceEndpoint.DeleteLog
        RaiseEvent RuntimeGlobal_OnDeleteLog(Me, New GenericEventArgs(Of Integer)(logId))
    End Sub

    Private Sub NewLogCreated(logId As Integer) Implements IServiceEndpoint.NewLogCreated
        RaiseEvent RuntimeGlobal_OnNewLogCreated(Me, New GenericEventArgs(Of Integer)(logId))
    End Sub

    Private Sub LogSettingsChanged(logId As Integer) Implements IServiceEndpoint.LogSettingsChanged
        RaiseEvent RuntimeGlobal_OnLogSettingsChanged(Me, New GenericEventArgs(Of Integer)(logId))
    End Sub

    ''' <summary>
    ''' The handler fills in the features it is given.
    ''' </summary>
    Private Function CheckLicense(logId As Integer) As LicenseFeatures Implements IServiceEndpoint.CheckLicense
        Dim e As New GenericEventArgs(Of Tuple(Of Integer, LicenseFeatures))(Tuple.Create(logId, New LicenseFeatures))
        RaiseEvent RuntimeGlobal_OnCheckLicense(Me, e)
        Return e.Data.Item2
    End Function

    Private Sub PingGlobal() Implements IServiceEndpoint.Ping
        RaiseEvent RuntimeGlobal_OnPing(Me, EventArgs.Empty)
    End Sub

#End Region

#Region "IServiceRecorderEndpoint"

    Private Sub RecorderConnect() Implements IServiceRecorderEndpoint.Connect
        RaiseEvent RuntimeRecorder_OnConnect(Me, EventArgs.Empty)
    End Sub

    Private Sub RecorderDisconnect() Implements IServiceRecorderEndpoint.Disconnect
        RaiseEvent RuntimeRecorder_OnDisconnect(Me, EventArgs.Empty)
    End Sub

    Private Sub RecorderEvent(time As Date, message As String) Implements IServiceRecorderEndpoint.RecorderEvent
        RaiseEvent RuntimeRecorder_OnRecorderEvent(Me, New GenericEventArgs(Of Tuple(Of Date, String))(Tuple.Create(time, message)))
    End Sub

    Private Sub MetadataChanged(metadata As String) Implements IServiceRecorderEndpoint.MetadataChanged
        RaiseEvent RuntimeRecorder_OnMetadataChanged(Me, New GenericEventArgs(Of String)(metadata))
    End Sub

    Private Sub NewSegmentRecorded(path As String) Implements IServiceRecorderEndpoint.NewSegmentRecorded
        RaiseEvent RuntimeRecorder_OnNewSegmentRecorded(Me, New GenericEventArgs(Of String)(path))
    End Sub

    Private Sub HardwareEvents(time As Date, e As HardwareEventArgs) Implements IServiceRecorderEndpoint.HardwareEvents
        RaiseEvent RuntimeRecorder_OnHardwareEvents(Me, New GenericEventArgs(Of Tuple(Of Date, HardwareEventArgs))(Tuple.Create(time, e)))
    End Sub

    Private Sub HardwareStates(states As List(Of CurrentHardwareState)) Implements IServiceRecorderEndpoint.HardwareStates
        RaiseEvent RuntimeRecorder_OnHardwareStates(Me, states)
    End Sub

#End Region

#Region "IRecorderEndpoint"

    Private Sub Shutdown() Implements IRecorderEndpoint.Shutdown
        RaiseEvent Recorder_OnShutdown(Me, EventArgs.Empty)
    End Sub

    Private Sub Restart() Implements IRecorderEndpoint.Restart
        RaiseEvent Recorder_OnRestart(Me, EventArgs.Empty)
    End Sub

    Private Sub GetHardwareStates() Implements IRecorderEndpoint.GetHardwareStates
        RaiseEvent Recorder_OnGetHardwareStates(Me, EventArgs.Empty)
    End Sub

#End Region

    ''' <summary>
    ''' Closes the servers and every channel handed out.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        CloseServer(mRuntimeGlobalHost)
        CloseServer(mRuntimeRecorderHost)
        CloseServer(mRecorderHost)
        SyncLock mFactories
            For Each factory In mFactories
                Try
                    factory.Close()
                Catch ex As Exception
                    factory.Abort()
                End Try
            Next
            mFactories.Clear()
        End SyncLock
    End Sub

End Class
