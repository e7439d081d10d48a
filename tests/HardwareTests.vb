Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

Public Class HardwareTests
    <Fact>
    Public Sub VirtualNetworkDeviceSetsLinesFromTextReceivedOverTcp()
        Dim port = FreePort()

        ' The device runs in this process without the service. The settings it needs are set
        ' directly on the object, including the Mutex it is given.
        Using device As New VirtualNetworkDevice With {.TcpListenEnabled = True, .TcpListenPort = port, .Mutex = New Threading.Mutex}
            Assert.True(device.Open())
            Using client As New TcpClient
                Dim deadline = Date.Now.AddSeconds(5)
                Do
                    ' Connection is retried every 50 ms while the listener may not yet be up.
                    Try
                        client.Connect(IPAddress.Loopback, port)
                    Catch ex As SocketException When Date.Now < deadline
                        Threading.Thread.Sleep(50)
                    End Try
                Loop Until client.Connected
                Dim send = Sub(message As String) client.GetStream.Write(Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                ' Lines is zero-based while the text numbers lines from 1: "HWLINE {1}" drives
                ' Lines(0), and "HWLINE {2}" drives Lines(1).
                Dim line1 = device.Lines(0), line2 = device.Lines(1)

                ' Two commands arrive in one write, each ended by a carriage return, so the device
                ' must split them.
                send("HWLINE {1} ON" & vbCr & "HWLINE {2} ON" & vbCr)
                ' SpinUntil returns False on timeout rather than failing, so the asserts below are
                ' what catch a line that never changed.
                Threading.SpinWait.SpinUntil(Function() line1.IsOn AndAlso line2.IsOn, 5000)
                send("HWLINE {2} OFF" & vbCr)
                Threading.SpinWait.SpinUntil(Function() Not line2.IsOn, 5000)

                Assert.Equal(HardwareLineStateEnum.Set, line1.State)
                Assert.True(line1.IsOn)
                Assert.Equal(HardwareLineStateEnum.Clear, line2.State)
                Assert.False(line2.IsOn)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GetEventsReportsOnlyTheChangedLine()
        Dim device As New VirtualNetworkDevice With {.DeviceIndex = 4}
        ' Lines(2) is the third line, so the event below carries DeviceLineIndex 3. The service
        ' device index 4 is taken from DeviceIndex.
        device.ChangeLineState(device.Lines(2), True, HardwareLineStateEnum.Set)

        ' Assert.Single requires exactly one event, because only one line changed.
        Dim hwEvent = Assert.Single(device.GetEvents())

        Assert.Equal(4, hwEvent.ServiceDeviceIndex)
        Assert.Equal(3, hwEvent.DeviceLineIndex)
        Assert.Equal(HardwareLineStateEnum.Set, hwEvent.NewState)
        Assert.True(hwEvent.IsOn)
        ' WasOn is False because the line started off.
        Assert.False(hwEvent.WasOn)
    End Sub

    <Fact>
    Public Sub AdvancedLineCommandWindowOverMidnightAllowsTheTimeAfterMidnight()
        Using receiver As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            receiver.Client.ReceiveTimeout = 5000
            Dim device As New VirtualNetworkDevice With {.StringMatchMode = VirtualNetworkDevice.StringMatchEnum.Advanced, .Mutex = New Threading.Mutex,
                .UdpSendEnabled = True, .UdpSendAddress = "127.0.0.1", .UdpSendPort = CType(receiver.Client.LocalEndPoint, IPEndPoint).Port}
            ' The window starts two minutes from now and runs over midnight to a minute from now, so now lies after its midnight.
            Dim fromNow = Function(minutes As Integer) TimeSpan.FromTicks(Date.Now.TimeOfDay.Add(TimeSpan.FromMinutes(minutes)).Ticks Mod TimeSpan.TicksPerDay)
            With device.LineCommands(0)
                .OnCommand = "GO"
                .TimeType = VNDLineCommand.LineTimeEnum.Specific
                ' For example, at 10:00 the window runs from 10:02 through midnight to 10:01,
                ' which covers 10:00. The Mod keeps times past midnight inside one day: at 23:59,
                ' fromNow(2) gives 00:01.
                .Times.Add(New VNDLineTime With {.StartTime = fromNow(2), .EndTime = fromNow(1)})
            End With

            device.ChangeLineState(device.Lines(0), True, HardwareLineStateEnum.Set)
            ' WriteOutputs sends the command of the set line over UDP. The 5 s ReceiveTimeout
            ' turns a missing datagram into an exception instead of a hang.
            device.WriteOutputs()

            ' The command text is sent with a carriage return after it.
            Assert.Equal("GO" & vbCr, Text.Encoding.ASCII.GetString(receiver.Receive(Nothing)))
        End Using
    End Sub

    <Fact>
    Public Sub ConnectClientKeepsItsLinkWhileReceivedDataWaits()
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim mutex As New Threading.Mutex
        Using device As New VirtualNetworkDevice With {.TcpConnectEnabled = True, .TcpConnectKeepConnected = True, .Mutex = mutex,
                                                       .TcpConnectAddress = "127.0.0.1", .TcpConnectPort = CType(server.LocalEndpoint, IPEndPoint).Port}
            Assert.True(device.Open())
            ' AcceptTcpClient blocks until the device, opened with TcpConnectEnabled, has dialled
            ' in.
            Using remote = server.AcceptTcpClient()
                Dim send = Sub(message As String) remote.GetStream.Write(Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                ' While a poll pass holds the mutex, the reader waits with line 1 and line 2 waits unread in the socket.
                mutex.WaitOne()
                send("HWLINE {1} ON" & vbCr)
                Threading.Thread.Sleep(200)
                send("HWLINE {2} ON" & vbCr)
                ' The pauses let the first line reach the blocked reader and the second one sit in
                ' the socket before the mutex is released.
                Threading.Thread.Sleep(1000)
                mutex.ReleaseMutex()

                ' Both lines on after the release show that the waiting data wasn't lost and the
                ' link stayed up.
                Threading.SpinWait.SpinUntil(Function() device.Lines(1).IsOn, 5000)
                Assert.True(device.Lines(0).IsOn)
                Assert.True(device.Lines(1).IsOn)
            End Using
        End Using
        server.Stop()
    End Sub

    <Fact>
    Public Sub CloseWithAComPortThatFailedToOpenStillClosesTheTcpClients()
        Dim port = FreePort()

        ' The serial port path doesn't exist, yet Open is still expected to succeed because the
        ' TCP listener comes up.
        Dim device As New VirtualNetworkDevice With {.UseComPort = True, .ComPort = "/dev/no-such-port", .TcpListenEnabled = True, .TcpListenPort = port, .Mutex = New Threading.Mutex}
        Assert.True(device.Open())
        Dim client As TcpClient = Nothing
        Threading.SpinWait.SpinUntil(Function()
                                         Try
                                             client = New TcpClient("127.0.0.1", port)
                                             Return True
                                         Catch ex As SocketException
                                             Return False
                                         End Try
                                     End Function, 5000)
        ' The wait lasts until the device has registered the accepted client, so Close has a
        ' client to shut.
        Threading.SpinWait.SpinUntil(Function() device.ConnectedClients.Count = 1, 5000)

        device.Close()

        client.Client.ReceiveTimeout = 5000
        ' Read returns 0 at end of stream, meaning the device closed the connection. The
        ' ReceiveTimeout makes a connection that stays open throw instead of blocking.
        Assert.Equal(0, client.GetStream.Read(New Byte(0) {}, 0, 1))
        client.Close()
    End Sub
End Class
