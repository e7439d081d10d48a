Imports System.Runtime.Serialization

''' <summary>
''' The base of every device driver that the hardware server runs. The server calls Open, then on each
''' poll pass ReadInputs, WriteOutputs and GetEvents, then ResetInputLineStates and ResetOutputLineStates,
''' and Close at the end.
''' </summary>
<DataContract()>
Public MustInherit Class DeviceBase

    ''' <summary>
    ''' Milliseconds that the AEQ drivers wait between connect attempts, and for their receive thread on Close.
    ''' </summary>
    Public Const AeqWaitMs As Integer = 1000

    <DataMember()>
    Public Property Description As String = ""

    ''' <summary>
    ''' The index of the device on its server; events carry it as ServiceDeviceIndex.
    ''' </summary>
    <DataMember()>
    Public Property DeviceIndex As Integer

    ''' <summary>
    ''' The handle (or product id) of the physical device; -1 when there is none.
    ''' </summary>
    <DataMember()>
    Public Property DeviceHandle As Integer = -1

    <DataMember()>
    Public Property InputLineCount As Integer

    <DataMember()>
    Public Property ExtraInputLineCount As Integer

    <DataMember()>
    Public Property OutputLineCount As Integer

    <DataMember()>
    Public Property ExtraOutputLineCount As Integer

    <DataMember()>
    Public Property Lines As New List(Of Line)

    <DataMember()>
    Public Property CanFlash As Boolean

    <DataMember()>
    Public Property CanPulse As Boolean

    ''' <summary>
    ''' The phase of flashing lines, toggled by the server.
    ''' </summary>
    <IgnoreDataMember()>
    Public Property FlashingNowOn As Boolean

    ''' <summary>
    ''' The server the device runs on; its events carry it.
    ''' </summary>
    <DataMember()>
    Public Property ServerInfo As ServerInfo

    Public MustOverride ReadOnly Property Type As HardwareDeviceTypeEnum

    Public MustOverride Function Open() As Boolean

    Public MustOverride Sub Close()

    Public MustOverride Sub ReadInputs()

    Public MustOverride Sub WriteOutputs()

    Public MustOverride Function GetEvents() As List(Of HardwareEvent)

    Public MustOverride Function ChangeLineState(ByRef theLine As Line, nowIsOn As Boolean, newState As HardwareLineStateEnum) As Boolean

    Public MustOverride Sub TurnOffPulses()

    Public MustOverride Function GetAdditionalParametersXml() As XElement

    Public MustOverride Function SetAdditionalParametersXml(node As XElement) As Boolean

    ''' <summary>
    ''' Copies the current values of the input lines into the previous ones, so GetEvents stops reporting them.
    ''' </summary>
    Protected Friend Overridable Sub ResetInputLineStates()
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Input)
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
    End Sub

    ''' <summary>
    ''' Copies the current values of the output lines into the previous ones; runs after WriteOutputs.
    ''' </summary>
    Protected Friend Overridable Sub ResetOutputLineStates()
        For Each theLine In Lines.Where(Function(l) l.LineType = HardwareLineTypeEnum.Output)
            theLine.WasOn = theLine.IsOn
            theLine.PreviousState = theLine.State
        Next
    End Sub

    ''' <summary>
    ''' Turns every line off and ends its pulse; the next pass writes and reports the change.
    ''' </summary>
    Public Overridable Sub Reset()
        For Each theLine In Lines
            theLine.PulseDuration = TimeSpan.Zero
            theLine.PulseEnd = Date.MinValue
            ChangeLineState(theLine, False, HardwareLineStateEnum.Clear)
        Next
    End Sub

End Class

''' <summary>
''' The base of the one-way devices (AEQ virtual GPIO, the USB relay switcher): each builds all of its lines in its
''' constructor and overrides the reset of its own direction.
''' </summary>
<DataContract()>
Public MustInherit Class DeviceBase2
    Inherits DeviceBase
End Class

''' <summary>
''' The base of the X-keys devices: 16 input lines, one per bit of the two key bytes of the device's report.
''' </summary>
<DataContract()>
Public MustInherit Class DeviceBase3
    Inherits DeviceBase

    Public Sub New()
        Description = "XKeys Device"
        InputLineCount = 16
        ExtraInputLineCount = 0
        OutputLineCount = 0
        ExtraOutputLineCount = 0

        For i As Integer = 1 To InputLineCount
            Lines.Add(New Line With {.LineType = HardwareLineTypeEnum.Input, .Available = True, .Color = Drawing.Color.SteelBlue.ToArgb, .Description = "Key " & i, .LineIndex = i})
        Next
    End Sub

End Class
