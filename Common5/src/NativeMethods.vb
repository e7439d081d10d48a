Partial Public Module ModCommon

    ''' <summary>
    ''' What Windows hands an unhandled exception filter: the exception record and the processor context.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential)>
    Public Structure EXCEPTION_POINTERS
        Public ExceptionRecord As IntPtr
        Public ContextRecord As IntPtr
    End Structure

    ''' <summary>
    ''' The console events a console control handler is called for.
    ''' </summary>
    Public Enum CtrlTypes
        CTRL_C_EVENT = 0
        CTRL_BREAK_EVENT = 1
        CTRL_CLOSE_EVENT = 2
        CTRL_LOGOFF_EVENT = 5
        CTRL_SHUTDOWN_EVENT = 6
    End Enum

    ''' <summary>
    ''' kernel32 calls. Off Windows the exception filter is not set (AppDomain.UnhandledException still
    ''' fires there) and a console control handler runs on Ctrl+C and Ctrl+Break through
    ''' Console.CancelKeyPress, its result cancelling the break.
    ''' </summary>
    Partial Public Class NativeMethods

        Public Delegate Function PHANDLER_ROUTINE(ctrlType As CtrlTypes) As Boolean
        Public Delegate Function LPTOP_LEVEL_EXCEPTION_FILTER(ByRef exceptionInfo As EXCEPTION_POINTERS) As Integer

        ' Windows keeps calling these, so they are kept from the garbage collector.
        Private Shared mExceptionFilter As LPTOP_LEVEL_EXCEPTION_FILTER
        Private Shared mConsoleHandler As PHANDLER_ROUTINE

        Private Declare Function Kernel32SetUnhandledExceptionFilter Lib "kernel32" Alias "SetUnhandledExceptionFilter" (filter As LPTOP_LEVEL_EXCEPTION_FILTER) As IntPtr
        Private Declare Function Kernel32SetConsoleCtrlHandler Lib "kernel32" Alias "SetConsoleCtrlHandler" (handler As PHANDLER_ROUTINE, add As Boolean) As Boolean

        Public Shared Sub SetUnhandledExceptionFilter(filter As LPTOP_LEVEL_EXCEPTION_FILTER)
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
            mExceptionFilter = filter
            Kernel32SetUnhandledExceptionFilter(filter)
        End Sub

        Public Shared Sub SetConsoleCtrlHandler(handler As PHANDLER_ROUTINE, add As Boolean)
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                mConsoleHandler = handler
                Kernel32SetConsoleCtrlHandler(handler, add)
            ElseIf add Then
                AddHandler Console.CancelKeyPress, Sub(sender, e) e.Cancel = handler(If(e.SpecialKey = ConsoleSpecialKey.ControlBreak, CtrlTypes.CTRL_BREAK_EVENT, CtrlTypes.CTRL_C_EVENT))
            End If
        End Sub

    End Class

End Module
