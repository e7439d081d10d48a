Partial Public Module ModCommon

    ''' <summary>
    ''' user32 calls of the windows. Off Windows there is no such window system, so they do nothing.
    ''' </summary>
    Partial Public Class NativeMethods

        Private Declare Unicode Function User32SendMessage Lib "user32" Alias "SendMessageW" (hWnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As IntPtr

        ''' <summary>
        ''' Sends the message to the window, e.g. BCM_SETSHIELD to a button.
        ''' </summary>
        Public Shared Sub SendMessage(hWnd As IntPtr, msg As UInteger, wParam As Integer, lParam As IntPtr)
            If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return
            User32SendMessage(hWnd, msg, New IntPtr(wParam), lParam)
        End Sub

    End Class

End Module
