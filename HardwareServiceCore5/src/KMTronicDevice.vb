' Drives an eight-relay KMTronic board over either a serial port or UDP, chosen by
' KMTronicDeviceType, and keeps the base class's Line objects in step with it. Open creates the
' transport for that type and Close releases it, and ReadInputs reads the relays back once per
' Open to seed mLastState with the hardware's bitmap. WriteOutputs turns each line's State into
' one bit per relay and sends the byte only when it differs from mLastState. ChangeLineState
' records before and after values on each line, GetEvents reports lines whose values differ, and
' ResetOutputLineStates makes previous equal current so each change is reported once. The
' connection settings round-trip through GetAdditionalParametersXml and
' SetAdditionalParametersXml.
Option Explicit On
Option Strict On

Imports System.IO.Ports
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Linq
Imports System.Xml.Linq
Imports System.Text
Imports System.Net.Sockets
Imports System.Net
Imports System.Drawing
Imports GaldeLio.Common5

<DataContract()>
<DebuggerDisplay("Type:{KMTronicDeviceType}")>
Public Class KMTronicDevice
    Inherits DeviceBase

    ''' <summary>
    ''' Selects the transport: USB uses the serial port with binary commands, LAN uses UDP with
    ''' ASCII text commands.
    ''' </summary>
    Public Enum DeviceTypeEnum
        USB
        LAN
    End Enum

    Private Const PAYLOAD_INDEX As Integer = 2

    ''' <summary>
    ''' Only one of these two is created, by OpenUsb or OpenLan, according to KMTronicDeviceType
    ''' when Open runs.
    ''' </summary>
    Private _SerialPort As SerialPort
    Private _UdpClient As UdpClient

    <DataMember()>
    Public Property KMTronicDeviceType As DeviceTypeEnum = DeviceTypeEnum.USB

    <DataMember()>
    Public Property PortName As String = ""

    <DataMember()>
    Public Property LanIPAddress As String = "10.1.100.101"

    <DataMember()>
    Public Property LanUdpSourcePort As Integer = 12345

    <DataMember()>
    Public Property LanUdpDestinationPort As Integer = 12345

    Private mLastState As Byte
    Private _IsOpen As Boolean
    ''' <summary>
    ''' Cleared by Open and set once a read-back has been attempted without an exception, so
    ''' ReadInputs queries the hardware only once per Open.
    ''' </summary>
    Private mHaveReadOutputStates As Boolean

    Public Sub New()
        ___BRDebug.EnterMethod()
        Me.Description = "KMTronic Device"
        Me.InputLineCount = 0
        Me.ExtraInputLineCount = 0
        Me.OutputLineCount = 8
        Me.ExtraOutputLineCount = 0

        ' Lines holds the eight outputs in order with LineIndex 1 to 8; with InputLineCount 0 the
        ' other methods find output n at Lines(n - 1).
        For lineIndex As Integer = 1 To OutputLineCount
            Dim oLine As New Line
            oLine.LineType = HardwareLineTypeEnum.Output
            oLine.ActiveLow = False
            oLine.Available = True
            With oLine
                .Color = Color.FromArgb(97, 132, 62).ToArgb()
                .Description = "Output Line " & lineIndex
                .LineIndex = lineIndex
            End With
            Lines.Add(oLine)
        Next

        ___BRDebug.ExitMethod()
    End Sub

    <DataMember()>
    Public Overrides ReadOnly Property Type() As HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.KMTronic
        End Get
    End Property

    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()

        Select Case KMTronicDeviceType
            Case DeviceTypeEnum.USB
                CloseUsb()
            Case DeviceTypeEnum.LAN
                CloseLan()
        End Select

        ' Cleared even when no transport existed, so the next Open builds a new one.
        _IsOpen = False
        ___BRDebug.ExitMethod()

    End Sub

    Private Sub CloseUsb()
        If _SerialPort IsNot Nothing Then
            _SerialPort.Close()
        End If
    End Sub

    Private Sub CloseLan()
        If _UdpClient IsNot Nothing Then
            _UdpClient.Close()
        End If
    End Sub

    Public Overrides Function Open() As Boolean
        ' A second Open while open keeps the existing transport and the read-back flag.
        If _IsOpen Then
            Return True
        End If

        ___BRDebug.EnterMethod()

        Me.CanFlash = True ' true for initial device setup anyway...
        Me.CanPulse = True
        ' Forces the next ReadInputs to read the relays again, so mLastState reflects the hardware
        ' after a reopen.
        mHaveReadOutputStates = False

        Select Case KMTronicDeviceType
            Case DeviceTypeEnum.USB
                _IsOpen = OpenUsb()
            Case DeviceTypeEnum.LAN
                _IsOpen = OpenLan()
        End Select

        If _IsOpen Then
            HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                      String.Format("{0}: Device opened", Me.Description),
                                                      HardwareServerLogEntry.StatusEnum.OK)
        End If

        ___BRDebug.ExitMethod()

        Return _IsOpen
    End Function

    Private Function OpenUsb() As Boolean
        Dim ok As Boolean

        ___BRDebug.EnterMethod()

        Try
            _SerialPort = New SerialPort
            With _SerialPort
                .BaudRate = 9600
                .Parity = System.IO.Ports.Parity.None
                .DataBits = 8
                .StopBits = System.IO.Ports.StopBits.One
            End With
            _SerialPort.PortName = PortName
            ' Reads and writes give up after 50 ms; a ReadInputs read that times out throws and is
            ' tried again on a later call.
            _SerialPort.ReadTimeout = 50
            _SerialPort.WriteTimeout = 50
            _SerialPort.Open()
            ok = True
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
            HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                  String.Format("Failed to open KMTronic USB device: {0}", ex.Message),
                                                  HardwareServerLogEntry.StatusEnum.Error)
            ok = False
        End Try

        ___BRDebug.ExitMethod()

        Return ok
    End Function

    ''' <summary>
    ''' Destination for every LAN send; built from LanIPAddress and LanUdpDestinationPort in
    ''' OpenLan.
    ''' </summary>
    Private mLanRemoteEndPoint As IPEndPoint

    Private Function OpenLan() As Boolean
        Dim ok As Boolean = False

        Try
            ' IPAddress.Parse throws on text that isn't an IP address, and binding the local port
            ' throws if it is taken; either way the catch logs the message and OpenLan returns
            ' False.
            mLanRemoteEndPoint = New IPEndPoint(IPAddress.Parse(LanIPAddress),
                                                LanUdpDestinationPort)

            _UdpClient = New UdpClient(LanUdpSourcePort)

            ok = True

        Catch ex As Exception
            HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                      String.Format("Failed to open KMTronic LAN device on local UDP port {0}: {1}",
                                                                     LanUdpSourcePort,
                                                                     ex.Message),
                                                      HardwareServerLogEntry.StatusEnum.Error)
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Returns True only when IsOn or State differs from the new values, and only then copies the
    ''' old values into WasOn and PreviousState, which GetEvents compares. A call with unchanged
    ''' values leaves the before and after pair as it was.
    ''' </summary>
    Public Overrides Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean
        Dim changed As Boolean = False

        If theLine IsNot Nothing Then
            With theLine
                If (nowIsOn <> .IsOn) Or (newState <> .State) Then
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

    Public Overrides Function GetAdditionalParametersXml() As XElement
        Dim eleRoot As XElement = New XElement(XName.Get("additionalParameters"))

        ' The type is written as its number, e.g. LAN as 1; Enum.TryParse in
        ' SetAdditionalParametersXml accepts that number as well as the name.
        eleRoot.Add(<deviceType><%= CInt(KMTronicDeviceType) %></deviceType>)
        eleRoot.Add(<portName><%= New XCData(PortName) %></portName>)
        eleRoot.Add(<lanIpAddress><%= New XCData(LanIPAddress) %></lanIpAddress>)
        eleRoot.Add(<lanUdpSourcePort><%= LanUdpSourcePort %></lanUdpSourcePort>)
        eleRoot.Add(<lanUdpDestinationPort><%= LanUdpDestinationPort %></lanUdpDestinationPort>)

        Return eleRoot
    End Function

    Public Overrides Function SetAdditionalParametersXml(ByVal node As XElement) As Boolean
        Dim ok As Boolean

        If node Is Nothing Then
            Return False
        End If

        ___BRDebug.EnterMethod()

        Try
            Dim deviceType As DeviceTypeEnum
            ' Text that does not parse leaves KMTronicDeviceType unchanged, while the remaining
            ' fields are required.
            If [Enum].TryParse(Of DeviceTypeEnum)(If(node...<deviceType>(0).Value, ""), deviceType) Then
                KMTronicDeviceType = deviceType
            End If
            ' A missing element or a non-numeric port throws and returns False, but properties
            ' assigned before the failing element keep their new values.
            PortName = node...<portName>(0).Value
            LanIPAddress = node...<lanIpAddress>(0).Value
            LanUdpSourcePort = CInt(node...<lanUdpSourcePort>(0).Value)
            LanUdpDestinationPort = CInt(node...<lanUdpDestinationPort>(0).Value)
            ok = True
        Catch ex As Exception
            ok = False
        End Try

        ___BRDebug.ExitMethod()

        Return ok
    End Function

    Public Overrides Function GetEvents() As List(Of HardwareEvent)
        Dim theList As New List(Of HardwareEvent)

        For Each thisLine As Line In From l In Lines
            ' A line is reported while its current values differ from its previous ones;
            ' ResetOutputLineStates removes that difference.
            If (thisLine.IsOn <> thisLine.WasOn) Or (thisLine.State <> thisLine.PreviousState) Then
                theList.Add(New HardwareEvent(Me, thisLine, Me.ServerInfo))
            End If
        Next

        Return theList
    End Function

    Public Overrides Sub ReadInputs()
        ' Once the states have been read since Open, later calls do nothing; with InputLineCount 0
        ' this method only reads the relays back.
        If mHaveReadOutputStates Then
            Return
        End If

        Select Case KMTronicDeviceType
            Case DeviceTypeEnum.USB
                ' Query sent before reading eight state bytes back.
                Dim msg() As Byte = {255, 9, 0}
                Try
                    _SerialPort.Write(msg, 0, msg.Length)
                    Dim received(7) As Byte
                    ' Expects one byte per relay, where non-zero means on. Read returns the bytes
                    ' that have arrived so far, so it is repeated until all 8 are in; a reply that
                    ' stops short times out.
                    Dim count As Integer = 0
                    Do While count < 8
                        count += _SerialPort.Read(received, count, 8 - count)
                    Loop
                    If count = 8 Then

                        Dim newByte As Byte = 0
                        ' Each reply byte sets its line to Set or Clear and its bit in the bitmap;
                        ' e.g. non-zero bytes for relays 2 and 8 give 2 + 128 = 130.
                        For outputLineNo As Integer = 1 To OutputLineCount
                            Dim thisLine As Line = Lines(InputLineCount + outputLineNo - 1)
                            Dim isOn As Boolean = Not (received(outputLineNo - 1) = 0)
                            Dim newState As HardwareLineStateEnum = If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                            ChangeLineState(thisLine, isOn, newState)
                            If isOn Then
                                newByte = CByte(newByte Or CLng(Math.Pow(2, outputLineNo - 1)))
                            End If
                        Next
                        mLastState = newByte
                    End If

                    ' Not reached when Write or Read throws, so a failed read is attempted again
                    ' on the next call.
                    mHaveReadOutputStates = True

                Catch ex As Exception

                End Try
            Case DeviceTypeEnum.LAN
                Try

                    ' The LAN query is the ASCII text "FF0000", answered with a text reply.
                    Dim msg() As Byte = System.Text.Encoding.ASCII.GetBytes("FF0000")
                    Dim reply() As Byte = Nothing
                    Dim gotBytes As Boolean

                    _UdpClient.Send(msg, msg.Length, mLanRemoteEndPoint)

                    ' start the reading process asynchronously...
                    _UdpClient.BeginReceive(Sub(ByVal arInner As IAsyncResult)
                                                ' Runs when a datagram arrives; EndReceive also
                                                ' stores the sender's address and port into
                                                ' mLanRemoteEndPoint, which later sends then use.
                                                Try
                                                    reply = _UdpClient.EndReceive(arInner, mLanRemoteEndPoint)
                                                    gotBytes = True
                                                Catch ex As Exception

                                                End Try
                                            End Sub, Nothing)

                    ' use the max time delay if the device doesn't respond...
                    Dim sw As Stopwatch = Stopwatch.StartNew
                    ' Polls for at most about 50 ms; with no reply gotBytes stays False and no
                    ' line or mLastState is changed.
                    While sw.ElapsedMilliseconds <= 50
                        If gotBytes Then
                            Exit While
                        End If
                    End While

                    If gotBytes Then
                        If reply IsNot Nothing AndAlso reply.Length <> 0 Then
                            Dim outputStates(7) As Byte
                            ' Array.Copy throws on a reply shorter than 8 bytes. The catch then
                            ' skips setting mHaveReadOutputStates, so the read is retried.
                            Array.Copy(reply, outputStates, 8) ' ignore all txt after the first 8 characters

                            ' convert the output byte response to an "on" line bitmap
                            Dim replyText As String = System.Text.Encoding.ASCII.GetString(outputStates)
                            Dim newByte As Byte = 0
                            For outputLineNo As Integer = 1 To OutputLineCount
                                Dim thisLine As Line = Lines(InputLineCount + outputLineNo - 1)
                                ' Character n of the first eight gives the state of line n,
                                ' converted by CBool.
                                Dim isOn As Boolean = CBool(replyText.Substring(outputLineNo - 1, 1))
                                Dim newState As HardwareLineStateEnum = If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear)
                                ChangeLineState(thisLine, isOn, newState)
                                If isOn Then
                                    newByte = CByte(newByte Or CLng(Math.Pow(2, outputLineNo - 1)))
                                End If
                            Next
                            mLastState = newByte
                        End If
                    End If

                    ' Set even when no reply arrived in time, so a silent device is not queried
                    ' again until the next Open.
                    mHaveReadOutputStates = True

                Catch ex As Exception

                End Try

        End Select
    End Sub


    Public Overrides Sub WriteOutputs()
        Dim state As Boolean
        Dim hardwareLineState As HardwareLineStateEnum
        Dim newByte As Byte = 0
        Dim nowTicks As Long

        'byte for top 8 relays
        For outputLineNo As Integer = 1 To OutputLineCount
            ' Output n sits after the inputs, which is Lines(n - 1) on this device.
            Dim thisLine As Line = Lines(InputLineCount + outputLineNo - 1)
            state = False

            ' Works out the level each line should drive now and the State it should keep.
            Select Case thisLine.State
                Case HardwareLineStateEnum.Clear
                    state = False
                    hardwareLineState = HardwareLineStateEnum.Clear
                Case HardwareLineStateEnum.Flash
                    ' Flashing lines follow the base class's FlashingNowOn, so all flashing lines
                    ' toggle together.
                    state = Me.FlashingNowOn
                    hardwareLineState = HardwareLineStateEnum.Flash
                Case HardwareLineStateEnum.Pulse
                    nowTicks = Now.Ticks
                    ' Once PulseEnd has passed, the pulse is cleared, with duration and end reset
                    ' and the line made Clear; until then it stays on.
                    If thisLine.PulseEnd.Ticks - nowTicks <= 0 Then
                        thisLine.PulseDuration = TimeSpan.Zero
                        thisLine.PulseEnd = DateTime.MinValue
                        hardwareLineState = HardwareLineStateEnum.Clear
                        state = False
                    Else
                        state = True
                        hardwareLineState = HardwareLineStateEnum.Pulse
                    End If
                Case HardwareLineStateEnum.Set
                    state = True
                    hardwareLineState = HardwareLineStateEnum.Set
            End Select


            If state Then
                If Not thisLine.ActiveLow Then
                    newByte = CByte(newByte Or CLng(Math.Pow(2, outputLineNo - 1)))
                End If

            Else
                If thisLine.ActiveLow Then
                    newByte = CByte(newByte Or CLng(Math.Pow(2, outputLineNo - 1)))
                End If
            End If

            ' Records the new IsOn and State so GetEvents sees lines changed here, including
            ' pulses that just ended.
            ChangeLineState(thisLine, state, hardwareLineState)
        Next

        'if changed...
        If newByte <> mLastState Then

            Select Case KMTronicDeviceType
                Case DeviceTypeEnum.USB
                    ' Only logged; the bytes actually written are the three in commandBytes.
                    Dim msg As String = "FF0A + " & Convert.ToString(newByte, 2)
                    ___BRDebug.Append(String.Format("Writing '{0}' to KMTronic USB device", msg), DebugMode.Normal, DebugIndent.None)

                    ' Three-byte binary write carrying the whole bitmap as its last byte.
                    Dim commandBytes() As Byte = {255, 10, newByte}

                    Try
                        _SerialPort.Write(commandBytes, 0, commandBytes.Length)
                    Catch ex As Exception
                    End Try
                Case DeviceTypeEnum.LAN
                    ' The LAN command is ASCII text ending in the bitmap as two upper-case hex
                    ' digits, e.g. 130 gives "FFE082".
                    Dim msg As String = "FFE0" & newByte.ToString("X2")
                    ___BRDebug.Append(String.Format("Writing '{0}' to KMTronic LAN device", msg), DebugMode.Normal, DebugIndent.None)
                    Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(msg)
                    Try
                        _UdpClient.Send(bytes, bytes.Length, mLanRemoteEndPoint)
                    Catch ex As Exception

                    End Try
            End Select
        End If
        ' Stored after every call, so an unchanged bitmap on the next call sends nothing.
        mLastState = newByte
    End Sub

    Protected Friend Overrides Sub ResetInputLineStates()
        ' The constructor creates only output lines, so this finds nothing on this device.
        For Each thisLine As Line In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            thisLine.WasOn = thisLine.IsOn
            thisLine.PreviousState = thisLine.State
        Next
    End Sub

    Protected Friend Overrides Sub ResetOutputLineStates()
        ' Makes previous values equal current ones, so GetEvents stops reporting changes already
        ' handled.
        For Each thisLine As Line In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
            thisLine.WasOn = thisLine.IsOn
            thisLine.PreviousState = thisLine.State
        Next
    End Sub

    ''' <summary>
    ''' Clears pulsing lines whose PulseEnd has passed without writing to the hardware; the next
    ''' WriteOutputs sends the cleared bit if the bitmap then differs from mLastState.
    ''' </summary>
    Public Overrides Sub TurnOffPulses()
        For Each thisLine As Line In Lines
            If thisLine.State = HardwareLineStateEnum.Pulse Then
                If thisLine.PulseEnd < Now Then
                    ChangeLineState(thisLine, False, HardwareLineStateEnum.Clear)
                End If
            End If
        Next
    End Sub
End Class
