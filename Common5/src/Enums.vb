Public Enum HardwareDeviceTypeEnum
    AeqReceiveGpo = 1
    AeqSendGpi = 2
    BrSwitcher = 3
    AdvantechDAQNavi = 4
    KMTronic = 5
    XKeys = 6
    VirtualNetwork = 7
End Enum

''' <summary>
''' The drivers cast If(isOn, 1, 0) to this enum, so Clear is 0 and Set is 1.
''' </summary>
Public Enum HardwareLineStateEnum
    Invalid = -1
    Clear = 0
    [Set] = 1
    [On] = [Set]
    hlsOn = [Set]
    Pulse = 2
    Flash = 3
End Enum

Public Enum HardwareLineTypeEnum
    Input = 0
    Output = 1
    InputOutput = 2
End Enum
