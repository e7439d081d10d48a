Imports System.Threading

''' <summary>
''' The hardware service's engine, one per process: it loads the devices of its settings file, opens them, polls
''' them and sends their line events to the connected clients. The drivers write their server log through it.
''' </summary>
Public Class HardwareServer

    Public Const PollIntervalMs As Integer = 50

    ''' <summary>
    ''' How long flashing lines stay on, and off.
    ''' </summary>
    Public Const FlashIntervalMs As Integer = 500

    Private ReadOnly mLogEntries As List(Of HardwareServerLogEntry)
    Private ReadOnly mOpenDevices As New List(Of DeviceBase)
    Private ReadOnly mClients As New List(Of HardwareService)
    Private mPollThread As Thread
    Private mRunning As Boolean

    Private Sub New()
        mLogEntries = New List(Of HardwareServerLogEntry)
    End Sub

    Public Shared ReadOnly Property Instance As New HardwareServer

    Public ReadOnly Property IsRunning As Boolean
        Get
            Return mRunning
        End Get
    End Property

    ''' <summary>
    ''' Loads the devices of the settings file, opens them and polls them until Stop. The file holds a device
    ''' element per device, in the order of their indexes from 0: its type attribute names a HardwareDeviceTypeEnum,
    ''' an optional handle attribute sets its DeviceHandle, and its additionalParameters element is the device's
    ''' own XML (GetAdditionalParametersXml, SetAdditionalParametersXml).
    ''' </summary>
    Public Sub Start(settingsFile As String, server As ServerInfo)
        If mRunning Then Throw New InvalidOperationException("The hardware server is already running.")

        Dim index As Integer = 0
        For Each node In XElement.Load(settingsFile).Elements("device")
            Dim device = CreateDevice(DirectCast([Enum].Parse(GetType(HardwareDeviceTypeEnum), node.@type, True), HardwareDeviceTypeEnum))
            device.DeviceIndex = index
            index += 1
            device.ServerInfo = server
            If node.@handle IsNot Nothing Then device.DeviceHandle = CInt(node.@handle)
            device.SetAdditionalParametersXml(node.<additionalParameters>.FirstOrDefault)
            Dim vnd = TryCast(device, VirtualNetworkDevice)
            If vnd IsNot Nothing Then vnd.Mutex = New Mutex

            Try
                If device.Open() Then
                    mOpenDevices.Add(device)
                Else
                    AddServerLogEntry(Nothing, $"{device.Description} (device {device.DeviceIndex}) did not open", HardwareServerLogEntry.StatusEnum.Error)
                End If
            Catch ex As Exception
                AddServerLogEntry(Nothing, $"{device.Description} (device {device.DeviceIndex}) did not open: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            End Try
        Next

        mRunning = True
        mPollThread = New Thread(AddressOf PollLoop) With {.IsBackground = True, .Name = "Hardware poll"}
        mPollThread.Start()
    End Sub

    ''' <summary>
    ''' Stops polling, tells the clients and closes the devices.
    ''' </summary>
    Public Sub [Stop]()
        If Not mRunning Then Return
        mRunning = False
        mPollThread.Join()

        For Each client In Clients
            Try
                client.SendServiceTerminating()
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.Normal, ex)
            End Try
        Next
        SyncLock mClients
            mClients.Clear()
        End SyncLock

        For Each device In mOpenDevices
            Try
                device.Close()
            Catch ex As Exception
                AddServerLogEntry(Nothing, $"{device.Description}: failed to close: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
            End Try
        Next
        mOpenDevices.Clear()
    End Sub

    Private Shared Function CreateDevice(type As HardwareDeviceTypeEnum) As DeviceBase
        Select Case type
            Case HardwareDeviceTypeEnum.AeqReceiveGpo
                Return New ReceiveAEQVirtualGPO
            Case HardwareDeviceTypeEnum.AeqSendGpi
                Return New SendAEQVirtualGPI
            Case HardwareDeviceTypeEnum.BrSwitcher
                Return New BRSwitcherDevice
            Case HardwareDeviceTypeEnum.AdvantechDAQNavi
                Return New DAQNaviDevice
            Case HardwareDeviceTypeEnum.KMTronic
                Return New KMTronicDevice
            Case HardwareDeviceTypeEnum.XKeys
                Return New XKeysDevice
            Case Else
                Return New VirtualNetworkDevice
        End Select
    End Function

    ''' <summary>
    ''' The open device with that index, or Nothing.
    ''' </summary>
    Friend Function FindOpenDevice(deviceIndex As Integer) As DeviceBase
        Return mOpenDevices.FirstOrDefault(Function(d) d.DeviceIndex = deviceIndex)
    End Function

    Private Sub PollLoop()
        Dim flashTimer = Stopwatch.StartNew
        Dim flashingNowOn As Boolean
        Do While mRunning
            If flashTimer.ElapsedMilliseconds >= FlashIntervalMs Then
                flashingNowOn = Not flashingNowOn
                flashTimer.Restart()
            End If

            Dim events As New List(Of HardwareEvent)
            For Each device In mOpenDevices
                device.FlashingNowOn = flashingNowOn
                events.AddRange(PollDevice(device))
            Next
            If events.Count <> 0 Then SendEvents(events)

            Thread.Sleep(PollIntervalMs)
        Loop
    End Sub

    ''' <summary>
    ''' One pass in the order the drivers require: expired pulses end, inputs are read, outputs written, the changes
    ''' read as events, and only then are the changes reset.
    ''' </summary>
    Private Function PollDevice(device As DeviceBase) As List(Of HardwareEvent)
        ' A VirtualNetworkDevice changes its lines on its own threads under its Mutex, the AEQ receive device under a
        ' lock on itself; holding them over the whole pass keeps a change from being reset before it is reported.
        Dim mutex = TryCast(device, VirtualNetworkDevice)?.Mutex
        mutex?.WaitOne()
        SyncLock device
            Try
                device.TurnOffPulses()
                device.ReadInputs()
                device.WriteOutputs()
                Dim events = device.GetEvents()
                device.ResetInputLineStates()
                device.ResetOutputLineStates()
                Return events
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.Normal, ex)
                Return New List(Of HardwareEvent)
            Finally
                mutex?.ReleaseMutex()
            End Try
        End SyncLock
    End Function

    Private ReadOnly Property Clients As List(Of HardwareService)
        Get
            SyncLock mClients
                Return mClients.ToList
            End SyncLock
        End Get
    End Property

    Friend Sub AddClient(client As HardwareService)
        SyncLock mClients
            If Not mClients.Contains(client) Then mClients.Add(client)
        End SyncLock
        AddServerLogEntry(client, "Connected", HardwareServerLogEntry.StatusEnum.OK)
    End Sub

    Friend Sub RemoveClient(client As HardwareService)
        Dim removed As Boolean
        SyncLock mClients
            removed = mClients.Remove(client)
        End SyncLock
        If removed Then AddServerLogEntry(client, "Disconnected", HardwareServerLogEntry.StatusEnum.OK)
    End Sub

    Private Sub SendEvents(events As List(Of HardwareEvent))
        For Each client In Clients
            Try
                client.SendEvents(events)
            Catch ex As Exception
                AddServerLogEntry(client, $"Failed to send events: {ex.Message}", HardwareServerLogEntry.StatusEnum.Error)
                RemoveClient(client)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' The server log, oldest entry first.
    ''' </summary>
    Public ReadOnly Property LogEntries As List(Of HardwareServerLogEntry)
        Get
            SyncLock mLogEntries
                Return mLogEntries.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Adds an entry to the server log and writes it to the debug log.
    ''' </summary>
    Public Sub AddServerLogEntry(client As Object, text As String, status As HardwareServerLogEntry.StatusEnum)
        Dim entry As New HardwareServerLogEntry(client, text, status)
        SyncLock mLogEntries
            mLogEntries.Add(entry)
        End SyncLock
        ___BRDebug.Append(entry.ToString, DebugMode.Normal, DebugIndent.None)
    End Sub

End Class

Public Class HardwareServerLogEntry

    Public Enum StatusEnum
        OK
        [Error]
    End Enum

    Public Sub New(client As Object, text As String, status As StatusEnum)
        Timestamp = Date.Now
        Me.Client = client
        Me.Text = text
        Me.Status = status
    End Sub

    Public Property Timestamp As Date
    Public Property Client As Object
    Public Property Text As String
    Public Property Status As StatusEnum

    Public Overrides Function ToString() As String
        Return $"{Timestamp:yyyy-MM-dd HH:mm:ss} {Status}{If(Client Is Nothing, "", " " & Client.ToString)}: {Text}"
    End Function

End Class
