Imports GaldeLio.MLCore5
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class frmStream
    Inherits System.Windows.Forms.Form

    Private Class NativeMethods
        <DllImport("NetApi32.dll", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)>
        Friend Shared Function NetShareAdd(<[In], MarshalAs(UnmanagedType.LPWStr)> ServerName As String, Level As UInteger, buf As Byte(), <[In], Out> ByRef parm_err As UInteger) As UInteger
        End Function

        ''' <summary>
        ''' The window's calls find this nested class before the shared one, so it passes them on; nothing
        ''' happens off Windows.
        ''' </summary>
        Friend Shared Sub SendMessage(hWnd As IntPtr, msg As UInteger, wParam As Integer, lParam As IntPtr)
            ModCommon.NativeMethods.SendMessage(hWnd, msg, wParam, lParam)
        End Sub
    End Class

    Private Structure StorageInfo
        Dim DiskSpaceBytes As Long
        Dim TimeSeconds As Long
    End Structure

    ''' <summary>
    ''' Keeps the ten-second wait off the UI thread.
    ''' </summary>
    Private Async Sub cmdNetMetadataQuery_Click(sender As Object, e As EventArgs) Handles cmdNetMetadataQuery.Click
        Await Task.Run(Function() TestMetadataQuery())
    End Sub

    Private Function TestMetadataQuery() As Boolean
        ' This runs on a pool thread, so the cursor is set through Invoke.
        Me.Invoke(Sub() Me.Cursor = Cursors.WaitCursor)

        Dim Result As Integer = 0
        Dim SW As New Stopwatch
        Dim ThreadFinished As Boolean
        ' Result stays 0 unless TestUrl returns, and a zero Result shows no message.
        Dim Thd As New Thread(Sub() Result = TestUrl(txtURL.Text, True))
        Thd.IsBackground = True

        Thd.Start()
        SW.Start()

        ' Polls in 20 ms joins for at most 10 seconds. ThreadFinished is set only if the thread
        ' finishes in time, and it decides both the abort and which message appears.
        While SW.ElapsedMilliseconds < 10000
            If Thd.Join(20) Then
                ThreadFinished = True
                Exit While
            End If
        End While

        If Not ThreadFinished Then
            Thd.Abort()
        End If

        If Not ThreadFinished Then
            MsgBox("The URL test timed out after 10 seconds.", MsgBoxStyle.Information, My.Application.Info.Title)
        ElseIf Result <> 0 Then
            MsgBox(String.Format("The URL '{0}' could not be queried for its metadata due to the following error:{1}{1}{2}", txtURL.Text, Environment.NewLine, ClientRecorder.GetErrorDescription(Result)), MsgBoxStyle.Information, My.Application.Info.Title)
        End If

        Me.Invoke(Sub() Me.Cursor = Cursors.Default)

        Return True
    End Function

End Class
