''' <summary>
''' kernel32 calls of the programs built on this library; off Windows they do nothing.
''' </summary>
Partial Public Class NativeMethods

    Private Declare Function Kernel32SetErrorMode Lib "kernel32" Alias "SetErrorMode" (mode As UInteger) As UInteger

    ''' <summary>
    ''' Sets which errors Windows handles itself with a message box and which it leaves to the program.
    ''' </summary>
    Public Shared Sub SetErrorMode(mode As UInteger)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Kernel32SetErrorMode(mode)
    End Sub

End Class
