Option Explicit On
Imports GaldeLio.Common5
Imports System.Drawing
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text.RegularExpressions
Imports Text = System.Text

''' <summary>
''' Exposes 100 virtual digital lines whose states are set and reported as text over TCP (as
''' listener and as client), UDP (listen and send) and an optional serial port. Each receive path
''' buffers text until the terminator arrives and passes it to ProcessIncoming. ProcessIncoming
''' matches the text against the on/off expressions or the per-line commands, changes line state and
''' tags each changed line with the sender. WriteOutputs later turns changed lines into text, and
''' Write sends it to each enabled output, skipping a line's text for the socket or serial port that
''' caused that change. A shared Mutex serialises incoming processing, output cycles and state
''' resets; Open starts the channels and Close tears them down.
''' </summary>
<DataContract>
<DebuggerDisplay("{Description}")>
Public Class VirtualNetworkDevice
	Inherits DeviceBase
	Implements IDisposable

	''' <summary>
	''' In Single mode ProcessIncoming parses OnExpression/OffExpression with an embedded line
	''' number, and outputs send those expressions back. In Advanced mode incoming text must equal a
	''' line's decoded OnCommand or OffCommand from LineCommands, and outputs send those commands
	''' instead.
	''' </summary>
	Public Enum StringMatchEnum
        ''' <summary>
        ''' Only match single messages
        ''' </summary>
        [Single]

        ''' <summary>
        ''' Handle multiple commands included in same string sent
        ''' </summary>
        Advanced
	End Enum

	''' <summary>
	''' Drives the keep-connected client. OpenTcpConnectClient sets Connecting, its connect callback
	''' sets Connected, and send or probe failures set Disconnected. TcpConnectTimerTick acts only
	''' in Disconnected and Connected, so a tick during an attempt does nothing.
	''' </summary>
	Private Enum TcpClientConnectStateEnum
		Disconnected
		Connecting
		Connected
	End Enum

	''' <summary>
	''' Carries one complete received text block and where it came from. Sender is the accepted or
	''' client Socket, the SerialPort, or Nothing for UDP. It is copied into Line.Tag so Write can
	''' avoid echoing a change back to its source, and it is used to route the reply to a query.
	''' </summary>
	Public Class ClientRequestInfo
		Public Property Data As String
		Public Property Sender As Object

		Public Sub New(ByRef theData As String, ByRef sender As Object)
			Data = theData
			Me.Sender = sender
		End Sub
	End Class

	''' <summary>
	''' Hands one UDP datagram to its processing thread. Size is the byte count Receive returned,
	''' because Buffer is always allocated at BufferSize bytes.
	''' </summary>
	Private Class ThreadBuffer
		Public Buffer As Byte()
		Public Size As Integer
		Public Sub New(buf As Byte(), length As Integer)
			Buffer = buf
			Size = length
		End Sub
	End Class

	''' <summary>
	''' Pairs a changed line with the exact text to send for it. Write filters these on Line.Tag for
	''' each destination before joining the texts.
	''' </summary>
	Private Class LineUpdateState
        Public Line As Line
        Public StateText As String

        Public Sub New(theLine As Line, theText As String)
            Line = theLine
            StateText = theText
        End Sub
    End Class

	Private _tcpClientState As TcpClientConnectStateEnum

	''' <summary>
	''' Equals the 50 input plus 50 output lines the constructor creates.
	''' </summary>
	Public Const MaxLines As Integer = 100
	''' <summary>
	''' Receive buffer size for accepted TCP clients and for UDP datagrams.
	''' </summary>
	Public Const BufferSize As Integer = 1024
	''' <summary>
	''' Caps the serial port's read and write buffers and each accumulated receive string. Once an
	''' accumulated string reaches this length, the older text is dropped and only the newest chunk
	''' is kept.
	''' </summary>
	Public Const MAX_BUFFER_LENGTH As Integer = 4096
	''' <summary>
	''' Compared case-insensitively. Any message equal to it makes ProcessIncoming reply with the
	''' current state of every line.
	''' </summary>
	Public Const QUERY_LINE_STATES_COMMAND As String = "HW?"

	Public Sub New()
		EnterMethod()

		Description = "Virtual Network Device"
		InputLineCount = 50
		ExtraInputLineCount = 0
		OutputLineCount = 50
		ExtraOutputLineCount = 0

		OnExpression = "HWLINE {0} ON"
		OffExpression = "HWLINE {0} OFF"

		Dim line As Line
		For i As Integer = 1 To InputLineCount
			line = New Line
			line.LineType = HardwareLineTypeEnum.InputOutput
			line.ActiveLow = False
			line.Available = True
			With line
				.Color = Color.DarkSlateBlue.ToArgb
				.Description = "Line " & i
				.LineIndex = i
			End With
			Lines.Add(line)
		Next
		For i As Integer = InputLineCount + 1 To InputLineCount + OutputLineCount
			line = New Line
			line.LineType = HardwareLineTypeEnum.InputOutput
			line.ActiveLow = False
			line.Available = True
			With line
				.Color = Color.DarkSlateBlue.ToArgb
				.Description = "Line " & i
				.LineIndex = i
			End With
			Lines.Add(line)
		Next

		LineCommands = New List(Of VNDLineCommand)
		For Each theLine As Line In Lines
			Dim lineCommand = New VNDLineCommand
			lineCommand.LineNumber = theLine.LineIndex
			lineCommand.TimeType = VNDLineCommand.LineTimeEnum.Always
			LineCommands.Add(lineCommand)
		Next

		ExitMethod()
	End Sub


	<DataMember>
	Public Property TcpListenEnabled As Boolean

	<DataMember>
	Public Property TcpListenPort As Integer = 0

	<DataMember>
	Public Property UdpListenEnabled As Boolean

	<DataMember>
	Public Property UdpListenPort As Integer = 0

	''' <summary>
	''' Makes this device a client of TcpConnectAddress:TcpConnectPort. The address must be an IP
	''' literal because OpenTcpConnectClient uses IPAddress.Parse. Without TcpConnectKeepConnected,
	''' a fresh connection is opened and closed around every Write.
	''' </summary>
	<DataMember>
	Public Property TcpConnectEnabled As Boolean

	<DataMember>
	Public Property TcpConnectAddress As String = String.Empty

	<DataMember>
	Public Property TcpConnectPort As Integer = 0

	<DataMember>
	Public Property TcpConnectKeepConnected As Boolean

	<DataMember>
	Public Property UdpSendEnabled As Boolean

	<DataMember>
	Public Property UdpSendAddress As String = String.Empty

	<DataMember>
	Public Property UdpSendPort As Integer = 0

	''' <summary>
	''' Used twice: as a regular expression (with {0} replaced by {\d+}) when parsing, and as
	''' literal output text. Any other characters with regex meaning therefore change what incoming
	''' text matches.
	''' </summary>
	<DataMember>
	Public Property OnExpression As String

	<DataMember>
	Public Property OffExpression As String

	<DataMember>
	Public Property SendCommandOnConnect As Boolean

	''' <summary>
	''' URL-decoded and sent as ASCII to each accepted TCP client and to the connect client right
	''' after connecting. This happens only when SendCommandOnConnect is set and the command is not
	''' empty.
	''' </summary>
	<DataMember>
	Public Property OnConnectCommand As String = ""

	<DataMember>
	Public Property UseComPort As Boolean

	<DataMember>
	Public Property ComPort As String

	''' <summary>
	''' Comma-separated baud rate, data bits, parity flag and stop bits, read by Open. Missing
	''' trailing fields leave the SerialPort defaults in place.
	''' </summary>
	<DataMember>
	Public Property ComPortSettings As String = "9600,8,0,1"

	''' <summary>
	''' _terminator holds the URL-encoded form and _decodedTerminator the literal text. The defaults
	''' of the two fields describe the same terminator, and the Terminator setter keeps them in
	''' step.
	''' </summary>
	Private _terminator As String = "%0D"
	''' <summary>
	''' Accumulates serial text across DataReceived events until it ends with the terminator.
	''' </summary>
	Private _comPortBuffer As String = ""
	Private _decodedTerminator As String = vbCr
	''' <summary>
	''' A url encoded hex value
	''' </summary>
    <DataMember>
    Public Property Terminator As String
        Get
            Return _terminator
        End Get
        Set(value As String)
            _terminator = value
            ' Decoding in the setter means every reader of _decodedTerminator sees the new value
            ' at once. ProcessIncoming and GetAdvancedMatchedLinesFromIncoming decode Terminator
            ' again on their own.
            _decodedTerminator = WebUtility.UrlDecode(_terminator)
        End Set
    End Property

	Private _stringMatchMode As StringMatchEnum

	<DataMember>
	Public Property StringMatchMode() As StringMatchEnum
		Get
			Return _stringMatchMode
		End Get
		Set(value As StringMatchEnum)
			If Not _stringMatchMode.Equals(value) Then
				_stringMatchMode = value
			End If
		End Set
	End Property

	''' <summary>
	''' Holds one entry per line number. ProcessIncoming and WriteOutputs look entries up with
	''' FirstOrDefault by LineNumber. SetAdditionalParametersXml merges into this list rather than
	''' replacing it.
	''' </summary>
	<DataMember>
	Public Property LineCommands As List(Of VNDLineCommand)

    ''' <summary>
    ''' ProcessIncoming, WriteOutputs and both reset methods all wait on this mutex. It must
    ''' therefore be assigned before Open starts any receiver or the first output cycle runs.
    ''' </summary>
    <IgnoreDataMember>
    Public Property Mutex As Threading.Mutex

    ''' <summary>
    ''' Close clears this flag before closing sockets. Every receive and accept loop woken by the
    ''' close then exits at its next condition check instead of looping again.
    ''' </summary>
    Private _IsRunning As Boolean
    Private mTcpListenEvent As Threading.ManualResetEvent
    Private mUdpListenEvent As Threading.ManualResetEvent
    Private mTcpConnectionEvent As Threading.ManualResetEvent
    Private mTcpConnectClientIsConnected As Boolean
    Private mTcpConnectClient As Socket
    Private mTcpConnectClientTimer As Timers.Timer
    Private mUdpSocket As Socket
    Private mTcpSocket As Socket
    ''' <summary>
    ''' Holds the sockets accepted by the listener. The list is changed only under its lock and read
    ''' through ConnectedClients snapshots, so iteration is not disturbed by threads adding or
    ''' removing clients.
    ''' </summary>
    Private mConnectedTcpClients As List(Of Socket)
    Private _readConnectClientTask As Task
    Private WithEvents _serialPort As SerialPort

    ''' <summary>
    ''' Returns a copy taken under the lock. Callers iterate the copy while reader threads keep
    ''' adding and removing entries in the real list.
    ''' </summary>
    Public ReadOnly Property ConnectedClients() As List(Of Socket)
        Get
            SyncLock mConnectedTcpClients
                Return mConnectedTcpClients.ToList
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Creates the wait handles and client list, marks the device running, opens the serial port if
    ''' configured, and then starts whichever network receivers are enabled. A serial failure is
    ''' logged and does not stop the network setup. A failure in the network section is logged and
    ''' rethrown. Opening an already running device throws.
    ''' </summary>
    Public Overrides Function Open() As Boolean
        EnterMethod()
        CanFlash = False
        CanPulse = False

        If _IsRunning Then Throw New InvalidOperationException("Device is already open.")

        'If the Listen is enable, then we need to open the listen socket and thread.
        mTcpListenEvent = New Threading.ManualResetEvent(True)
        mUdpListenEvent = New Threading.ManualResetEvent(True)
        mTcpConnectionEvent = New Threading.ManualResetEvent(True)
        mConnectedTcpClients = New List(Of Socket)

        ' Set before any loop starts, because every listener and read loop runs only while this
        ' flag is true.
        _IsRunning = True
        'decode the terminator - may be stored as URL encoded
        _decodedTerminator = WebUtility.UrlDecode(Terminator)
        Try
            ' ComPort > "" is a string comparison that is true only for a non-empty name; Nothing
            ' compares as empty.
            If UseComPort AndAlso ComPort > "" Then

                _serialPort = New SerialPort(ComPort)
                ' A threshold of one byte raises DataReceived for every arrival.
                ' _serialPort_DataReceived does the framing by terminator.
                _serialPort.ReceivedBytesThreshold = 1
                _serialPort.ReadBufferSize = MAX_BUFFER_LENGTH
                _serialPort.WriteBufferSize = MAX_BUFFER_LENGTH
                _serialPort.Handshake = Handshake.None
                ' With the default 9600,8,0,1 this gives 9600 baud, 8 data bits, no parity and one
                ' stop bit. Val reads the leading number of each field and yields 0 for text it
                ' cannot parse.
                Dim items = If(ComPortSettings, "").Split(",")
                If items.GetUpperBound(0) >= 0 Then _serialPort.BaudRate = (Val(items(0)))
                If items.GetUpperBound(0) >= 1 Then _serialPort.DataBits = (Val(items(1)))
                ' Parity is read as a flag rather than a Parity value: 0 gives None, and any
                ' non-zero number gives Mark.
                If items.GetUpperBound(0) >= 2 Then _serialPort.Parity = If(Convert.ToBoolean(Val(items(2))), Parity.Mark, Parity.None)
                If items.GetUpperBound(0) >= 3 Then
                    ' Values other than those tested (for example 3) leave the port's current
                    ' stop-bit setting unchanged.
                    Dim stopBitValue = Val(items(3))
                    If stopBitValue <= 0 Then
                        _serialPort.StopBits = StopBits.None
                    ElseIf stopBitValue = 1 Then
                        _serialPort.StopBits = StopBits.One
                    ElseIf stopBitValue = 1.5 Then
                        _serialPort.StopBits = StopBits.OnePointFive
                    ElseIf stopBitValue = 2 Then
                        _serialPort.StopBits = StopBits.Two
                    End If
                End If
                _serialPort.Open()
                HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Opened COM port {1}", Description, ComPort), HardwareServerLogEntry.StatusEnum.OK)
            End If

        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to open COM port {ComPort}: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
            AppendException2(ex)
        End Try

        Try
            If TcpListenEnabled Then
                ' Both listeners run on thread-pool threads and block in Accept or Receive until
                ' Close closes their sockets.
                Threading.ThreadPool.QueueUserWorkItem(Sub() StartTcpListener())
			End If
			If UdpListenEnabled Then
                Threading.ThreadPool.QueueUserWorkItem(Sub() StartUdpListener())
			End If
			' Without KeepConnected no background connection exists; Write connects and
			' disconnects on each send instead.
			If TcpConnectEnabled AndAlso TcpConnectKeepConnected Then
				Dim sMsg = "Initialising TCPConnect Client: KeepConnected set"
				Append(sMsg, DebugMode.Normal, DebugIndent.None)

				' LongRunning gives the read loop its own thread. The loop blocks in Receive, or
				' sleeps in 50 ms steps, for the device's whole lifetime.
				_readConnectClientTask = Task.Factory.StartNew(AddressOf ReadConnectClientThread, TaskCreationOptions.LongRunning)

				mTcpConnectClientTimer = New Timers.Timer()
				' The 250 ms tick checks and re-establishes the connection. TcpConnectTimerTick
				' stops the timer while it works, so a 2 s connect attempt does not pile up
				' overlapping ticks.
				mTcpConnectClientTimer.Interval = 250
				AddHandler mTcpConnectClientTimer.Elapsed, AddressOf TcpConnectTimerTick
				mTcpConnectClientTimer.Start()
			End If
			HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Description), HardwareServerLogEntry.StatusEnum.OK)
		Catch ex As Exception
			HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Device failed to open: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
			Dim sMsg As String = "Could not Open device " & Me.Description & " : " & ex.Message
			Append(sMsg, DebugMode.Normal, DebugIndent.None)
            Throw
        Finally
            ExitMethod()
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Clears every line's Advanced commands and time windows after the base reset. The
    ''' LineCommands entries themselves are kept, so each line can still be looked up.
    ''' </summary>
    Public Overrides Sub Reset()
        MyBase.Reset()
        For Each lineCmd In LineCommands
            lineCmd.OnCommand = ""
            lineCmd.OffCommand = ""
            lineCmd.TimeType = VNDLineCommand.LineTimeEnum.Always
            lineCmd.Times.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Runs on a timer thread with the timer stopped for the duration. In Disconnected, it either
    ''' promotes to Connected when the socket still passes the live check, or starts a new connect
    ''' attempt that can block up to 2 s. In Connected, it demotes to Disconnected when the check
    ''' fails, and the next tick then reconnects.
    ''' </summary>
    Private Sub TcpConnectTimerTick(sender As Object, e As System.Timers.ElapsedEventArgs)
        mTcpConnectClientTimer.Stop()

        Select Case _tcpClientState
            Case TcpClientConnectStateEnum.Disconnected
                If TcpConnectClientIsConnected() Then
                    _tcpClientState = TcpClientConnectStateEnum.Connected
                Else
                    OpenTcpConnectClient()
                End If

            Case TcpClientConnectStateEnum.Connected
                'Verify that we are still connected
                If Not TcpConnectClientIsConnected() Then _tcpClientState = TcpClientConnectStateEnum.Disconnected
        End Select

        ' The null-conditional restart matters because Close clears this field during teardown,
        ' possibly while a tick is still running.
        mTcpConnectClientTimer?.Start()
    End Sub

    ''' <summary>
    ''' A socket counts as live only if it reports Connected, is writable, and is not readable with
    ''' zero bytes available (the sign that the peer has closed). Each Poll waits up to 50000
    ''' microseconds, that is 50 ms. Any exception, such as one from a disposed socket, gives False.
    ''' </summary>
    Private Function TcpConnectClientIsConnected() As Boolean
        Try
            Return ((mTcpConnectClient IsNot Nothing) AndAlso mTcpConnectClient.Connected AndAlso Not (mTcpConnectClient.Poll(50000, SelectMode.SelectRead) AndAlso mTcpConnectClient.Available = 0) AndAlso mTcpConnectClient.Poll(50000, SelectMode.SelectWrite))
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces any existing client socket with a new one, starts an asynchronous connect and waits
    ''' up to 2000 ms on mTcpConnectionEvent. The callback completes the connect only while the
    ''' state is still Connecting; on success it sets Connected, sends the on-connect command and
    ''' signals the event. A timeout or failure leaves the state Disconnected. A connect that
    ''' finishes after the wait has given up finds the state no longer Connecting and is ignored.
    ''' </summary>
    Private Sub OpenTcpConnectClient()
        EnterMethod()
        If mTcpConnectClient IsNot Nothing Then
            mTcpConnectClient?.Dispose()
            mTcpConnectClient = New Socket(SocketType.Stream, ProtocolType.Tcp)
        Else
            mTcpConnectClient = New Socket(SocketType.Stream, ProtocolType.Tcp)
        End If
        Dim sMsg = "Creating socket"
        Append(sMsg, DebugMode.Normal, DebugIndent.None)
        Try
            ' Reset before BeginConnect, so the WaitOne below returns early only for this
            ' attempt's callback.
            mTcpConnectionEvent.Reset()
            _tcpClientState = TcpClientConnectStateEnum.Connecting
            sMsg = "OpenTcpConnectClient: Begin Connecting..."
            Append(sMsg, DebugMode.Normal, DebugIndent.None)
            Dim onConnected As New AsyncCallback(Sub(ar As IAsyncResult)
                                                     If _tcpClientState = TcpClientConnectStateEnum.Connecting Then
                                                         Try
                                                             If mTcpConnectClient IsNot Nothing Then
                                                                 mTcpConnectClient.EndConnect(ar)

                                                                 _tcpClientState = TcpClientConnectStateEnum.Connected
                                                                 SendOnConnectCommand(mTcpConnectClient)
                                                                 mTcpConnectionEvent.Set()
                                                             End If
                                                         Catch ex As Exception
                                                             _tcpClientState = TcpClientConnectStateEnum.Disconnected
                                                         End Try
                                                     End If
                                                 End Sub)
            ' IPAddress.Parse throws for a host name or a malformed address; the catch below then
            ' marks the state Disconnected.
            mTcpConnectClient.BeginConnect(IPAddress.Parse(TcpConnectAddress), TcpConnectPort, onConnected, Nothing)
            If Not mTcpConnectionEvent.WaitOne(2000) Then _tcpClientState = TcpClientConnectStateEnum.Disconnected
        Catch ex As Exception
            _tcpClientState = TcpClientConnectStateEnum.Disconnected
        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Sends the URL-decoded OnConnectCommand as ASCII bytes. A send failure is only logged, and
    ''' the connection stays in use.
    ''' </summary>
    Private Sub SendOnConnectCommand(client As Socket)
        If client IsNot Nothing AndAlso SendCommandOnConnect AndAlso OnConnectCommand <> "" Then
            Dim buffer As Byte() = Text.Encoding.ASCII.GetBytes(WebUtility.UrlDecode(OnConnectCommand))
            Try
                client.Send(buffer, buffer.Length, SocketFlags.None)
            Catch ex As Exception
                Append($"Failed to send OnConnect command to {client.RemoteEndPoint.ToString()}", DebugMode.Normal, DebugIndent.None)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stops the reconnect timer, releases the serial port and clears the running flag. It then
    ''' closes the listeners, the connect client and the UDP socket so blocked threads wake and
    ''' exit. The read task is awaited only after its socket is disposed: disposal makes a blocked
    ''' Receive fail, and the loop then sees the cleared flag. Errors from closing the listeners are
    ''' swallowed so teardown reaches the remaining steps.
    ''' </summary>
    Public Overrides Sub Close()
        EnterMethod()

		If TcpConnectEnabled AndAlso TcpConnectKeepConnected Then
			' Removing the handler first keeps a tick that fires during teardown from starting a
			' new connection.
			RemoveHandler mTcpConnectClientTimer.Elapsed, AddressOf TcpConnectTimerTick
			mTcpConnectClientTimer.Stop()
		End If

		If UseComPort AndAlso _serialPort IsNot Nothing AndAlso _serialPort.IsOpen Then
            _serialPort?.DiscardInBuffer()
            _serialPort?.DiscardOutBuffer()
            _serialPort?.Dispose()
        End If
        _IsRunning = False

        Try
            CloseTcpListener()
        Catch ex As Exception
        End Try

        Try
            CloseUdpListener()
        Catch ex As Exception
        End Try

        mTcpConnectionEvent?.Dispose()
        mTcpConnectionEvent = Nothing
        ' Disposing the client socket unblocks the read task's Receive, so the Wait below can
        ' finish.
        mTcpConnectClient?.Dispose()
        mTcpConnectClient = Nothing
        'Wait for the ConnectClient Read Thread to complete.
        If TcpConnectEnabled AndAlso TcpConnectKeepConnected Then _readConnectClientTask.Wait()
        mTcpConnectClientTimer?.Dispose()
        mTcpConnectClientTimer = Nothing

        mUdpSocket?.Dispose()
        mUdpSocket = Nothing
        mTcpSocket?.Dispose()
        mTcpSocket = Nothing

        ' The listen events are reset when the listeners start and set by CloseTcpListener and
        ' CloseUdpListener. The 5000 ms wait bounds how long Close can block on each one before
        ' disposing it.
        If mTcpListenEvent IsNot Nothing AndAlso Not mTcpListenEvent.SafeWaitHandle.IsClosed Then
            mTcpListenEvent.WaitOne(5000)
            mTcpListenEvent.Close()
            mTcpListenEvent.Dispose()
            mTcpListenEvent = Nothing
        End If
        If mUdpListenEvent IsNot Nothing AndAlso Not mUdpListenEvent.SafeWaitHandle.IsClosed Then
            mUdpListenEvent.WaitOne(5000)
            mUdpListenEvent.Dispose()
            mUdpListenEvent = Nothing
        End If

        'Shutdown down here so that we don't shut it down twice.
        _IsRunning = False

        ExitMethod()
    End Sub

    Private Sub Write(lineStates As List(Of LineUpdateState))
        If lineStates IsNot Nothing AndAlso lineStates.Any Then
            EnterMethod()
            Dim sMsg As String
            Dim buffer As Byte()
            Dim sTextToSend As String
            If TcpListenEnabled Then
                sMsg = $"TCP Listen Is enabled, starting send to {mConnectedTcpClients.Count} clients"
                Append(sMsg, DebugMode.Normal, DebugIndent.None)

				' Failed sockets are collected here and removed after the loop, which iterates a
				' ConnectedClients snapshot.
				Dim removeSockets As New List(Of Socket)
				For Each client In ConnectedClients
					Dim removeSocket As Boolean = False
					Try
                        If (client Is Nothing) OrElse (client.RemoteEndPoint Is Nothing) OrElse (Not client.Connected) Then
                            removeSocket = True
                            sMsg = "Client socket is not set or is not connected, removing..."
                            Append(sMsg, DebugMode.Normal, DebugIndent.None)
                            Continue For
                        Else
                            sMsg = $"Connected client: {client.RemoteEndPoint.ToString()}"
                            Append(sMsg, DebugMode.Normal, DebugIndent.None)
                        End If

                        ' When every text is filtered out, only the terminator remains. With a
                        ' whitespace terminator such as CR or LF, the IsNullOrWhiteSpace check
                        ' below then skips this client.
                        sTextToSend = String.Join(_decodedTerminator,
                                                  lineStates.Where(Function(s) Not client.Equals(s.Line.Tag)) _
                                                  .Select(Function(s) s.StateText).ToArray) & _decodedTerminator

                        If String.IsNullOrWhiteSpace(sTextToSend) Then Continue For
                        Try
                            buffer = Text.Encoding.ASCII.GetBytes(sTextToSend)
                            client.Send(buffer, buffer.Length, SocketFlags.None)
                            sMsg = $"Sent '{sTextToSend}' to {client.RemoteEndPoint.ToString()}"
                            Append(sMsg, DebugMode.Normal, DebugIndent.None)
                        Catch ex As Exception
                            removeSocket = True
                            Dim ip As IPEndPoint = TryCast(client.RemoteEndPoint, IPEndPoint)
                            Dim dAddress As String = ""
                            If ip IsNot Nothing Then dAddress = ip.Address.ToString()
                            sMsg = $"Error sending TCP packet '{sTextToSend}' to client address <{dAddress}> : {ex.Message}"
                            Append(sMsg, DebugMode.Normal, DebugIndent.None)
                        End Try

                    Catch ex As Exception
                        sMsg = $"Error sending VND line state change to a client : {ex.Message}"
                        Append(sMsg, DebugMode.Normal, DebugIndent.None)
                        removeSocket = True
                    Finally
                        ' Runs even after Continue For, so unconnected sockets are also queued for
                        ' removal.
                        If removeSocket Then removeSockets.Add(client)
                    End Try
                Next

				For Each sock In removeSockets
					RemoveTcpClient(sock)
				Next
			End If

			If UdpSendEnabled Then
				sMsg = "UDP Send is enabled, starting send..."
				Append(sMsg, DebugMode.Normal, DebugIndent.None)
				sTextToSend = ""
                Try
                    'Append a carriage return to all lines
                    sTextToSend = String.Join(_decodedTerminator, lineStates.Select(Function(s) s.StateText).ToArray) & _decodedTerminator
                    If String.IsNullOrWhiteSpace(sTextToSend) Then Exit Try

                    buffer = Text.Encoding.ASCII.GetBytes(sTextToSend)
                    ' A new UdpClient is created for each batch. For a datagram socket, Connect
                    ' only fixes the default destination, so no listener has to exist at that
                    ' address.
                    Using clientUdp As New UdpClient()
                        clientUdp.Connect(UdpSendAddress, UdpSendPort)
                        clientUdp.Send(buffer, buffer.Length)
                    End Using
                Catch ex As Exception
                    sMsg = $"Error sending UDP packet '{sTextToSend}' to client {UdpSendAddress} : {ex.Message}"
                    Append(sMsg, DebugMode.Normal, DebugIndent.None)
                End Try
            End If

            If TcpConnectEnabled Then
                sMsg = "TCP Connect is enabled, sending out"
                Append(sMsg, DebugMode.Normal, DebugIndent.None)

                If Not TcpConnectKeepConnected Then
                    sMsg = "TCP Connect is enabled, KeepConnected not set, opening connection"
                    Append(sMsg, DebugMode.Normal, DebugIndent.None)
                    ' Without KeepConnected this can block up to 2 s per Write while connecting.
                    OpenTcpConnectClient()
                End If
                'Even if we opened a connection above, make sure that it is in the 
                'Connected state before we write out.
                If _tcpClientState = TcpClientConnectStateEnum.Connected Then
                    Try
                        sMsg = "Connected, sending..."
                        Append2(DebugMode.Detailed, sMsg)

                        sTextToSend = String.Join(_decodedTerminator,
                                                  lineStates.Where(Function(s) Not mTcpConnectClient.Equals(s.Line.Tag)) _
                                                  .Select(Function(s) s.StateText).ToArray) & _decodedTerminator

                        If String.IsNullOrWhiteSpace(sTextToSend) Then Exit Try

                        Dim buffer1 As Byte() = Text.Encoding.ASCII.GetBytes(sTextToSend)
                        mTcpConnectClient.Send(buffer1, 0, buffer1.Length, SocketFlags.None)
                    Catch ex As Exception
                        _tcpClientState = TcpClientConnectStateEnum.Disconnected
                    End Try
                End If
                ' CloseSocket takes its argument ByRef, so this also sets mTcpConnectClient to
                ' Nothing. The next Write then creates a new socket in OpenTcpConnectClient.
                If Not TcpConnectKeepConnected Then
                    sMsg = "KeepConnected not set, closing connection"
                    Append2(DebugMode.Detailed, sMsg)
                    CloseSocket(mTcpConnectClient)
                    _tcpClientState = TcpClientConnectStateEnum.Disconnected
                End If
            End If
            ' Text is filtered against the serial port object, which _serialPort_DataReceived
            ' stores as the sender. Changes that arrived over serial are therefore not echoed back
            ' on it. Write errors are ignored.
            If UseComPort Then
                Try
                    sTextToSend = String.Join(_decodedTerminator,
                                                  lineStates.Where(Function(s) Not _serialPort.Equals(s.Line.Tag)) _
                                                  .Select(Function(s) s.StateText).ToArray) & _decodedTerminator
                    If String.IsNullOrWhiteSpace(sTextToSend) Then Exit Try
                    Dim buffer2 As Byte() = Text.Encoding.ASCII.GetBytes(sTextToSend)
                    _serialPort.Write(buffer2, 0, buffer2.Length)
                Catch ex As Exception
                    'Do not do anything.  Will try again later.
                End Try
            End If

            ExitMethod()
        End If
    End Sub

    ''' <summary>
    ''' Removes a socket from the client list under the lock, then shuts it down and disposes it,
    ''' ignoring errors. Both Write and the socket's own read thread can call this for the same
    ''' socket; a second call finds nothing to remove in the list.
    ''' </summary>
    Private Sub RemoveTcpClient(sock As Socket)
        EnterMethod()
        If sock IsNot Nothing Then
            SyncLock mConnectedTcpClients
                mConnectedTcpClients.Remove(sock)
            End SyncLock
            Try
                sock.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            Try
                sock.Dispose()
            Catch ex As Exception
            End Try
            sock = Nothing
        End If
        Dim sMsg = String.Format("There are {0} clients connected", mConnectedTcpClients.Count)
        Append(sMsg, DebugMode.Normal, DebugIndent.None)
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Shutdown and Close each ignore their own errors. A socket that never connected, or is
    ''' already closed, still ends with the caller's variable cleared.
    ''' </summary>
    Private Sub CloseSocket(ByRef sock As Socket)
        EnterMethod()
        Try
            sock.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        Try
            sock.Close()
        Catch ex As Exception
        End Try
        sock = Nothing
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Binds to every IPv4 address on TcpListenPort and accepts connections until _IsRunning is
    ''' false. Each accepted socket gets its own thread running ReadSocket. While 256 or more
    ''' clients are registered, it sleeps 50 ms per pass instead of accepting, so new connections
    ''' wait in the backlog of 100. Closing mTcpSocket makes the blocked Accept throw, which ends
    ''' the loop.
    ''' </summary>
    Private Sub StartTcpListener()
        EnterMethod()
        Try
            mTcpListenEvent.Reset()

            Dim listenAddress As IPAddress = IPAddress.Any
            Dim listenEndPoint As New IPEndPoint(listenAddress, TcpListenPort)
            Dim sMsg As String
            sMsg = "Creating socket"
            Append(sMsg, DebugMode.Normal, DebugIndent.None)
            mTcpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                mTcpSocket.Bind(listenEndPoint)
                '//start listner
                mTcpSocket.Listen(100)

                Do
                    ' The limit counts only registered sockets; an accepted socket joins the list
                    ' once its own thread starts.
                    If mConnectedTcpClients.Count >= 256 Then
                        Threading.Thread.Sleep(50)
                    Else
                        Dim acceptSocket As Socket = mTcpSocket.Accept()

                        Dim readThread As New Threading.Thread(AddressOf ReadSocket)
                        readThread.Start(acceptSocket)
                    End If
                Loop While _IsRunning
            Catch ex As Exception When ex.HResult = -2147467259 'Some thread is shutting this socket down.
                Exit Try
            Catch ex As Exception
                sMsg = "TCP listener error: " & ex.Message
                Append(sMsg, DebugMode.Normal, DebugIndent.None)
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to listen on TCP port {TcpListenPort}: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
            End Try
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Registers the socket under the lock, on its own thread, before reading, so Write and
    ''' CloseTcpListener can reach it.
    ''' </summary>
    Private Sub ReadSocket(clientSocket As Socket)
        SyncLock mConnectedTcpClients
            mConnectedTcpClients.Add(clientSocket)
        End SyncLock
        ReadTcpSocketThread(clientSocket)
    End Sub

    ''' <summary>
    ''' Reads one client until it closes, errors or the device stops. Received ASCII text
    ''' accumulates until it ends with the decoded terminator. The whole block then goes to
    ''' ProcessIncoming with the socket as sender, and accumulation starts over. On exit the client
    ''' is removed and disposed.
    ''' </summary>
    Private Sub ReadTcpSocketThread(sock As Socket)
        If sock IsNot Nothing Then
            Dim bytes As Integer
            SendOnConnectCommand(sock)
            Dim buffer(BufferSize - 1) As Byte
            Dim data As String = String.Empty
            'Use a do loop so that we leave the thread running if there is and error with the socket
            Do While _IsRunning
                Try
                    ' Receive blocks. An exception, such as the one raised after CloseTcpListener
                    ' closes the socket, ends the loop; so does a return of 0, which means the
                    ' peer closed its side.
                    bytes = sock.Receive(buffer)
                Catch ex As Exception
                    Exit Do
                End Try
                If bytes = 0 Then Exit Do
                Dim newData As String = Text.Encoding.ASCII.GetString(buffer, 0, bytes)
                Dim ip As IPEndPoint = TryCast(sock.RemoteEndPoint, IPEndPoint)

                Append($"VND:TCP:{ip.Address.ToString()}:{ip.Port} sent '{newData}'", DebugMode.Normal, DebugIndent.None)

                data &= newData
                ' Once 4096 characters accumulate without a terminator, the older text is dropped
                ' and only this chunk is kept, bounding memory per client.
                If data.Length >= MAX_BUFFER_LENGTH Then
                    data = newData
                End If

                ' With an empty Terminator, each received chunk is processed as soon as it
                ' arrives.
                If Terminator > "" Then

                    ' Accepts clients that end lines with CRLF when the terminator is CR or LF: a
                    ' trailing CRLF is replaced by the terminator. For example, HWLINE {3} ON
                    ' followed by CRLF becomes HWLINE {3} ON followed by CR. Only the trailing
                    ' pair is rewritten, and only when more than two characters are buffered.
                    If _decodedTerminator = vbCr Or _decodedTerminator = vbLf Then
                        If data.Length > (vbCrLf.Length) AndAlso data.EndsWith(vbCrLf) Then
                            data = data.Substring(0, data.Length - vbCrLf.Length) & _decodedTerminator
                        End If
                    End If

                    If Not data.EndsWith(_decodedTerminator) Then Continue Do

                End If
                Append($"VND:TCP: Will process '{newData}' from {ip.Address.ToString()}:{ip.Port}", DebugMode.Normal, DebugIndent.None)
                Dim params = New ClientRequestInfo(data, sock)
                ProcessIncoming(params)
                data = String.Empty
                Array.Clear(buffer, 0, buffer.Length)
            Loop
            RemoveTcpClient(sock)
        End If
    End Sub

    ''' <summary>
    ''' Decodes only the received byte count. It then normalises CRLF to LF and LF to CR, in that
    ''' order, so a CRLF ends up as a single CR. The result goes to ProcessIncoming on its own
    ''' thread with no sender. UDP-triggered changes are therefore echoed to every destination, and
    ''' a query over UDP gets no reply.
    ''' </summary>
    Private Sub ReadUdpBuffer(params As ThreadBuffer)
        Dim data As String = Text.Encoding.ASCII.GetString(params.Buffer.Take(params.Size).ToArray, 0, params.Size)
        data = Replace(data, vbCrLf, vbLf)
        data = Replace(data, vbLf, vbCr)

        Dim readThread As New Threading.Thread(AddressOf ProcessIncoming)
        readThread.Start(New ClientRequestInfo(data, Nothing))

    End Sub

    ''' <summary>
    ''' Binds a datagram socket on UdpListenPort for every IPv4 address. Each datagram, in a freshly
    ''' allocated buffer, is handed to a new thread. Receive errors do not stop the loop, because
    ''' Continue Do goes to the Loop While test. Once Close has cleared _IsRunning, a failing
    ''' Receive therefore ends the listener.
    ''' </summary>
    Private Sub StartUdpListener()
        EnterMethod()
        Try
            mUdpListenEvent.Reset()

            Dim listenAddress As IPAddress = IPAddress.Any
            Dim listenEndPoint As New IPEndPoint(listenAddress, UdpListenPort)

            mUdpSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                mUdpSocket.Bind(listenEndPoint)

                Do
                    Dim bytes As Integer = 0
                    Dim newBuffer(BufferSize - 1) As Byte
                    Try
                        bytes = mUdpSocket.Receive(newBuffer)
                    Catch ex As Exception
                        Continue Do 'Keep the listener running even if an error happens.
                    End Try
                    Dim readThread As New Threading.Thread(AddressOf ReadUdpBuffer)
                    readThread.Start(New ThreadBuffer(newBuffer, bytes))
                Loop While _IsRunning
            Catch ex As Exception
                HardwareServer.Instance.AddServerLogEntry(Nothing, $"{Description}: Failed to listen on UDP port {UdpListenPort}: {ex.Message}", HardwareServerLogEntry.StatusEnum.[Error])
                Dim sMsg As String = "Error starting UDP listener: " & ex.Message
                Append(sMsg, DebugMode.Normal, DebugIndent.None)
            End Try
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Shuts down and closes every registered client, which wakes their read threads so they exit
    ''' and deregister. It then closes the listening socket to break Accept and sets mTcpListenEvent
    ''' for Close.
    ''' </summary>
    Private Sub CloseTcpListener()
        EnterMethod()

        For Each sock In ConnectedClients
            Try
                sock.Shutdown(SocketShutdown.Both)
                sock.Close()
            Finally
                sock?.Dispose()
            End Try
        Next

        Try
            mTcpSocket?.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            mTcpSocket?.Close()
        Catch ex As Exception
        End Try
        mTcpSocket = Nothing
        Try
            mTcpListenEvent.Set()
        Catch ex As Exception

        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Closing the UDP socket makes the blocked Receive fail. With _IsRunning already false, the
    ''' receive loop then ends.
    ''' </summary>
    Private Sub CloseUdpListener()
        EnterMethod()
        Try
            mUdpSocket?.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try
        Try
            mUdpSocket?.Close()
        Catch ex As Exception
        End Try
        mUdpSocket = Nothing
        Try
            mUdpListenEvent.Set()
        Catch ex As Exception

        End Try
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Entry point for every receive path, run under the shared Mutex. It splits the text on the
    ''' decoded terminator, or keeps it whole if the terminator is absent. Blank parts are dropped,
    ''' null characters stripped, and each part handled as a query or a line command. A changed line
    ''' records param.Sender in its Tag for Write's echo filter. A query is answered once, after all
    ''' parts, however often it appeared.
    ''' </summary>
    Private Sub ProcessIncoming(param As ClientRequestInfo)
        Dim shouldSendCurrentSatateOnValidLine As Boolean
        EnterMethod(param?.Data)

        shouldSendCurrentSatateOnValidLine = False
        Try
            Mutex.WaitOne()

            Dim messages As List(Of String)
            ' Example: HWLINE {2} ON, CR, HW?, CR splits into HWLINE {2} ON, HW? and an empty
            ' trailing part, which the whitespace filter removes.
            If Terminator > "" AndAlso param.Data.IndexOf(WebUtility.UrlDecode(Terminator)) >= 0 Then
                messages = Split(param.Data, WebUtility.UrlDecode(Terminator)).ToList
            Else
                messages = New List(Of String)
                messages.Add(param.Data)
            End If

            If StringMatchMode = StringMatchEnum.Single Then
                For Each sIncoming As String In messages.Where(Function(str) Not String.IsNullOrWhiteSpace(str)) _
                                                    .Select(Function(str) str.Replace(vbNullChar, ""))
                    Dim lineNumber As Integer = -1 'Used for write operations
                    If String.Compare(sIncoming, QUERY_LINE_STATES_COMMAND, True) = 0 Then
                        'This is a query of the current line state.  
                        'Set flag to output state when receive is valid
                        shouldSendCurrentSatateOnValidLine = True
                    Else
                        Dim newState As Boolean
                        Dim onMatch As Match
                        ' With the default expression the pattern is HWLINE {\d+} ON. The braces
                        ' are taken literally because {\d+} is not a valid quantifier, so HWLINE
                        ' {12} ON matches and HWLINE 12 ON does not. The match may occur anywhere
                        ' within the message.
                        Dim searchTag = OnExpression.Replace("{0}", "{\d+}")
                        onMatch = Regex.Match(sIncoming, searchTag)
                        If onMatch.Success Then
                            newState = True
                        Else
                            ' The Off pattern is tried only when On fails. When neither matches,
                            ' lineNumber stays -1 and nothing changes.
                            onMatch = Regex.Match(sIncoming, OffExpression.Replace("{0}", "{\d+}"))
                            If onMatch.Success Then newState = False
                        End If
                        If onMatch.Success Then
                            onMatch = Regex.Match(onMatch.Value, "{\d+}")
                            If onMatch.Success Then
                                lineNumber = Val(onMatch.Value.Replace("{", "").Replace("}", ""))
                            End If
                        End If
                        ' A positive number with no matching line, such as 150, is only logged.
                        If lineNumber > 0 Then
                            Dim theLine = Lines.Where(Function(k) k.LineIndex = lineNumber).FirstOrDefault
                            If theLine IsNot Nothing Then
                                theLine.Tag = param.Sender
                                ChangeLineState(theLine, newState, If(newState, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
                            Else
                                Dim sMsg As String = "Line number " & lineNumber & " does not exist"
                                Append(sMsg, DebugMode.Normal, DebugIndent.None)
                            End If
                        End If
                    End If
                Next
            ElseIf StringMatchMode = StringMatchEnum.Advanced Then
                For Each sData As String In messages.Where(Function(str) Not String.IsNullOrWhiteSpace(str)) _
                                                    .Select(Function(str) str.Replace(vbNullChar, ""))
                    If String.Compare(sData, QUERY_LINE_STATES_COMMAND, True) = 0 Then
                        'This is a query of the current line state.  
                        'Set flag to output state when receive is valid
                        shouldSendCurrentSatateOnValidLine = True
                    Else
                        ' Returns one entry for each configured line command that is allowed now.
                        ' Flags tell whether this text equals its decoded on or off command.
                        Dim matches As List(Of VNDLineMatch) = GetAdvancedMatchedLinesFromIncoming(sData)

                        For Each lineMatch As VNDLineMatch In matches

                            Dim theLine = Lines.Where(Function(l) l.LineIndex = lineMatch.LineNumber).FirstOrDefault
                            If theLine IsNot Nothing Then

                                Dim lineCommand = LineCommands.Where(Function(c) c.LineNumber = lineMatch.LineNumber).FirstOrDefault
                                ' The reaction depends on the current state. From Clear, only an
                                ' on-match acts. From Flash or Pulse, an on-match wins over an
                                ' off-match. From Set, only an off-match acts. An on-match for a
                                ' line with no OffCommand becomes a one-second pulse; with an
                                ' OffCommand it latches on as Set.
                                Select Case theLine.State
                                    Case HardwareLineStateEnum.Clear
                                        'Change state to on only if onMatch
                                        If lineMatch.OnMatch Then
                                            If String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                                                theLine.Tag = param.Sender
                                                theLine.PulseDuration = TimeSpan.FromSeconds(1)
                                                theLine.PulseEnd = Now.Add(theLine.PulseDuration)
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Pulse)
                                            Else
                                                theLine.Tag = param.Sender
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Set)
                                            End If
                                        End If
                                    Case HardwareLineStateEnum.Flash
                                        If lineMatch.OnMatch Then
                                            If String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                                                theLine.Tag = param.Sender
                                                theLine.PulseDuration = TimeSpan.FromSeconds(1)
                                                theLine.PulseEnd = Now.Add(theLine.PulseDuration)
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Pulse)
                                            Else
                                                theLine.Tag = param.Sender
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Set)
                                            End If
                                        ElseIf lineMatch.OffMatch Then
                                            theLine.Tag = param.Sender
                                            ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
                                        End If

                                    Case HardwareLineStateEnum.Pulse
                                        'Change to on only if not currently on
                                        If lineMatch.OnMatch Then
                                            If String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                                                theLine.Tag = param.Sender
                                                theLine.PulseDuration = TimeSpan.FromSeconds(1)
                                                theLine.PulseEnd = Now.Add(theLine.PulseDuration)
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Pulse)
                                            Else
                                                theLine.Tag = param.Sender
                                                ChangeLineState(theLine, True, HardwareLineStateEnum.Set)
                                            End If
                                        ElseIf lineMatch.OffMatch Then
                                            theLine.Tag = param.Sender
                                            ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
                                        End If

                                    Case HardwareLineStateEnum.Set
                                        'Change to off only if currently on
                                        If lineMatch.OffMatch Then
                                            theLine.Tag = param.Sender
                                            ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
                                        End If

                                    Case Else
                                        'Skip any other command.

                                End Select
                            End If
                        Next
                    End If

                Next 'next incoming command
            End If

            ' Replies to the sender of the whole block, so the reply reaches a TCP client or the
            ' serial port but not a UDP sender.
            If shouldSendCurrentSatateOnValidLine Then SendQueryLineStatesReply(param)

        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        Finally
            ExitMethod()
            ' Released in Finally, so an exception during matching does not leave WriteOutputs and
            ' the reset methods waiting.
            Mutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Splits the text on the decoded terminator and checks each line command that has an on or off
    ''' command and is inside its allowed time. A command matches only when a part equals its
    ''' URL-decoded text exactly, using a case-sensitive invariant-culture comparison. Entries are
    ''' added even when neither flag is set; ProcessIncoming then changes nothing for them. Distinct
    ''' drops repeated entries by VNDLineMatch's own equality.
    ''' </summary>
    Friend Function GetAdvancedMatchedLinesFromIncoming(data As String) As List(Of VNDLineMatch)
        Dim matches As New List(Of VNDLineMatch)
        If String.IsNullOrWhiteSpace(data) Then Return matches

        Dim receivedCommands As String() = Split(data, WebUtility.UrlDecode(Terminator))

        For Each lineCommand In LineCommands
            If String.IsNullOrWhiteSpace(lineCommand.OnCommand) AndAlso String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then Continue For

            ' Now.TimeOfDay is local time.
            If AdvancedCommandIsAllowedTime(lineCommand, Now.TimeOfDay) Then

                Dim onCommand As String = WebUtility.UrlDecode(lineCommand.OnCommand)
                Dim offCommand As String = WebUtility.UrlDecode(lineCommand.OffCommand)

                Dim bOn As Boolean = False, bOff As Boolean = False
                If Not String.IsNullOrWhiteSpace(lineCommand.OnCommand) Then
                    For Each rx In receivedCommands
                        bOn = rx.Equals(onCommand, StringComparison.InvariantCulture)
                        If bOn Then Exit For
                    Next
                End If
                If Not String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                    For Each rx In receivedCommands
                        bOff = rx.Equals(offCommand, StringComparison.InvariantCulture)
                        If bOff Then Exit For
                    Next
                End If
                matches.Add(New VNDLineMatch(lineCommand.LineNumber, bOn, bOff))


            End If
        Next
        Return matches.Distinct.ToList
    End Function

    ''' <summary>
    ''' Always allows and Never blocks. Specific allows when the time falls inside any window. A
    ''' window whose end is before its start runs past midnight, so its end gets a day added and the
    ''' time is also tried one day later. Example: 22:00 to 02:00 becomes 22:00 to 26:00, and at
    ''' 01:00 the shifted value 25:00 lies between them. Specific with no windows, or any other time
    ''' type, gives False.
    ''' </summary>
    Private Function AdvancedCommandIsAllowedTime(lineCommand As VNDLineCommand, timeOfDay As TimeSpan) As Boolean
        If lineCommand Is Nothing Then Return False

        Select Case lineCommand.TimeType
            Case VNDLineCommand.LineTimeEnum.Always
                Return True
            Case VNDLineCommand.LineTimeEnum.Specific
                For Each theTime In lineCommand.Times
                    Dim theStart = theTime.StartTime
                    Dim theEnd = theTime.EndTime
                    ' The check against one day skips the wrap for a start that already lies
                    ' beyond a day.
                    If theStart < TimeSpan.FromDays(1) AndAlso theEnd < theStart Then
                        theEnd = theEnd.Add(TimeSpan.FromDays(1))
                    End If
                    If IsInRange(timeOfDay, theStart, theEnd) OrElse IsInRange(timeOfDay.Add(TimeSpan.FromDays(1)), theStart, theEnd) Then Return True
                Next
            Case VNDLineCommand.LineTimeEnum.Never
                Return False
        End Select

        Return False
    End Function

    Private Sub SendQueryLineStatesReply(param As ClientRequestInfo)
        EnterMethod()

        Dim s As String = ""
        For Each theLine In Lines
            If theLine.IsOn Then
                s &= OnExpression.Replace("{0}", "{" & theLine.LineIndex & "}") & _decodedTerminator
            Else
                s &= OffExpression.Replace("{0}", "{" & theLine.LineIndex & "}") & _decodedTerminator
            End If
        Next

        If StringMatchMode = StringMatchEnum.Single Then s &= _decodedTerminator

        Try
            Dim buffer As Byte() = Text.Encoding.Default.GetBytes(s)
            Dim sock As Socket = TryCast(param.Sender, Socket)
            If sock IsNot Nothing Then
                sock.Send(buffer, buffer.Length, SocketFlags.None)
            Else
                Dim sPort As SerialPort = TryCast(param.Sender, SerialPort)
                If sPort IsNot Nothing Then
                    sPort.Write(buffer, 0, buffer.Length)
                End If
            End If
        Catch ex As Exception
            AppendException(DebugMode.Normal, ex)
        End Try

        ExitMethod()
    End Sub

    Private Function GetLineOutputText(theLine As Line) As String
        Dim s As String = String.Empty
        If theLine.IsOn <> theLine.WasOn Or theLine.State <> theLine.PreviousState Then
            If theLine.IsOn Then
                s &= OnExpression.Replace("{0}", "{" & theLine.LineIndex & "}")
            Else
                s &= OffExpression.Replace("{0}", "{" & theLine.LineIndex & "}")
            End If
        End If
        Return s
    End Function

    ''' <summary>
    ''' Reports each line whose on flag or state differs from the saved previous values, the same
    ''' test WriteOutputs uses. The saved values catch up only in ChangeLineState or the reset
    ''' methods, so repeated calls return the same events until then.
    ''' </summary>
    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim events As New List(Of HardwareEvent)
        For Each theLine In Lines
            If theLine.IsOn <> theLine.WasOn Or theLine.State <> theLine.PreviousState Then
                events.Add(New HardwareEvent(Me, theLine, ServerInfo))
            End If
        Next
        Return events
    End Function

#Region "Connect Methods"

    'This method is used as the starting point of a thread.
    Private Sub ReadConnectClientThread()
        ' One byte longer than MAX_BUFFER_LENGTH because VB array bounds are inclusive. It is
        ' cleared before every read and the whole array is decoded, so the unused zero bytes
        ' become null characters that the Replace below removes.
        Dim readBuffer(MAX_BUFFER_LENGTH) As Byte
        Dim data As String = ""
        Dim newData As String = ""

        ' Polls every 50 ms while running but reads only in the Connected state. Receive blocks
        ' until data arrives, and reconnection is left to the timer thread. Exceptions from a
        ' dropped or disposed socket are ignored: the loop sleeps and tries again, and the timer's
        ' live check marks the state Disconnected.
        Do While _IsRunning
            If _tcpClientState = TcpClientConnectStateEnum.Connected Then
                Try
                    Array.Clear(readBuffer, 0, readBuffer.Length)
                    Dim messageLength As Integer = mTcpConnectClient.Receive(readBuffer, readBuffer.Length, SocketFlags.None)

                    If messageLength > 0 Then
                        newData = Text.Encoding.Default.GetString(readBuffer).Replace(vbNullChar, "")
                        data &= newData
                        ' Applies the same 4096-character cap and CRLF handling as the
                        ' accepted-client reader, so a server that frames lines with CRLF works
                        ' with a CR or LF terminator.
                        If data.Length >= MAX_BUFFER_LENGTH Then
                            data = newData
                        End If
                        If Terminator > "" Then

                            If _decodedTerminator = vbCr Or _decodedTerminator = vbLf Then
                                If data.Length > (vbCrLf.Length) AndAlso data.EndsWith(vbCrLf) Then
                                    data = data.Substring(0, data.Length - vbCrLf.Length) & _decodedTerminator
                                End If
                            End If

                            If Not data.EndsWith(_decodedTerminator) Then
                                Continue Do
                            End If
                        End If
                        ' The sender is the connect client socket, so a query is answered on it
                        ' and Write does not echo that server's own changes back to it.
                        ProcessIncoming(New ClientRequestInfo(data, mTcpConnectClient))
                        data = ""
                    End If
                Catch ex As Exception
                    'Do nothing an wait for the next read cycle
                End Try
            End If
            Threading.Thread.Sleep(50)
        Loop
    End Sub

#End Region

    ''' <summary>
    ''' Incoming text changes line state directly in ProcessIncoming, so there is nothing to poll
    ''' here.
    ''' </summary>
    Public Overrides Sub ReadInputs()
        'Don't do anything.  We are already getting the changes to the input lines.
    End Sub


    ''' <summary>
    ''' Runs one output cycle under the shared Mutex. It first recomputes every valid line: Flash
    ''' follows FlashingNowOn, and an expired Pulse becomes Clear. It then collects text for lines
    ''' whose on flag or state differs from the saved values. Single mode uses the expression text;
    ''' Advanced mode uses the decoded OnCommand or OffCommand when the line's time window allows.
    ''' Write runs only if something was collected, and every Tag is then cleared so the echo filter
    ''' covers one cycle.
    ''' </summary>
    Public Overrides Sub WriteOutputs()
        Mutex.WaitOne()

        Dim isOn As Boolean

        ' Lazy avoids creating the list in cycles with no changes; IsValueCreated below then tells
        ' whether anything needs sending.
        Dim updateStates As New Lazy(Of List(Of LineUpdateState))()

        Dim state As HardwareLineStateEnum
        For Each theLine In Lines.Where(Function(l) l.State <> HardwareLineStateEnum.Invalid)
            state = HardwareLineStateEnum.Invalid
            Dim changed As Boolean = False
            isOn = False
            Select Case theLine.State
                Case HardwareLineStateEnum.Clear
                    isOn = False
                    state = HardwareLineStateEnum.Clear

                Case HardwareLineStateEnum.Flash
                    isOn = FlashingNowOn
                    state = HardwareLineStateEnum.Flash

                Case HardwareLineStateEnum.Pulse
                    ' A PulseEnd at or before now ends the pulse. Its duration and end are reset
                    ' so a later pulse starts fresh.
                    If theLine.PulseEnd.Ticks - DateTime.Now.Ticks <= 0 Then
                        theLine.PulseDuration = TimeSpan.Zero
                        theLine.PulseEnd = DateTime.MinValue
                        state = HardwareLineStateEnum.Clear
                        isOn = False
                    Else
                        isOn = True
                        state = HardwareLineStateEnum.Pulse
                    End If

                Case HardwareLineStateEnum.[Set]
                    isOn = True
                    state = HardwareLineStateEnum.Set
            End Select

            ' ChangeLineState touches WasOn and PreviousState only when this call changes
            ' something. A change made earlier by ProcessIncoming is therefore still visible in
            ' the test below.
            ChangeLineState(theLine, isOn, state)

            If theLine.IsOn <> theLine.WasOn OrElse theLine.State <> theLine.PreviousState Then changed = True

            If changed Then
                'Important: Send the display command, and not the actual command.
                If StringMatchMode = StringMatchEnum.Single Then
                    updateStates.Value.Add(New LineUpdateState(theLine, GetLineOutputText(theLine)))
                ElseIf StringMatchMode = StringMatchEnum.Advanced Then
                    'Advanced, so get the current output line state and set that item.
                    Dim lineCommand = LineCommands.Where(Function(l) l.LineNumber = theLine.LineIndex).FirstOrDefault
                    If lineCommand IsNot Nothing Then
                        With lineCommand
                            If AdvancedCommandIsAllowedTime(lineCommand, Now.TimeOfDay) Then
                                Select Case theLine.State
                                    Case HardwareLineStateEnum.Clear
                                        If Not String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                                            updateStates.Value.Add(New LineUpdateState(theLine, WebUtility.UrlDecode(lineCommand.OffCommand)))
                                        End If

                                    ' Set and Pulse both send the on command. A Clear reached by
                                    ' an expiring pulse sends the off command if one exists.
                                    Case HardwareLineStateEnum.Set, HardwareLineStateEnum.Pulse
                                        If Not String.IsNullOrWhiteSpace(lineCommand.OnCommand) Then
                                            updateStates.Value.Add(New LineUpdateState(theLine, WebUtility.UrlDecode(lineCommand.OnCommand)))
                                        End If

                                    Case HardwareLineStateEnum.Flash
                                        If theLine.IsOn Then
                                            If Not String.IsNullOrWhiteSpace(lineCommand.OnCommand) Then
                                                updateStates.Value.Add(New LineUpdateState(theLine, WebUtility.UrlDecode(lineCommand.OnCommand)))
                                            End If
                                        Else
                                            If Not String.IsNullOrWhiteSpace(lineCommand.OffCommand) Then
                                                updateStates.Value.Add(New LineUpdateState(theLine, WebUtility.UrlDecode(lineCommand.OffCommand)))
                                            End If
                                        End If
                                End Select
                            End If
                        End With
                    End If
                End If
            End If
        Next
        Try
            If updateStates.IsValueCreated Then Write(updateStates.Value)
        Finally
            ' Cleared even when Write throws, so a sender tag never suppresses a later, unrelated
            ' change.
            For Each theLine In Lines
                theLine.Tag = Nothing
            Next

            Mutex.ReleaseMutex()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the current on flag and state as the previous ones. GetEvents, GetLineOutputText and
    ''' WriteOutputs then see no change until ChangeLineState alters the line again. Both reset
    ''' methods do the same over all lines, since each line is both input and output.
    ''' </summary>
    Protected Friend Overrides Sub ResetInputLineStates()
        Mutex.WaitOne()
        For Each theLine In Lines
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
        Mutex.ReleaseMutex()
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        Mutex.WaitOne()
        For Each theLine In Lines
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
        Mutex.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Applies a new on flag and state and returns True only if either differs. The old values are
    ''' then kept in WasOn and PreviousState, which drive change detection elsewhere. Setting the
    ''' same values again leaves the previous values untouched, so a pending change is not lost. A
    ''' Nothing line returns False.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        Dim bHasChanged As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                If nowIsOn <> .IsOn Or newState <> .State Then
                    .WasOn = .IsOn
                    .PreviousState = .State
                    .IsOn = nowIsOn
                    .State = newState
                    bHasChanged = True
                End If
            End With
        End If

        Return bHasChanged
    End Function

    ''' <summary>
    ''' Serialises all settings and line commands. Free text such as expressions, terminator,
    ''' commands and port settings goes in CDATA so markup characters survive, and null line
    ''' commands are written as empty strings. Each time window is written as its day plus start and
    ''' end times in TimeSpan text form, which SetAdditionalParametersXml parses back.
    ''' </summary>
    Public Overrides Function GetAdditionalParametersXml() As XElement
        Return <additionalParameters>
                   <tcpListenEnabled><%= TcpListenEnabled %></tcpListenEnabled>
                   <tcpListenPort><%= TcpListenPort %></tcpListenPort>
                   <udpListenEnabled><%= UdpListenEnabled %></udpListenEnabled>
                   <udpListenPort><%= UdpListenPort %></udpListenPort>

                   <tcpConnectEnabled><%= TcpConnectEnabled %></tcpConnectEnabled>
                   <tcpConnectAddress><%= TcpConnectAddress %></tcpConnectAddress>
                   <tcpConnectPort><%= TcpConnectPort %></tcpConnectPort>
                   <tcpConnectKeepConnected><%= TcpConnectKeepConnected %></tcpConnectKeepConnected>

                   <udpSendEnabled><%= UdpSendEnabled %></udpSendEnabled>
                   <udpSendAddress><%= UdpSendAddress %></udpSendAddress>
                   <udpSendPort><%= UdpSendPort %></udpSendPort>

                   <lineOnExpression><%= New XCData(OnExpression) %></lineOnExpression>
                   <lineOffExpression><%= New XCData(OffExpression) %></lineOffExpression>

                   <stringMatchMode><%= StringMatchMode.ToString %></stringMatchMode>


                   <terminator><%= New XCData(Terminator) %></terminator>
                   <sendCommandOnConnect><%= SendCommandOnConnect %></sendCommandOnConnect>
                   <onConnectCommand><%= New XCData(OnConnectCommand) %></onConnectCommand>
                   <useComPort><%= UseComPort %></useComPort>
                   <comPort><%= ComPort %></comPort>
                   <comPortSettings><%= New XCData(ComPortSettings) %></comPortSettings>
                       <lineCommands>
                           <%= From line As VNDLineCommand In LineCommands
                               Where line IsNot Nothing
                               Select <lineCommand>
                                          <lineNumber><%= line.LineNumber %></lineNumber>
                                          <onCommand><%= New XCData(If(line.OnCommand, "")) %></onCommand>
                                          <offCommand><%= New XCData(If(line.OffCommand, "")) %></offCommand>
                                          <timeType><%= line.TimeType %></timeType>
                                          <times>
                                              <%= From t In line.Times
                                                  Select <time>
                                                             <day><%= t.DayOfWeek %></day>
                                                             <startTime><%= t.StartTime.ToString %></startTime>
                                                             <endTime><%= t.EndTime.ToString %></endTime>
                                                         </time> %>
                                          </times>
                                      </lineCommand> %>
                       </lineCommands>
               </additionalParameters>
    End Function

    ''' <summary>
    ''' Reads each setting in its own Try. A missing element (ElementAtOrDefault gives Nothing, and
    ''' .Value then throws), or a value Convert.ToBoolean rejects, keeps the current value. Ports go
    ''' through ToRange with the IPEndPoint port limits, and a missing terminator falls back to the
    ''' default encoded form. Line commands are merged by line number: existing entries are
    ''' overwritten, new numbers appended, and entries without a positive number skipped. Returns
    ''' False only for a Nothing node.
    ''' </summary>
    Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
        If node Is Nothing Then Return False
        Dim root As XElement = node
        If root Is Nothing Then Return False

        EnterMethod()


        Try
            TcpListenEnabled = Convert.ToBoolean(root.Descendants(XName.Get("tcpListenEnabled", "")).ElementAtOrDefault(0).Value)
        Catch ex As Exception
        End Try

        Try
            TcpListenPort = ToRange(Val(root.Descendants(XName.Get("tcpListenPort", "")).ElementAtOrDefault(0).Value), IPEndPoint.MinPort, IPEndPoint.MaxPort)
        Catch ex As Exception
        End Try

        Try
            UdpListenEnabled = Convert.ToBoolean(root.Descendants(XName.Get("udpListenEnabled", "")).ElementAtOrDefault(0).Value)
        Catch ex As Exception
        End Try

        Try
            UdpListenPort = ToRange(Val(root.Descendants(XName.Get("udpListenPort", "")).ElementAtOrDefault(0).Value), IPEndPoint.MinPort, IPEndPoint.MaxPort)
        Catch ex As Exception
        End Try

        Try
            TcpConnectEnabled = Convert.ToBoolean(root.Descendants(XName.Get("tcpConnectEnabled", "")).ElementAtOrDefault(0).Value)
        Catch ex As Exception
        End Try

        Try
            TcpConnectAddress = If(root.Descendants(XName.Get("tcpConnectAddress", "")).ElementAtOrDefault(0).Value, "")
        Catch ex As Exception
        End Try

        Try
            TcpConnectPort = ToRange(Val(If(root.Descendants(XName.Get("tcpConnectPort", "")).ElementAtOrDefault(0).Value, "")), IPEndPoint.MinPort, IPEndPoint.MaxPort)
        Catch ex As Exception
        End Try

        Try
            TcpConnectKeepConnected = Convert.ToBoolean(If(root.Descendants(XName.Get("tcpConnectKeepConnected", "")).ElementAtOrDefault(0).Value, ""))
        Catch ex As Exception
        End Try

        Try
            UdpSendEnabled = Convert.ToBoolean(If(root.Descendants(XName.Get("udpSendEnabled", "")).ElementAtOrDefault(0).Value, ""))
        Catch ex As Exception
        End Try

        Try
            UdpSendAddress = If(root.Descendants(XName.Get("udpSendAddress", "")).ElementAtOrDefault(0).Value, "")
        Catch ex As Exception
        End Try

        Try
            UdpSendPort = ToRange(Val(If(root.Descendants(XName.Get("udpSendPort", "")).ElementAtOrDefault(0).Value, "")), IPEndPoint.MinPort, IPEndPoint.MaxPort)
        Catch ex As Exception
        End Try

        Try
            OnExpression = If(root.Descendants(XName.Get("lineOnExpression", "")).ElementAtOrDefault(0).Value, "")
        Catch ex As Exception
        End Try

        Try
            OffExpression = If(root.Descendants(XName.Get("lineOffExpression", "")).ElementAtOrDefault(0).Value, "")
        Catch ex As Exception
        End Try
        StringMatchMode = XmlFn.ReadSettingFromXml(Of StringMatchEnum)(root, "stringMatchMode", StringMatchEnum.Single)

        Try
            Terminator = root.Descendants(XName.Get("terminator", "")).ElementAtOrDefault(0).Value
        Catch ex As Exception
            Terminator = "%0D"
        End Try

        SendCommandOnConnect = XmlFn.ReadSettingFromXml(Of Boolean)(root, "sendCommandOnConnect", False)
        OnConnectCommand = XmlFn.ReadSettingFromXml(root, "onConnectCommand", "")
        UseComPort = XmlFn.ReadSettingFromXml(Of Boolean)(root, "useComPort", False)
        ComPort = XmlFn.ReadSettingFromXml(root, "comPort", "")
        ComPortSettings = XmlFn.ReadSettingFromXml(root, "comPortSettings", "")

        Try
            Dim lineCmds = root.Descendants("lineCommands").Descendants("lineCommand")
            For Each dLineCommand In lineCmds
                Dim newCommand = New VNDLineCommand
                newCommand.LineNumber = Val(dLineCommand.Descendants("lineNumber").Value)
                If newCommand.LineNumber > 0 Then
                    newCommand.OnCommand = dLineCommand.<onCommand>.Value
                    newCommand.OffCommand = dLineCommand.<offCommand>.Value
                    Dim vndTimeType As VNDLineCommand.LineTimeEnum
                    ' If the time type text does not parse, the entry keeps the TimeType a new
                    ' VNDLineCommand starts with.
                    If [Enum].TryParse(dLineCommand.<timeType>(0).Value, vndTimeType) Then newCommand.TimeType = vndTimeType

                    Dim times = dLineCommand.<times>.<time>
                    For Each dLineTime In times
                        Dim day As Integer = Val(dLineTime.<day>.Value)
                        Dim dStartTime As TimeSpan
                        Dim dEndTime As TimeSpan
                        ' A window is kept only if both times parse. The day text goes through
                        ' Val, so unreadable text gives day 0.
                        If TimeSpan.TryParse(dLineTime.<startTime>.Value, dStartTime) AndAlso TimeSpan.TryParse(dLineTime.<endTime>.Value, dEndTime) Then newCommand.Times.Add(New VNDLineTime With {.DayOfWeek = day, .StartTime = dStartTime, .EndTime = dEndTime})
                    Next

                    Dim existingCommand = LineCommands.FirstOrDefault(Function(cmd) cmd.LineNumber = newCommand.LineNumber)
                    If existingCommand Is Nothing Then
                        existingCommand = New VNDLineCommand()
                        existingCommand.LineNumber = newCommand.LineNumber
                        LineCommands.Add(existingCommand)
                    End If
                    existingCommand.OnCommand = newCommand.OnCommand
                    existingCommand.OffCommand = newCommand.OffCommand
                    existingCommand.TimeType = newCommand.TimeType
                    ' The parsed list replaces the existing one, so windows are not merged across
                    ' loads.
                    existingCommand.Times = newCommand.Times
                End If
            Next 'dLineCommand
        Catch ex As Exception
        End Try

        ExitMethod()
        Return True
    End Function

    Public Overrides ReadOnly Property Type As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.VirtualNetwork
        End Get
    End Property

    ''' <summary>
    ''' Clears pulse lines whose PulseEnd has passed; WriteOutputs also performs this expiry on each
    ''' cycle.
    ''' </summary>
    Public Overrides Sub TurnOffPulses()
        For Each theLine In Lines
            If theLine.State = HardwareLineStateEnum.Pulse Then
                If theLine.PulseEnd < Now Then
                    ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on the SerialPort's event thread. It strips the &amp;H15 character and nulls, then
    ''' accumulates into _comPortBuffer with the same 4096-character cap and CRLF handling as the
    ''' TCP readers. Once the buffer ends with the terminator, it goes to ProcessIncoming with the
    ''' port as sender, so queries are answered and changes are not echoed back on the same port.
    ''' With an empty Terminator, each event's text is processed at once.
    ''' </summary>
    Private Sub _serialPort_DataReceived(sender As Object, e As SerialDataReceivedEventArgs) Handles _serialPort.DataReceived
        Dim data = _serialPort.ReadExisting
        data = Replace(data, Chr(&H15), "").Replace(vbNullChar, "")

        _comPortBuffer &= data
        If _comPortBuffer.Length >= MAX_BUFFER_LENGTH Then
            _comPortBuffer = data
        End If

        If Terminator > "" Then

            If _decodedTerminator = vbCr Or _decodedTerminator = vbLf Then
                If _comPortBuffer.Length > (vbCrLf.Length) AndAlso _comPortBuffer.EndsWith(vbCrLf) Then
                    _comPortBuffer = _comPortBuffer.Substring(0, _comPortBuffer.Length - vbCrLf.Length) & _decodedTerminator
                End If
            End If
            If Not _comPortBuffer.EndsWith(_decodedTerminator) Then
                Exit Sub
            End If
        End If

        Dim param As ClientRequestInfo = New ClientRequestInfo(_comPortBuffer, _serialPort)
        ' Cleared before processing, so text from the next event starts a fresh message.
        _comPortBuffer = ""

        ProcessIncoming(param)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Close runs only on the first disposal with disposing True. Later calls, and calls with
        ' disposing False, only mark the object disposed.
        If Not Me.disposedValue Then
            If disposing Then
                Close()

            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
