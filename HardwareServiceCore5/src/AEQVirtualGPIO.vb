Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading
Imports System.Drawing
Imports GaldeLio.Common5
Imports System.Runtime.Serialization

''' <summary>
''' Is a <see cref="DeviceBase2"/> that receives relay information from external sources.
''' </summary>
<DataContract()>
Public Class ReceiveAEQVirtualGPO
   Inherits DeviceBase2

#Region "Private fields"

   ''' <summary>
   ''' UDP client that is used to receive turn on/off relay information.
   ''' </summary>
   Private _UdpClient As UdpClient

   ''' <summary>
   ''' True if the device is running
   ''' </summary>
   Private _IsRunning As Boolean

   ''' <summary>
   ''' Sometimes object is disposed before thread stop running.
   ''' </summary>
   Private _ThreadEvent As System.Threading.ManualResetEvent

#End Region

#Region "Constructor"

   ''' <summary>
   ''' Initializes a new instance of the <see cref="ReceiveAEQVirtualGPO"/> class.
   ''' </summary>
   Public Sub New()
      ___BRDebug.EnterMethod()

      Description = "Receive From AEQ Virtual GPO"

      ' Put 255 input lines in the device
      InputLineCount = 255
      ExtraInputLineCount = 0
      OutputLineCount = 0
      ExtraOutputLineCount = 0

      ' Line indexes 1 to 255 cover every relay number a single byte can carry, except 0.
      For i = 1 To InputLineCount
         Dim line As Line
         line = New Line()
         line.LineType = HardwareLineTypeEnum.Input
         line.ActiveLow = False
         line.Available = True
         With line
            line.Color = Color.FromArgb(97, 132, 62).ToArgb()
            .Description = "Input Line " & i
            .LineIndex = i
            Lines.Add(line)
         End With
      Next

      ___BRDebug.ExitMethod()
   End Sub

#End Region

#Region "Properties"

   ''' <summary>
   ''' This is the type of the device driver.
   ''' </summary>
   Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
      Get
         Return HardwareDeviceTypeEnum.AeqReceiveGpo
      End Get
   End Property

#End Region

#Region "Methods"

   Public Overrides Sub Close()
      ___BRDebug.EnterMethod()

      ' This is cleared before the socket is closed, so the receive loop ends without sleeping
      ' once Receive fails.
      _IsRunning = False

      If _UdpClient IsNot Nothing Then
         ' Closing the socket makes the blocking Receive in ReceiveThread throw, which is what
         ' lets that thread leave its loop.
         _UdpClient.Close()
         ' This waits up to AeqWaitMs milliseconds for ReceiveThread to finish, so
         ' Close cannot hang on a thread that never signals.
         _ThreadEvent?.WaitOne(AeqWaitMs)

         Try
            _UdpClient.Dispose()
         Catch ex As Exception
            ___BRDebug.Append(String.Format("Error disposing UDP client: {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
         Finally
            _UdpClient = Nothing
         End Try

      End If

      ' A receive thread that has not ended yet still sets the event, so it is left to that thread.
      If _ThreadEvent IsNot Nothing AndAlso _ThreadEvent.WaitOne(0) Then
         Try
            _ThreadEvent.Dispose()
         Catch ex As Exception
            ___BRDebug.Append(String.Format("Error disposing thread event: {0}", ex.Message), DebugMode.Normal, DebugIndent.None)
         Finally
            _ThreadEvent = Nothing
         End Try

      End If

      ___BRDebug.ExitMethod()
   End Sub

   ''' <summary>
   ''' <para>This method is used to keep the inputs current.</para>
   ''' <para>What this method should do is set line.IsOn when ActiveLow is False
   ''' and !line.IsOn when ActiveLow = True</para>
   ''' <example>line.IsOn = ((ActiveLow = False AndAlso digital input is ON) OrElse
   ''' (ActiveLow = True AndAlso digital input is OFF))</example>
   ''' </summary>
   Public Overrides Sub ReadInputs()
   End Sub

   ''' <summary>
   ''' Method used to receive from AEQ virtual GPO in separate thread.
   ''' </summary>
   Private Sub ReceiveThread()
      ___BRDebug.EnterMethod()

      Dim client As IPEndPoint = Nothing

      Try
         Do
            Try
               ' Receive blocks until a datagram arrives and overwrites client with the
               ' sender's endpoint.
               Dim buffer() As Byte = _UdpClient.Receive(client)
               ParseInput(buffer)
            Catch ex As Exception
               ' Wait for a small period of time:
               If _IsRunning Then Thread.Sleep(100)
            End Try
         Loop While (_IsRunning)
      Catch ex As Exception
         ___BRDebug.AppendException2(ex)
      Finally
         ' The event is set in Finally so that Close stops waiting however the thread ends.
         _ThreadEvent.Set()
      End Try

      ___BRDebug.ExitMethod()
   End Sub

   ''' <summary>
   ''' Parse input received via UdpClient receive thread.
   ''' </summary>
   ''' <param name="buffer">Data received.</param>
   Private Sub ParseInput(buffer() As Byte)
      If buffer IsNot Nothing Then
         If buffer.Count = 10 Then
            If (Encoding.ASCII.GetString(buffer).StartsWith("AEQ_RUN:")) Then
               Dim digitalRelay As Byte = buffer(8)
               ' Any nonzero state byte means on, and only 0 means off.
               Dim state As Boolean = Convert.ToBoolean(buffer(9))

               ' Lines are indexed 1 to 255, so relay 0 finds no line and is ignored.
               Dim currLine As Line = Lines.Where(Function(l) l.LineIndex = digitalRelay).FirstOrDefault()
               If currLine IsNot Nothing Then
                  ' An unchanged line leaves WasOn and PreviousState as they were, so a
                  ' repeated message raises no new event. The server's poll pass holds this lock from
                  ' GetEvents to the reset, so a change is not reset before it is reported.
                  SyncLock Me
                     ChangeLineState(currLine, state, If(state, HardwareLineStateEnum.On, HardwareLineStateEnum.Clear))
                  End SyncLock
               End If
            End If
         End If
      End If
   End Sub

   ''' <summary>
   ''' Not used: this device has no output lines.
   ''' </summary>
   Public Overrides Sub WriteOutputs()
   End Sub

   ''' <summary>
   ''' This routine will initialize the device
   ''' </summary>
   ''' <returns>True if the device is opened</returns>
   Public Overrides Function Open() As Boolean
      ___BRDebug.EnterMethod()

      Dim opened As Boolean = False

      Try
         _UdpClient = New UdpClient(AddressFamily.InterNetwork)
         ' ExclusiveAddressUse can only be set before the socket is bound.
         _UdpClient.ExclusiveAddressUse = False
         ' ReuseAddress lets this socket bind port 2001 even when another socket in the process
         ' has it too. The send driver binds the same port.
         _UdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
         ' Address 0 is IPAddress.Any, so datagrams to port 2001 on every local interface are
         ' received.
         Dim localEntryPoint As IPEndPoint = New IPEndPoint(0, 2001)
         _UdpClient.Client.Bind(localEntryPoint)

         ' The event has to exist before the thread starts, because the thread sets it on exit.
         _ThreadEvent = New ManualResetEvent(False)
         ThreadPool.QueueUserWorkItem(AddressOf ReceiveThread)

         _IsRunning = True

         'Enter a log entry
         HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Description), HardwareServerLogEntry.StatusEnum.OK)

         opened = True
      Catch ex As Exception
         HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device failed to open: {1}", Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
         ___BRDebug.AppendException2(ex)
      End Try

      ___BRDebug.ExitMethod()

      Return opened
   End Function

   ''' <summary>
   ''' This method will assign additional parameters to the custom XElement. If there are no additional
   ''' parameters, then return nothing.
   ''' </summary>
   ''' <returns>Customized XElement or nothing</returns>
   Public Overrides Function GetAdditionalParametersXml() As XElement
      ' No additional parameters for this driver.
      Return Nothing
   End Function

   ''' <summary>
   ''' This method will set any additional parameters from the
   ''' custom XElement and return True if success.
   ''' </summary>
   ''' <param name="node">XElement containing additional parameters</param>
   ''' <returns>True if success</returns>
   Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
      Return True
   End Function

   ''' <summary>
   ''' Compares the current line status to the last one each time its called.
   ''' When they don't match it adds a Hardware Event to returning list.
   ''' </summary>
   ''' <returns>List of events</returns>
   Public Overrides Function GetEvents() As List(Of HardwareEvent)
      Dim result As New List(Of HardwareEvent)

      For Each line In (From l In Lines Select l)

         ' This reports every line whose current values differ from the previous ones that
         ' ChangeLineState saved. The event is raised again until ResetInputLineStates runs.
         If line.IsOn <> line.WasOn Or line.State <> line.PreviousState Then
            result.Add(New HardwareEvent(Me, line, ServerInfo))
         End If

      Next

      Return result

   End Function

   ''' <summary>
   ''' <para>This routine will change the status of an output Line.</para>
   ''' <para>This method must SetTimer if the line state is
   ''' HardwareLineStateEnum.Pulse.</para>
   ''' </summary>
   ''' <param name="theLine">Line that contains the details of the operation</param>
   ''' <param name="nowIsOn">True if the line is on</param>
   ''' <param name="newState">On = line will go to inactive on next change of state
   ''' Off = line will go to active on next change of state (no return pulse)
   ''' Pulse = line will go to active on next change of state and return to inactive
   ''' after a brief period Clear = Return line to inactive
   ''' after a brief period</param>
   ''' <returns>True if a state change occured on a valid line</returns>
   Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
      Dim changed As Boolean = False

      If theLine IsNot Nothing Then

         With theLine
            ' Values are only overwritten on a real change, so WasOn and PreviousState keep the
            ' last transition until the next reset.
            If nowIsOn <> .IsOn Or newState <> .State Then
               .WasOn = .IsOn
               .PreviousState = .State
               .IsOn = nowIsOn
               .State = newState
               changed = True
            End If
         End With

      End If

      Return changed
   End Function

   ''' <summary>
   ''' <para>This method's purpose is to reset the state of each input line in
   ''' preparation for a new read of the input state.</para>
   ''' <para>Examples:</para>
   ''' <para>1) If the polled input uses ActiveLow logic: line.IsOn =
   ''' False</para>
   ''' <para>2) If the polled input is an audio switch with
   ''' momentary closure: line.IsOn = line.IsOn</para>
   ''' <para>3) If the polled input is
   ''' a sensor with an output TRUE when input present: line.IsOn = line.IsOn</para>
   ''' </summary>
   Protected Friend Overrides Sub ResetInputLineStates()
      ' Copying the current values into the previous ones clears the pending change that
      ' GetEvents would otherwise report again.
      For Each line In Lines

         'Set the current is on to was on
         line.WasOn = line.IsOn

         'set the current state to previous state
         line.PreviousState = line.State

      Next
   End Sub

   ''' <summary>
   ''' This method turns off all <see cref="HardwareLineTypeEnum.Output"/>
   ''' <see cref="Line"/>s that have a state of <see cref="HardwareLineStateEnum.Pulse"/>
   ''' that are past their <see cref="Line.PulseEnd"/> time.
   ''' </summary>
   Public Overrides Sub TurnOffPulses()

      For Each line In Lines

         ' The expired pulse goes to off with state Clear, and ChangeLineState records it as a
         ' change for the next event pass.
         If line.State = HardwareLineStateEnum.Pulse AndAlso line.PulseEnd < Now Then
            'pulse is finished - turn off line
            ChangeLineState(line, False, HardwareLineStateEnum.Clear)
         End If

      Next

   End Sub

#End Region

End Class

''' <summary>
''' Is a <see cref="DeviceBase2"/> that sends GPIO commands to external sources.
''' </summary>
<DataContract()>
Public Class SendAEQVirtualGPI
   Inherits DeviceBase2

#Region "Private fields"

   ''' <summary>
   ''' IP Address of a device to which commands are send
   ''' </summary>
   Private _IPAddress As String

   ''' <summary>
   ''' UDP client that is used to send them turn on/off relay information.
   ''' </summary>
   Private _udpClient As UdpClient

   ''' <summary>
   ''' True if the device is running
   ''' </summary>
   Private _IsRunning As Boolean

   ''' <summary>
   ''' Indicates that udp client is connected to a server.
   ''' </summary>
   Private _isConnected As Boolean

   ''' <summary>
   ''' Lines whose command a failed send lost; they are sent again on the next write.
   ''' </summary>
   Private _unsentLines As New HashSet(Of Line)

#End Region

#Region "Properties"

   ''' <summary>
   ''' IP Address of a device to which commands are send
   ''' </summary>
   <DataMember()>
   Public Property IPAddress As String
      Get
         Return _IPAddress
      End Get
      Set(value As String)
         _IPAddress = value
      End Set
   End Property

#End Region

#Region "Constructor"

   ''' <summary>
   ''' Initializes a new instance of the <see cref="SendAEQVirtualGPI"/> class.
   ''' </summary>
   Public Sub New()

      IPAddress = ""

      ___BRDebug.EnterMethod()

      Description = "Send To AEQ Virtual GPI"

      ' Put 255 output lines in the device
      InputLineCount = 0
      ExtraInputLineCount = 0
      OutputLineCount = 255
      ExtraOutputLineCount = 0

      ' Line indexes 1 to 255 match the one-byte line number in each command.
      For i = 1 To OutputLineCount
         Dim line As Line
         line = New Line()
         line.LineType = HardwareLineTypeEnum.Output
         line.ActiveLow = False
         line.Available = True
         With line
            line.Color = Color.FromArgb(28, 133, 255).ToArgb()
            .Description = "Output Line " & i
            .LineIndex = i
            Lines.Add(line)
         End With
      Next

      ___BRDebug.ExitMethod()
   End Sub

#End Region

#Region "Methods"

   ''' <summary>
   ''' This is the type of the device driver.
   ''' </summary>
   Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
      Get
         Return HardwareDeviceTypeEnum.AeqSendGpi
      End Get
   End Property

   ''' <summary>
   ''' This routine will close the GPIO device and release all resources.
   ''' </summary>
   Public Overrides Sub Close()
      ___BRDebug.EnterMethod()

      _IsRunning = False

      If _udpClient IsNot Nothing Then
         Try
            _udpClient.Dispose()
         Catch ex As Exception
            ___BRDebug.AppendException2(ex)
         Finally
            _udpClient = Nothing
         End Try
      End If

      _isConnected = False

      ___BRDebug.ExitMethod()
   End Sub

   ''' <summary>
   ''' <para>This method is used to keep the inputs current.</para>
   ''' <para>What this method should do is set line.IsOn when ActiveLow is False
   ''' and !line.IsOn when ActiveLow = True</para>
   ''' <example>line.IsOn = ((ActiveLow = False AndAlso digital input is ON) OrElse
   ''' (ActiveLow = True AndAlso digital input is OFF))</example>
   ''' </summary>
   Public Overrides Sub ReadInputs()
   End Sub

   ''' <summary>
   ''' <para>This routine is used to send message to AEQ Virtual GPI to change the status of
   ''' relays.</para>
   ''' </summary>
   Public Overrides Sub WriteOutputs()
      Dim allCommands As New List(Of Byte)

      ' Lines are read by position, so this depends on the constructor adding them in LineIndex
      ' order.
      For i = 0 To OutputLineCount - 1
         Dim line As Line = Lines.Item(i)

         ' A line counts as changed until ResetOutputLineStates copies the current values into
         ' WasOn and PreviousState. That reset has to come after this write, so a change whose
         ' send fails is kept in _unsentLines.
         If line.State <> line.PreviousState OrElse line.IsOn <> line.WasOn OrElse _unsentLines.Contains(line) Then
            allCommands.AddRange(GetOutputCommand(line.LineIndex, line.IsOn))
            _unsentLines.Add(line)
         End If
      Next

      If allCommands.Count <> 0 Then
         Try
            ' Send without an endpoint uses the default remote set by ConnectThread. If no
            ' connect has happened yet, it throws and lands in the catch below.
            _udpClient.Send(allCommands.ToArray(), allCommands.Count)
            _unsentLines.Clear()
         Catch ex As Exception
            ' On error set _isConnected to false to reconnect on next iteration.
            _isConnected = False
         End Try
      End If

   End Sub

   ''' <summary>
   ''' Get bytes that must be sent as a command to AEQ Virtual GPI
   ''' </summary>
   ''' <param name="lineNumber">GPI line number to be accessed</param>
   ''' <param name="isOn">True if the line must be turned on.</param>
   ''' <returns>Array of bytes which must be send to UDP port 2001 to turn GPI the specified line.</returns>
   Private Function GetOutputCommand(lineNumber As Integer, isOn As Boolean) As List(Of Byte)
         ' This builds 10 bytes: "AEQ_RUN:" (8 bytes), then the line number, then the on/off
         ' byte.
         Dim command As List(Of Byte) = Encoding.ASCII.GetBytes("AEQ_RUN:").ToList()
         ' LineIndex runs from 1 to 255, so it fits in one byte. A value above 255 would throw
         ' an OverflowException here.
         command.Add(CType(lineNumber, Byte))
         ' VB converts True to -1, so Abs gives 1 for on and 0 for off. This matches the state
         ' byte that ParseInput reads.
         command.Add(CByte(Math.Abs(CType(isOn, Int32))))

         Return command
   End Function

   ''' <summary>
   ''' This routine will initialize the device
   ''' </summary>
   ''' <returns>True if the device is opened</returns>
   Public Overrides Function Open() As Boolean

      ___BRDebug.EnterMethod()

      Dim opened As Boolean = False

      Try

         _udpClient = New UdpClient()
         _udpClient.ExclusiveAddressUse = False
         _udpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
         Try
            Dim localEntryPoint As IPEndPoint = New IPEndPoint(0, 2001)
            ' If binding the local port fails, this is only logged and Open carries on, so the
            ' device can still send.
            _udpClient.Client.Bind(localEntryPoint)
         Catch ex As Exception
            ___BRDebug.AppendException2(ex)
         End Try

         _IsRunning = True

         ThreadPool.QueueUserWorkItem(AddressOf ConnectThread)

         'Enter a log entry
         HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device opened", Description), HardwareServerLogEntry.StatusEnum.OK)

         opened = True
      Catch ex As Exception
         HardwareServer.Instance.AddServerLogEntry(Nothing, String.Format("{0}: Device failed to open: {1}", Description, ex.Message), HardwareServerLogEntry.StatusEnum.Error)
         ___BRDebug.AppendException2(ex)
      End Try

      ___BRDebug.ExitMethod()

      Return opened
   End Function

   ''' <summary>
   ''' Thread for connecting to AEQ Virtual GPI via UDP.
   ''' </summary>
   Private Sub ConnectThread()
      ___BRDebug.EnterMethod()

      Do

         Try
            If Not _isConnected Then
               ' A UDP Connect only sets the default remote endpoint and does no handshake.
               ' Once the address resolves, _isConnected stays True until a send fails.
               _udpClient.Connect(IPAddress, 2001)
               _isConnected = True
            End If
         Catch ex As Exception
            _isConnected = False
         Finally
            ' Wait for a small period of time:
            If _IsRunning Then Thread.Sleep(AeqWaitMs)
         End Try

      Loop While (_IsRunning)

      ___BRDebug.ExitMethod()
   End Sub

   ''' <summary>
   ''' This method will assign additional parameters to the custom XElement. If there are no additional
   ''' parameters, then return nothing.
   ''' </summary>
   ''' <returns>Customized XElement or nothing</returns>
   Public Overrides Function GetAdditionalParametersXml() As XElement
      Dim rootNode As New XElement("additionalParameters")
      ' The element name must match the one SetAdditionalParametersXml reads.
      rootNode.Add(
         New XElement("aeqIpAddress", IPAddress)
         )

      Return rootNode
   End Function

   ''' <summary>
   ''' This method will set any additional parameters from the
   ''' custom XElement and return True if success.
   ''' </summary>
   ''' <param name="node">XElement containing additional parameters</param>
   ''' <returns>True if success</returns>
   Public Overrides Function SetAdditionalParametersXml(node As XElement) As Boolean
      ' A missing node returns False and leaves IPAddress unchanged.
      If node IsNot Nothing Then
         With node
            If node Is Nothing Then
               Return False
            End If

            ___BRDebug.EnterMethod()
            ' get IPAddress parameter
            Try
               ' If the element is missing, the exception is swallowed, IPAddress keeps its
               ' previous value and the method still returns True.
               IPAddress = .Descendants("aeqIpAddress").ElementAtOrDefault(0).Value
            Catch ex As Exception
               ' Do nothing.
            End Try

            Return True
         End With
      End If

      Return False
   End Function

   ''' <summary>
     ''' Compares the current line status to the last one each time its called.
     ''' When they don't match it adds a Hardware Event to returning list.
     ''' </summary>
     ''' <returns>List of events</returns>
     Public Overrides Function GetEvents() As List(Of HardwareEvent)
         Dim result As New List(Of HardwareEvent)

         For Each line In (From l In Lines Select l)

             If line.IsOn <> line.WasOn Or line.State <> line.PreviousState Then
                 result.Add(New HardwareEvent(Me, line, ServerInfo))
             End If

         Next

         Return result

     End Function

   ''' <summary>
   ''' <para>This method's purpose is to reset the state of each output line in
   ''' preparation for a new write to the output state.</para>
   ''' <para>Examples:</para>
   ''' <para>1) For Active low outputs, or outputs which when initialized to true cause
   ''' other problems: line.IsOn = True</para>
   ''' </summary>
   Protected Friend Overrides Sub ResetOutputLineStates()
      ' This must run after WriteOutputs has sent the changes, or they are lost.
      For Each line In Lines

         'Set the current is on to was on
         line.WasOn = line.IsOn

         'set the current state to previous state
         line.PreviousState = line.State

      Next
   End Sub

   ''' <summary>
   ''' <para>This routine will change the status of an output Line.</para>
   ''' <para>This method must SetTimer if the line state is
   ''' HardwareLineStateEnum.Pulse.</para>
   ''' </summary>
   ''' <param name="theLine">Line that contains the details of the operation</param>
   ''' <param name="nowIsOn">True if the line is on</param>
   ''' <param name="newState">On = line will go to inactive on next change of state
   ''' Off = line will go to active on next change of state (no return pulse)
   ''' Pulse = line will go to active on next change of state and return to inactive
   ''' after a brief period Clear = Return line to inactive
   ''' after a brief period</param>
   ''' <returns>True if a state change occured on a valid line</returns>
   Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
      Dim changed As Boolean = False

      If theLine IsNot Nothing Then

         With theLine
            ' Values are only overwritten on a real change. An unchanged line is not included
            ' in the next WriteOutputs.
            If nowIsOn <> .IsOn Or newState <> .State Then
               .WasOn = .IsOn
               .PreviousState = .State
               .IsOn = nowIsOn
               .State = newState
               changed = True
            End If
         End With

      End If

      Return changed
   End Function

   ''' <summary>
   ''' This method turns off all <see cref="HardwareLineTypeEnum.Output"/>
   ''' <see cref="Line"/>s that have a state of <see cref="HardwareLineStateEnum.Pulse"/>
   ''' that are past their <see cref="Line.PulseEnd"/> time.
   ''' </summary>
   Public Overrides Sub TurnOffPulses()

      For Each line In Lines

         ' The expired pulse is set to off with state Clear, so the next WriteOutputs sends an
         ' off command for that line.
         If line.State = HardwareLineStateEnum.Pulse AndAlso line.PulseEnd < Now Then
            'pulse is finished - turn off line
            ChangeLineState(line, False, HardwareLineStateEnum.Clear)
         End If

      Next

   End Sub

#End Region

End Class
