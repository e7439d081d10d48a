' Stands in for the native capture engine (MLRecorderCore5) behind ClientRecorder: the library's start
' and end, which the user interface calls once per run. Starting it reads the capture devices (the .wav
' files of the device folder, see ClientRecorder.vb); ending it forgets them.

Partial Public Class ClientRecorder

    Public Shared Sub InitialiseRecorderLibrary()
        EnumerateCaptureDevices()
    End Sub

    Public Shared Sub TerminateRecorderLibrary()
        mDevices.Clear()
    End Sub

End Class
