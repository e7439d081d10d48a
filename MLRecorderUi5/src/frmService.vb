' Shows the state of one Windows service in a small window and lets the user start or stop it. On
' load, a background loop polls the service controller every 250 ms and writes the status into
' _serviceStatus. When the status changes, the loop marshals UpdateDisplay onto the UI thread,
' which redraws the label and enables only the buttons that fit that state. Start and stop ask for
' confirmation, then run sc elevated and wait for it to exit; the polling loop, not the click
' handler, shows the result. Closing the window cancels the token, which ends the loop.
Imports System.Threading
Public Class frmService

    Private mServiceName As String = ""

    Private _cancelationToken As CancellationTokenSource
    ''' <summary>
    ''' Holds the last polled status and is shared between the polling loop and UpdateDisplay. It
    ''' starts at -1, a value outside the enum's defined members, which UpdateDisplay treats as not
    ''' installed.
    ''' </summary>
    Private _serviceStatus As ServiceProcess.ServiceControllerStatus = -1

    Public Property ServiceName() As String
        Get
            Return mServiceName
        End Get
        Set(ByVal Value As String)
            ' Redraws only on a real change. The setter does not touch svcService; the controller
            ' picks up the name only in frmService_Load, so the name must be set before the form
            ' loads.
            If Value <> mServiceName Then
                mServiceName = Value
                UpdateDisplay()
            End If
        End Set
    End Property

    Public Sub Clear()
        cmdStartService.Enabled = False
        cmdStopService.Enabled = False
    End Sub

    Public Sub UpdateDisplay()
        ' The stop button is enabled only for Running and the start button only for Stopped. Every
        ' pending or paused state disables both, so no second request can be sent mid-transition.
        Select Case _serviceStatus
            Case -1
                lblServiceStatus.Text = "Status: Not installed"
                lblServiceStatus.BackColor = Color.DarkGray
                lblServiceStatus.ForeColor = Color.Black
                lblSc.Enabled = False
                Clear()

            Case ServiceProcess.ServiceControllerStatus.Running
                lblServiceStatus.Text = "Status: Running"
                lblServiceStatus.BackColor = Color.LimeGreen
                lblServiceStatus.ForeColor = Color.Black
                cmdStopService.Enabled = True
                cmdStartService.Enabled = False
                lblSc.Enabled = True

            ' ContinuePending is shown with the same text and colours as StartPending.
            Case ServiceProcess.ServiceControllerStatus.ContinuePending
                lblServiceStatus.Text = "Status: Starting..."
                lblServiceStatus.BackColor = Color.LimeGreen
                lblServiceStatus.ForeColor = Color.Black
                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False

            Case ServiceProcess.ServiceControllerStatus.Paused
                lblServiceStatus.Text = "Status: Paused"
                lblServiceStatus.BackColor = Color.Orange
                lblServiceStatus.ForeColor = Color.Black
                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False

            Case ServiceProcess.ServiceControllerStatus.PausePending
                lblServiceStatus.Text = "Status: Pausing..."
                lblServiceStatus.BackColor = Color.Orange
                lblServiceStatus.ForeColor = Color.Black
                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False

            Case ServiceProcess.ServiceControllerStatus.StartPending
                lblServiceStatus.Text = "Status: Starting..."
                lblServiceStatus.BackColor = Color.LimeGreen
                lblServiceStatus.ForeColor = Color.Black
                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False

            Case ServiceProcess.ServiceControllerStatus.Stopped
                lblServiceStatus.Text = "Status: Stopped"
                lblServiceStatus.BackColor = Color.Maroon
                lblServiceStatus.ForeColor = Color.White
                cmdStopService.Enabled = False
                cmdStartService.Enabled = True
                lblSc.Enabled = False

            Case ServiceProcess.ServiceControllerStatus.StopPending
                lblServiceStatus.Text = "Status: Stopping..."
                lblServiceStatus.BackColor = Color.Maroon
                lblServiceStatus.ForeColor = Color.White
                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False
            ' Any status not handled above gets an empty label, with both buttons and lblSc
            ' disabled.
            Case Else
                lblServiceStatus.Text = ""
                lblServiceStatus.BackColor = Color.DarkGray
                lblServiceStatus.ForeColor = Color.Black

                cmdStopService.Enabled = False
                cmdStartService.Enabled = False
                lblSc.Enabled = False
        End Select
    End Sub

    Private Sub frmService_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Signals the polling loop to leave at its next check, so it stops within about one 250 ms
        ' delay.
        _cancelationToken.Cancel()
    End Sub

    Private Sub frmService_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then
            Me.Close()
        End If
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub frmService_Load(sender As Object, e As EventArgs) Handles Me.Load

        _cancelationToken = New CancellationTokenSource()
        lblServiceName.Text = "Service Name: GaldeLio Myriad Logging v5 Recorder"
        ' For non-administrators each button gets the shield icon. BCM_SETSHIELD only draws on
        ' buttons with FlatStyle.System, so the style is set before each message.
        If Not My.User.CurrentPrincipal.IsInRole("BUILTIN\Administrators") Then
            cmdStartService.FlatStyle = FlatStyle.System
            ModCommon.NativeMethods.SendMessage(cmdStartService.Handle, BCM_SETSHIELD, 0, New IntPtr(1))
            cmdStopService.FlatStyle = FlatStyle.System
            ModCommon.NativeMethods.SendMessage(cmdStopService.Handle, BCM_SETSHIELD, 0, New IntPtr(1))
            cmdViewServices.FlatStyle = FlatStyle.System
            ModCommon.NativeMethods.SendMessage(cmdViewServices.Handle, BCM_SETSHIELD, 0, New IntPtr(1))
            lblSc.Visible = True
        End If
        Try
            svcService.ServiceName = mServiceName
        Catch ex As NotImplementedException
            ' Mono's controller has no services to name; the polling below shows it as not installed.
        End Try
        ' ReSharper disable once UnusedVariable
        Dim x = Task.Factory.StartNew(New System.Action(Of Object)(AddressOf CheckServiceAsync), _cancelationToken, TaskCreationOptions.LongRunning)

    End Sub

    Private Sub cmdStartService_Click(sender As Object, e As EventArgs) Handles cmdStartService.Click
        ' DefaultButton2 makes No the default answer, so pressing Enter does not confirm by
        ' accident.
        Dim res As MsgBoxResult = MsgBox("Are you sure you want to start the GaldeLio Myriad Logging v5 Recorder service ?", CType(MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), My.Application.Info.Title)
        If res = MsgBoxResult.Yes Then
            StartOrStopService(True)
        End If

    End Sub

    Private Sub StartOrStopService(ByRef bStart As Boolean)
        ___BRDebug.EnterMethod(DebugMode.Normal)

        Me.Cursor = Cursors.WaitCursor
        Try
            Using p As New Process()
                With p.StartInfo
                    .UseShellExecute = True
                    ' The runas verb with UseShellExecute asks for elevation. If the user declines
                    ' the prompt, Start throws and the Catch below handles it.
                    .Verb = "runas"
                    .FileName = "sc"
                    ' For bStart = True this builds: start "<service name>", with the name in
                    ' quotes because it contains spaces.
                    .Arguments = String.Format("{0} ""{1}""", If(bStart, "start", "stop"), "GaldeLio Myriad Logging v5 Recorder")
                    .WindowStyle = ProcessWindowStyle.Hidden
                    p.Start()
                    ' Blocks the UI thread, under the wait cursor, until sc returns. The new state
                    ' then appears through the polling loop.
                    p.WaitForExit()
                End With
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("connecting to the service", ex, False)
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            ' The buttons are drawn again from the last polled status, so the user can try again.
            UpdateDisplay()
        End Try

        ' This runs after the Try block, so the cursor is reset on both success and failure.
        Me.Cursor = Cursors.Default
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub
    Private Sub cmdStopService_Click(sender As Object, e As EventArgs) Handles cmdStopService.Click

        Dim res As MsgBoxResult = MsgBox("Are you sure you want to stop the GaldeLio Myriad Logging v5 Recorder service ?", CType(MsgBoxStyle.DefaultButton2 + MsgBoxStyle.YesNo + MsgBoxStyle.Question, MsgBoxStyle), My.Application.Info.Title)
        If res = MsgBoxResult.Yes Then
            StartOrStopService(False)
        End If

    End Sub

    Private Sub cmdViewServices_Click(sender As Object, e As EventArgs) Handles cmdViewServices.Click
        Try
            ' The shell launches the console without waiting. Disposing the Process object does
            ' not close the launched window.
            Using p As New Process()
                p.StartInfo.FileName = "services.msc"
                p.StartInfo.Verb = "runas"
                p.StartInfo.UseShellExecute = True
                p.Start()
            End Using
        Catch ex As Exception
            ___BRDebug.ReportError("opening the services window", ex, True)
        End Try
    End Sub

    Private Async Sub CheckServiceAsync()
        ' Starts at -2, which matches neither a real status nor the -1 sentinel. The first pass
        ' therefore always redraws; for example, a first read of Stopped differs from -2 and
        ' triggers UpdateDisplay.
        Dim lastStatus As ServiceProcess.ServiceControllerStatus = -2
        Do
            Try
                svcService.Refresh()
                _serviceStatus = svcService.Status
            Catch ex As Exception
                ' Any failure to refresh or read the status, such as a service that does not
                ' exist, is recorded as not installed.
                _serviceStatus = -1
            End Try
            If _serviceStatus <> lastStatus Then
                Try
                    ' UpdateDisplay changes controls, so it is run on the UI thread. Exceptions
                    ' are ignored, for example when the handle is gone during closing, and the
                    ' cancellation check below then ends the loop.
                    Invoke(Sub() UpdateDisplay())
                Catch ex As Exception
                End Try
            End If
            If _cancelationToken.IsCancellationRequested Then
                Exit Sub
            End If
            ' The status is remembered only after the redraw, so the next pass compares against
            ' what is now on screen.
            lastStatus = _serviceStatus
            Await Task.Delay(250)
        Loop
    End Sub

End Class
