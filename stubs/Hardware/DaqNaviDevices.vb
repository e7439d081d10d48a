' Stands in for DaqNaviDevices, the helper over the Advantech DAQNavi driver. One in-memory DAQ card with one
' 8-bit digital input port and one 8-bit digital output port; the ports hold their values. Read and Write answer
' 0 when done and PortOutOfRange for an unknown card or port. It fills a DAQNaviDevice of
' GaldeLio.HardwareServiceCore5, so it is compiled into that assembly (see its .vbproj).

Public Class DaqNaviDevices

    Public Const PortOutOfRange As Integer = 1

    ''' <summary>
    ''' The card's number, which is the handle of its device.
    ''' </summary>
    Public Const CardHandle As Integer = 0

    ''' <summary>
    ''' The card's digital inputs, one byte per port.
    ''' </summary>
    Public Shared ReadOnly InputPorts As Byte() = New Byte(0) {}

    ''' <summary>
    ''' The card's digital outputs, one byte per port.
    ''' </summary>
    Public Shared ReadOnly OutputPorts As Byte() = New Byte(0) {}

    ''' <summary>
    ''' Gives the device the card's handle, line counts and lines: inputs 1 to 8 per input port, then the outputs.
    ''' </summary>
    Public Shared Sub GetDeviceInfo(device As DAQNaviDevice)
        device.DeviceHandle = CardHandle
        device.InputLineCount = InputPorts.Length * 8
        device.ExtraInputLineCount = 0
        device.OutputLineCount = OutputPorts.Length * 8
        device.ExtraOutputLineCount = 0
        device.Lines.Clear()
        For i As Integer = 1 To device.InputLineCount + device.OutputLineCount
            Dim isInput = i <= device.InputLineCount
            device.Lines.Add(New Line With {.LineType = If(isInput, HardwareLineTypeEnum.Input, HardwareLineTypeEnum.Output),
                                            .Available = True, .Color = Drawing.Color.Orange.ToArgb,
                                            .Description = If(isInput, "Input ", "Output ") & i, .LineIndex = i})
        Next
    End Sub

    Public Shared Function Read(handle As Integer, port As Integer, ByRef value As Byte) As Integer
        If handle <> CardHandle OrElse port < 0 OrElse port >= InputPorts.Length Then Return PortOutOfRange
        SyncLock InputPorts
            value = InputPorts(port)
        End SyncLock
        Return 0
    End Function

    Public Shared Function Write(handle As Integer, port As Integer, value As Integer) As Integer
        If handle <> CardHandle OrElse port < 0 OrElse port >= OutputPorts.Length Then Return PortOutOfRange
        SyncLock OutputPorts
            OutputPorts(port) = CByte(value And &HFF)
        End SyncLock
        Return 0
    End Function

End Class
