Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

''' <summary>
''' BrHardCoreService5 runs the devices of a settings file on a free port; a Connection subscribes lines of it
''' and takes their events.
''' </summary>
Public Class HardwareServiceTests

    ''' <summary>
    ''' RunningService starts the service executable under mono as a child process with its own
    ''' settings file and free TCP port, blocks until the service prints its banner, and kills the
    ''' process on Dispose. Each test wraps it in Using, so every test talks to a process of its
    ''' own.
    ''' </summary>
    Friend Class RunningService
        Implements IDisposable

        ''' <summary>
        ''' Field initialisers run before the constructor body, so the port is already chosen when
        ''' it is put on the command line below and when Connect points each Connection at it.
        ''' </summary>
        Public ReadOnly Port As Integer = FreePort(SocketType.Stream)
        Private ReadOnly mProcess As Process

        Public Sub New(devices As XElement)
            ' The Guid in the file name keeps runs that overlap from writing over each other's
            ' settings.
            Dim file = Path.Combine(Path.GetTempPath, $"devices-{Guid.NewGuid}.xml")
            devices.Save(file)
            Dim exe = Path.Combine(Folder, "BrHardCoreService5.exe")
            ' RedirectStandardOutput needs UseShellExecute set to False. The quotes around the
            ' executable and the /DEVICES argument keep a path with spaces as one argument.
            mProcess = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" /CONSOLE /PORT={Port} ""/DEVICES={file}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' ReadLine blocks until the service writes its first line, so the constructor returns
            ' only once the service has reported itself up. Any other first line fails the test
            ' before a connection is tried.
            Assert.StartsWith("Hardware service on", mProcess.StandardOutput.ReadLine())
        End Sub

        ''' <summary>
        ''' A connection as the recorder makes it, subscribing these lines of device 0, its events put into events.
        ''' </summary>
        Public Function Connect(events As BlockingCollection(Of HardwareEvent), ParamArray lines As Integer()) As Connection
            Dim conn As New Connection(Guid.NewGuid.ToString) With {.AutoSubscribeToLines = True}
            conn.Server.Address = "localhost"
            conn.Server.Port = Port
            For Each line In lines
                ' Each requested index becomes one subscription whose Parent is this connection;
                ' the tests pass 1, then 7, then 1, 2 and 8.
                conn.LineConnections.Add(New ClientLineSubscription With {.Parent = conn, .DeviceLineIndex = line})
            Next
            ' The handler may run on another thread. The BlockingCollection lets the test thread
            ' wait for events through Take, and the events of one callback are added in their list
            ' order.
            AddHandler conn.OnHardwareEvents, Sub(sender, e) e.Events.ForEach(AddressOf events.Add)
            ' A Connect that doesn't return OK fails the test here, before any event is awaited.
            Assert.Equal(HardwareReturnCodeEnum.OK, conn.Connect())
            Return conn
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' WaitForExit after Kill means the process is gone before Dispose returns.
            mProcess.Kill()
            mProcess.WaitForExit()
        End Sub
    End Class

    ''' <summary>
    ''' Binding to port 0 on loopback makes the system pick an unused port, which is read back and
    ''' then released when Using closes the socket. Stream sockets probe over TCP and any other type
    ''' over UDP, so callers get a port free for the protocol they will use.
    ''' </summary>
    Friend Shared Function FreePort(type As SocketType) As Integer
        Using probe As New Socket(AddressFamily.InterNetwork, type, If(type = SocketType.Stream, ProtocolType.Tcp, ProtocolType.Udp))
            probe.Bind(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Function Take(events As BlockingCollection(Of HardwareEvent)) As HardwareEvent
        Dim hwEvent As HardwareEvent = Nothing
        ' TryTake waits up to 10000 ms, so an event that never comes fails with "no event" instead
        ' of hanging the test.
        Assert.True(events.TryTake(hwEvent, 10000), "no event")
        Return hwEvent
    End Function

    Friend Shared Function VirtualNetworkDevice(port As Integer, Optional mode As String = "Single", Optional onCommand As String = "") As XElement
        Return <devices>
                   <device type="VirtualNetwork">
                       <additionalParameters>
                           <tcpListenEnabled>true</tcpListenEnabled>
                           <tcpListenPort><%= port %></tcpListenPort>
                           <stringMatchMode><%= mode %></stringMatchMode>
                           <lineCommands><lineCommand><lineNumber>1</lineNumber><onCommand><%= onCommand %></onCommand><timeType>Always</timeType></lineCommand></lineCommands>
                       </additionalParameters>
                   </device>
               </devices>
    End Function

    Friend Shared Sub SendTcp(port As Integer, message As String)
        Using client As New TcpClient("127.0.0.1", port)
            ' ASCII gives one byte per character, so message.Length is also the byte count.
            client.GetStream.Write(Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
            ' The 200 ms pause keeps the connection open for a moment after the write, before
            ' Using closes it.
            Threading.Thread.Sleep(200)
        End Using
    End Sub

    <Fact>
    Public Sub VirtualNetworkLineChangeReachesTheSubscribedClient()
        ' This is the device's own listen port, separate from the port the service itself serves
        ' clients on.
        Dim vndPort = FreePort(SocketType.Stream)
        Using service As New RunningService(VirtualNetworkDevice(vndPort))
            Dim events As New BlockingCollection(Of HardwareEvent)
            Dim conn = service.Connect(events, 1)
            Assert.Equal(HardwareCommunicationState.Connected, conn.ConnectionState)
            Assert.True(conn.Ping())

            SendTcp(vndPort, "HWLINE {1} ON" & vbCr)

            Dim hwEvent = Take(events)
            Assert.True(hwEvent.IsOn)
            Assert.Equal(HardwareLineStateEnum.Set, hwEvent.NewState)
            ' The recorder finds the line of an event by these three (MLRecorderInstance5 ModMain.ConversionAndEvents.vb).
            Dim line = conn.LineConnections(0).Line
            Assert.True(line.UpdateSourceID = hwEvent.LineData AndAlso line.DeviceIndex = hwEvent.Device AndAlso line.DeviceLineIndex = hwEvent.DeviceLineIndex)

            ' After Disconnect the state must read Disconnected and Ping must fail, the reverse of
            ' the checks made after connecting.
            Assert.Equal(HardwareReturnCodeEnum.OK, conn.Disconnect())
            Assert.Equal(HardwareCommunicationState.Disconnected, conn.ConnectionState)
            Assert.False(conn.Ping())
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWithNoServiceReturnsTheFailureCode()
        Dim conn As New Connection(Guid.NewGuid.ToString)
        conn.Server.Address = "127.0.0.1"
        ' No service is started and the port was just found free, so nothing listens there.
        conn.Server.Port = FreePort(SocketType.Stream)

        ' Connect reports the failure as the return code 108 rather than by throwing, and fills
        ' LastError.
        Assert.Equal(CType(108, HardwareReturnCodeEnum), conn.Connect())
        Assert.NotEmpty(conn.LastError)
        Assert.Equal(HardwareCommunicationState.Disconnected, conn.ConnectionState)
    End Sub

    <Fact>
    Public Sub AdvancedVirtualNetworkCommandWithoutOffCommandPulsesForOneSecond()
        Dim vndPort = FreePort(SocketType.Stream)
        ' In Advanced mode the device takes the line's onCommand "GO" as the text to match.
        Using service As New RunningService(VirtualNetworkDevice(vndPort, "Advanced", "GO"))
            Dim events As New BlockingCollection(Of HardwareEvent)
            service.Connect(events, 1)

            SendTcp(vndPort, "GO" & vbCr)

            ' The pulse start is taken first and its end second, in arrival order.
            Dim pulseOn = Take(events), pulseOff = Take(events)
            Assert.Equal(HardwareLineStateEnum.Pulse, pulseOn.NewState)
            Assert.True(pulseOn.IsOn)
            Assert.Equal(HardwareLineStateEnum.Clear, pulseOff.NewState)
            Assert.False(pulseOff.IsOn)
            ' Around the one-second pulse, the window of 0.9 to 1.5 s allows for delays in timers
            ' and delivery.
            Assert.InRange((pulseOff.Timestamp - pulseOn.Timestamp).TotalSeconds, 0.9, 1.5)
        End Using
    End Sub

    <Fact>
    Public Sub AeqTenByteUdpCommandSetsItsLine()
        Using service As New RunningService(<devices><device type="AeqReceiveGpo"/></devices>)
            Dim events As New BlockingCollection(Of HardwareEvent)
            service.Connect(events, 7)

            Using sender As New UdpClient
                Dim command = Text.Encoding.ASCII.GetBytes("AEQ_RUN:").Concat({CByte(7), CByte(1)}).ToArray
                ' Port 2001 is fixed rather than taken from FreePort, so this test needs that UDP
                ' port free on the machine.
                sender.Send(command, command.Length, "127.0.0.1", 2001)
            End Using

            Dim hwEvent = Take(events)
            Assert.Equal(7, hwEvent.DeviceLineIndex)
            Assert.True(hwEvent.IsOn)
        End Using
    End Sub

    <Fact>
    Public Sub KMTronicLanStatusReplySetsItsRelays()
        ' A free UDP port for the driver's sending side, written into the settings as
        ' lanUdpSourcePort.
        Dim sourcePort = FreePort(SocketType.Dgram)
        ' Binding to port 0 gives the simulated board an unused loopback port, which the settings
        ' below name as the destination.
        Using relayBoard As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim subscribed As Boolean
            ' The board answers the status query "FF0000" with one character per relay. Until the client has
            ' subscribed it answers short, which the driver takes as no answer and asks again on the next poll.
            Dim board = Task.Run(Sub()
                                     Do
                                         Dim from As IPEndPoint = Nothing
                                         ' Datagrams other than the status query are skipped
                                         ' without an answer.
                                         If Text.Encoding.ASCII.GetString(relayBoard.Receive(from)) <> "FF0000" Then Continue Do
                                         ' In "10000001" the first and eighth characters are '1',
                                         ' so relays 1 and 8 are expected to come out Set. Relay 2
                                         ' ('0') stays off and gives no event.
                                         Dim reply = Text.Encoding.ASCII.GetBytes(If(subscribed, "10000001", "0"))
                                         ' The reply goes back to the endpoint the query came
                                         ' from, which is the driver's source port.
                                         relayBoard.Send(reply, reply.Length, from)
                                     Loop Until subscribed
                                 End Sub)
            Using service As New RunningService(<devices><device type="KMTronic"><additionalParameters>
                                                    <deviceType>LAN</deviceType><portName/><lanIpAddress>127.0.0.1</lanIpAddress>
                                                    <lanUdpSourcePort><%= sourcePort %></lanUdpSourcePort>
                                                    <lanUdpDestinationPort><%= CType(relayBoard.Client.LocalEndPoint, IPEndPoint).Port %></lanUdpDestinationPort>
                                                </additionalParameters></device></devices>)
                Dim events As New BlockingCollection(Of HardwareEvent)
                service.Connect(events, 1, 2, 8)
                ' This is set only after Connect has returned, so the full reply comes only once
                ' the subscriptions exist.
                subscribed = True

                ' The order of the two events isn't fixed, so they are sorted by line index before
                ' the comparison.
                Dim relays = {Take(events), Take(events)}.OrderBy(Function(e) e.DeviceLineIndex).ToList
                Assert.Equal({1, 8}, relays.Select(Function(e) e.DeviceLineIndex))
                Assert.All(relays, Sub(e) Assert.Equal(HardwareLineStateEnum.Set, e.NewState))
                ' The board task ends after sending one full reply; waiting up to 5 s checks that
                ' this happened.
                Assert.True(board.Wait(5000))
            End Using
        End Using
    End Sub

End Class
