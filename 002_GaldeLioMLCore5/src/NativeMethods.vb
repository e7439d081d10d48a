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
''' Windows API calls. Off Windows they do nothing and report failure.
''' </summary>
Partial Public NotInheritable Class NativeMethods

    Private Shared ReadOnly Property IsWindows As Boolean
        Get
            Return Environment.OSVersion.Platform = PlatformID.Win32NT
        End Get
    End Property

    <DllImport("kernel32.dll", EntryPoint:="GetProcessIoCounters", SetLastError:=True)>
    Private Shared Function Kernel32GetProcessIoCounters(hProcess As IntPtr, ByRef counters As IO_COUNTERS) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    Public Shared Function GetProcessIoCounters(hProcess As IntPtr, ByRef counters As IO_COUNTERS) As Boolean
        If Not IsWindows Then Return False
        Return Kernel32GetProcessIoCounters(hProcess, counters)
    End Function

    Private Declare Function Kernel32SetErrorMode Lib "kernel32" Alias "SetErrorMode" (mode As UInteger) As UInteger

    ''' <summary>
    ''' Sets which errors Windows handles itself with a message box and which it leaves to the program.
    ''' </summary>
    Public Shared Sub SetErrorMode(mode As UInteger)
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then Kernel32SetErrorMode(mode)
    End Sub

End Class
