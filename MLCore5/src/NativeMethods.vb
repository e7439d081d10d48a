Imports System.Runtime.InteropServices

''' <summary>
''' A process's I/O totals as kernel32 reports them.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure IO_COUNTERS
    Public ReadOperationCount As ULong
    Public WriteOperationCount As ULong
    Public OtherOperationCount As ULong
    Public ReadTransferCount As ULong
    Public WriteTransferCount As ULong
    Public OtherTransferCount As ULong
End Structure

''' <summary>
''' kernel32 calls of the programs built on this library; off Windows they do nothing.
''' </summary>
Partial Public Class NativeMethods

    Private Declare Function Kernel32SetErrorMode Lib "kernel32" Alias "SetErrorMode" (mode As UInteger) As UInteger

    <DllImport("kernel32.dll", EntryPoint:="GetProcessIoCounters", SetLastError:=True)>
    Private Shared Function Kernel32GetProcessIoCounters(hProcess As IntPtr, ByRef counters As IO_COUNTERS) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' Sets which errors Windows handles itself with a message box and which it leaves to the program.
    ''' </summary>
    Public Shared Sub SetErrorMode(mode As UInteger)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Kernel32SetErrorMode(mode)
    End Sub

    ''' <summary>
    ''' The process's I/O totals; False off Windows, where there are none to read.
    ''' </summary>
    Public Shared Function GetProcessIoCounters(hProcess As IntPtr, ByRef counters As IO_COUNTERS) As Boolean
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return False
        Return Kernel32GetProcessIoCounters(hProcess, counters)
    End Function

End Class
