''' <summary>
''' The channels of a log's recording. The parts spell Both also as bBoth.
''' </summary>
Public Enum LogChannels
    LeftOnly = 1
    RightOnly = 2
    Both = 3
    bBoth = Both
End Enum

''' <summary>
''' A log's state. Stopped, Running and Deleted are also the numbers stored in [Log].[RequestedState]
''' (0 stopped, 1 running, 2 deleted), as ModCommon.LogDbState names them; the pending states and
''' Undefined only travel between the service and the user interface.
''' </summary>
Public Enum LogState
    Stopped = 0
    Running = 1
    Deleted = 2
    StartPending = 3
    StopPending = 4
    Undefined = 5
End Enum

''' <summary>
''' The edition the licence allows. Professional and MultiChannelPlatform are other names of Pro.
''' </summary>
Public Enum ProductTypeEnum
    Standard = 0
    Pro = 1
    Professional = Pro
    MultiChannelPlatform = Pro
    Lite = 2
End Enum
