Public Enum HardwareDeviceTypeEnum
    AeqReceiveGpo = 1
    AeqSendGpi = 2
    BrSwitcher = 3
    AdvantechDAQNavi = 4
    KMTronic = 5
    XKeys = 6
    VirtualNetwork = 7
End Enum
