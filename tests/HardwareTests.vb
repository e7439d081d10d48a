Imports System.Net
Imports System.Net.Sockets
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

Public Class HardwareTests
    <Fact>
    Public Sub VirtualNetworkDeviceSetsLinesFromTextReceivedOverTcp()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Using device As New VirtualNetworkDevice With {.TcpListenEnabled = True, .TcpListenPort = port, .Mutex = New Threading.Mutex}
            Assert.True(device.Open())
            Using client As New TcpClient
                Dim deadline = Date.Now.AddSeconds(5)
                Do
                    Try
                        client.Connect(IPAddress.Loopback, port)
                    Catch ex As SocketException When Date.Now < deadline
                        Threading.Thread.Sleep(50)
                    End Try
                Loop Until client.Connected
                Dim send = Sub(message As String) client.GetStream.Write(Text.Encoding.ASCII.GetBytes(message), 0, message.Length)
                Dim line1 = device.Lines(0), line2 = device.Lines(1)

                send("HWLINE {1} ON" & vbCr & "HWLINE {2} ON" & vbCr)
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
        device.ChangeLineState(device.Lines(2), True, HardwareLineStateEnum.Set)

        Dim hwEvent = Assert.Single(device.GetEvents())

        Assert.Equal(4, hwEvent.ServiceDeviceIndex)
        Assert.Equal(3, hwEvent.DeviceLineIndex)
        Assert.Equal(HardwareLineStateEnum.Set, hwEvent.NewState)
        Assert.True(hwEvent.IsOn)
        Assert.False(hwEvent.WasOn)
    End Sub
End Class
