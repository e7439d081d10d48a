Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Linq
Imports Automation.BDaq
Imports GaldeLio.Common5

''' <summary>
''' Reads key states from a PIEHid device and turns them into input line changes and events. Open
''' picks the first enumerated device whose Pid equals DeviceHandle, with usage page 12 and write
''' length 36. It then sizes the read buffer and sends two command reports. Each ReadInputs call
''' reads one report, maps bits of bytes 3 and 4 onto input lines by LineIndex, and records changes
''' through ChangeLineState. GetEvents reports any line whose current values differ from its
''' previous values, until ResetInputLineStates copies current into previous. Nothing is ever
''' written to outputs.
''' </summary>
<DataContract()>
Public Class XKeysDevice
    Inherits DeviceBase3

    ''' <summary>
    ''' Stays Nothing until Open finds a match, so Close and ReadInputs skip device calls before a
    ''' successful open.
    ''' </summary>
    Private _pieDevice As PIEHidDotNet.PIEDevice
    ''' <summary>
    ''' Empty until Open sizes it. ReadInputs only reads once _pieDevice is set.
    ''' </summary>
    Private _readData() As Byte = {}

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property Type() As Common5.HardwareDeviceTypeEnum
        Get
            Return HardwareDeviceTypeEnum.XKeys
        End Get
    End Property

    Public Overrides Sub Close()
        ___BRDebug.EnterMethod()

        If _pieDevice IsNot Nothing Then
            _pieDevice.CloseInterface()
        End If

        ___BRDebug.ExitMethod()
    End Sub

    Public Overrides Sub ReadInputs()
        ' A negative DeviceHandle or a device that never opened leaves the line states unchanged.
        If Me.DeviceHandle >= 0 AndAlso _pieDevice IsNot Nothing Then
            _pieDevice.ReadData(_readData)
            Me.ProcessReadLineData(_readData)
        End If
    End Sub

    Private Sub ProcessReadLineData(ByVal data() As Byte)
        Dim bits As New System.Collections.BitArray(New Byte() {data(3), data(4)})

        For i As Integer = 0 To Me.InputLineCount - 1
            Dim index As Integer = i + 1
            ' Matched by LineIndex. Indexes with no input line are skipped.
            Dim thisLine As Line = Lines.Where(Function(l) (l.LineType = HardwareLineTypeEnum.Input) AndAlso
                                               l.LineIndex = index).FirstOrDefault

            If thisLine IsNot Nothing Then
                ' Bit i drives the line with LineIndex i + 1.
                Dim isOn As Boolean = bits.Get(i)
                Me.ChangeLineState(thisLine, isOn, If(isOn, HardwareLineStateEnum.Set, HardwareLineStateEnum.Clear))
            End If
        Next
    End Sub

    Public Overrides Sub WriteOutputs()
    End Sub


    Public Overrides Function Open() As Boolean
        ___BRDebug.EnterMethod()

        ' WriteOutputs is empty, so flashing and pulsing are not offered for this device.
        Me.CanFlash = False
        Me.CanPulse = False

        ' When several devices match, only the first one is used.
        Dim devices As List(Of PIEHidDotNet.PIEDevice) = PIEHidDotNet.PIEDevice.EnumeratePIE.Where(
            Function(d) d.Pid = Me.DeviceHandle AndAlso d.HidUsagePage = 12 AndAlso d.WriteLength = 36).ToList

        If devices.Count <> 0 Then
            _pieDevice = devices(0)
            _pieDevice.SetupInterface(False)
            ' The read buffer takes the device's own report length.
            ReDim _readData(_pieDevice.ReadLength - 1)

            ' These commands need _pieDevice set up first, because their buffers use its
            ' WriteLength.
            Me.DisableTimestamp()
            Me.GetDataNow()

            HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                      String.Format("{0}: Device opened", Me.Description),
                                                      HardwareServerLogEntry.StatusEnum.OK)
        Else
            HardwareServer.Instance.AddServerLogEntry(Nothing,
                                                      String.Format("{0}: Device failed to open: No XKeys devices found", Me.Description),
                                                      HardwareServerLogEntry.StatusEnum.Error)
        End If

        ___BRDebug.ExitMethod()

        ' True only when at least one device matched and was set up.
        Return devices.Count > 0
    End Function

    Private Sub DisableTimestamp()
        Dim data(_pieDevice.WriteLength - 1) As Byte
        ' Byte 1 holds the command code and every other byte of the report stays zero.
        data(1) = &HD2

        Dim value As Integer = 404
        ' Repeats for as long as WriteData returns 404. Any other result ends the loop.
        While value = 404
            value = _pieDevice.WriteData(data)
        End While
    End Sub

    Private Sub GetDataNow()
        Dim data(_pieDevice.WriteLength - 1) As Byte
        ' Same report layout and the same retry on 404 as DisableTimestamp, with a different
        ' command code.
        data(1) = &HB1

        Dim value As Integer = 404
        While value = 404
            value = _pieDevice.WriteData(data)
        End While
    End Sub

    Public Overrides Function GetAdditionalParametersXml() As System.Xml.Linq.XElement
        Dim eleRoot As XElement = New XElement(XName.Get("additionalParameters"))

        ' The element carries no parameters, and SetAdditionalParametersXml ignores its input.
        eleRoot.Add("")

        Return eleRoot
    End Function

    Public Overrides Function SetAdditionalParametersXml(ByVal node As System.Xml.Linq.XElement) As Boolean
        ' Accepts any node, including Nothing, so loading settings never fails for this device.
        Return True
    End Function

    Public Overrides Function GetEvents() As System.Collections.Generic.List(Of HardwareEvent)
        Dim theList As New List(Of HardwareEvent)

        For Each thisLine As Line In From l In Lines
            If (thisLine.IsOn <> thisLine.WasOn) Or (thisLine.State <> thisLine.PreviousState) Then
                theList.Add(New HardwareEvent(Me, thisLine, Me.ServerInfo))
            End If
        Next

        Return theList
    End Function

    Protected Friend Overrides Sub ResetInputLineStates()
        ' Resets every line, not only inputs.
        For Each thisLine As Line In Lines
            thisLine.WasOn = thisLine.IsOn
            thisLine.PreviousState = thisLine.State
        Next
    End Sub

    ''' <summary>
    ''' Previous values are overwritten only when the on flag or the state differs. The line then
    ''' stays in GetEvents until a reset copies current into previous. Returns False for Nothing or
    ''' for no change.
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

    Public Overrides Sub TurnOffPulses()
        For Each thisLine As Line In Lines
            If thisLine.State = HardwareLineStateEnum.Pulse Then
                ' PulseEnd is compared with local time, so an expired pulse is cleared and
                ' reported as a change.
                If thisLine.PulseEnd < Now Then
                    ChangeLineState(thisLine, False, HardwareLineStateEnum.Clear)
                End If
            End If
        Next
    End Sub
End Class
