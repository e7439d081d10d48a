' Supervises one recording log. It launches a separate recorder process for the log's ID, keeps
' that process running while a run is requested, and shuts it down or kills it when a stop is
' requested. A half-second timer (TimerTick) compares RequestedState with whether the process is
' alive, and then relaunches, requests hardware states, sends a shutdown, or settles the state.
' RecorderExited records each exit and can pause relaunches after a burst of crashes. The same
' object is the singleton WCF service for a console UI: the console changes RequestedState and
' receives state, messages, metadata, segments and hardware updates through its callback channel.
' Nothing runs until Initialise is called, and Terminate or Dispose tear down the timers and
' hosts.
Imports Microsoft.Win32
Imports System.IO
Imports System.Net.Sockets
Imports System.ServiceModel.Description
Imports System.Threading
Imports GaldeLio.MLCore5
Imports System.ServiceModel
Imports System.ServiceModel.Channels

''' <summary>
''' InstanceContextMode.Single is required because OpenUIServer hands this existing instance to
''' ServiceHost. Reentrant concurrency lets an operation call back into the console while it is
''' still in progress. UseSynchronizationContext False keeps calls off any captured UI context.
''' </summary>
<ServiceBehavior(UseSynchronizationContext:=False, InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Reentrant, AutomaticSessionShutdown:=True, MaxItemsInObjectGraph:=Integer.MaxValue)>
Public Class RuntimeStream
    Implements IServiceUiEndpoint, IDisposable

    ''' <summary>
    ''' Hosts the recorder-facing pipe server and creates recorder clients. Its events drive State,
    ''' metadata, segment and hardware updates.
    ''' </summary>
    Private WithEvents mCommunicationsManager As CommsManager
    ''' <summary>
    ''' Console-facing host. OpenUIServer rebuilds it from scratch, both at start-up and from
    ''' mHostUIServer_Faulted after a fault.
    ''' </summary>
    Private WithEvents mHostUIServer As ServiceHost
    ''' <summary>
    ''' Callback channel captured in Open. It is used only while mbUIConnected is True, and most
    ''' pushes clear that flag on failure, so later pushes are skipped until the console calls Open
    ''' again.
    ''' </summary>
    Private mUIServerCallback As IUiCallbackEndpoint
    ''' <summary>
    ''' Binding without security, reused by every host that OpenUIServer builds.
    ''' </summary>
    Private mBinding As New NetTcpBinding(SecurityMode.None)
    ''' <summary>
    ''' Counts failed reopen attempts made by the Faulted handler, which stops trying at 10.
    ''' </summary>
    Private mOpenRetries As Integer = 0
    ''' <summary>
    ''' Client to the running recorder, reused by OpenRecorderConnection while its channel is
    ''' Opened.
    ''' </summary>
    Private mRecorderConnection As IRecorderEndpoint
    Private mbUIConnected As Boolean

    Property RootDirectory As String = ""
    Property Autostart As Boolean = True
    Public Property Name As String = ""
    ''' <summary>
    ''' What the console or service asked for. mState follows the actual process, and TimerTick
    ''' works to bring the two into agreement.
    ''' </summary>
    Property RequestedState As LogState = LogState.Stopped

    Property Type As LoggingAudioFormat.StreamType

    ''' <summary>
    ''' Launch limit before launches are held back. It is read from settings in the constructor and
    ''' stays 10 if the read fails.
    ''' </summary>
    Private mConsoleRestartAttempts As Integer = 10
    ''' <summary>
    ''' Pause length in seconds after a crash burst. RecorderExited converts it into ticks of
    ''' mTimer.
    ''' </summary>
    Private mConsoleRestartDelay As Integer = 10

    Private mLogID As Integer

    Private mState As LogState

    Private mConsolePath As String = String.Empty
    ''' <summary>
    ''' The recorder process currently supervised. It is set by LaunchRecorderInstance or adopted by
    ''' IsRecorderRunning, and set to Nothing in RecorderExited.
    ''' </summary>
    Private WithEvents mConsoleProcess As Process

    Private mTimer As System.Timers.Timer
    Private mCheckAliveTimer As System.Timers.Timer

    ''' <summary>
    ''' Id of the process last launched. CheckAliveTimerTick resets the launch count only if the
    ''' live process still has this Id.
    ''' </summary>
    Private mLastProcessID As Integer
    Private mConnStr As String

    ''' <summary>
    ''' Countdown lowered once per TimerTick while launches are held back.
    ''' </summary>
    Private mReLaunchDelayTicks As Integer
    ''' <summary>
    ''' Launches since the last reset, compared with mConsoleRestartAttempts before each relaunch.
    ''' </summary>
    Private mReLaunchAttempts As Integer
    Private mLastExitTime As Date
    ''' <summary>
    ''' Times of at most the last ten exits. Ten exits within 120 seconds trigger a launch pause.
    ''' </summary>
    Private mExitTimes As Queue(Of Date)

    ''' <summary>
    ''' Set by RecorderExited after a crash burst. It blocks relaunches until the countdown in
    ''' TimerTick runs out.
    ''' </summary>
    Private mbLaunchPause As Boolean

    ''' <summary>
    ''' When a stop began. TimerTick kills the process once more than 20 seconds have passed since
    ''' this time. Nothing means no countdown is running.
    ''' </summary>
    Private mStopRequestTime As Date?
    ''' <summary>
    ''' Ensures Shutdown is sent to the recorder only once per launch. It also suppresses the
    ''' unexpected-exit email.
    ''' </summary>
    Private mbShutdownMsgSent As Boolean

    Private mUserMessages As List(Of String)

    Private mCurrentMetadata As String = ""

    ''' <summary>
    ''' Marks an exit that followed a Shutdown sent by TimerTick, so RecorderExited does not treat
    ''' it as a crash.
    ''' </summary>
    Private mForcedShutdown As Boolean

    ''' <summary>
    ''' Stays False until the first exit, so the initial launch is not counted in mRestartCount.
    ''' </summary>
    Private mbRestartsEnabled As Boolean = False
    Private mRestartCount As Integer = 0
    ''' <summary>
    ''' Set only when IsRecorderRunning adopts an already-running process. GetExtendedInfo reports
    ''' it as stored.
    ''' </summary>
    Private mProcessCPUTime As TimeSpan
    Private mLastSegmentTime As Date

    ''' <summary>
    ''' Passed to the recorder as the /CS= argument.
    ''' </summary>
    Private mRecordCacheSizeMs As Integer

    Private mRecorderStartTime As Date
    ''' <summary>
    ''' Run length measured at exit and sent with the LogStopped metric.
    ''' </summary>
    Private mRecorderAge As TimeSpan

    ''' <summary>
    ''' Set by the console or when the recorder connects. TimerTick clears it only after the request
    ''' reaches the recorder, so it retries on each tick until the request succeeds.
    ''' </summary>
    Private mbRequestHardwareStates As Boolean

    ''' <summary>
    ''' Stores the settings and builds the binding and both timers. No process is launched and no
    ''' host is opened here; Initialise does that.
    ''' </summary>
    Public Sub New(ByVal connStr As String, ByRef logID As Integer, ByRef Name As String, ByVal RootDir As String, ByVal streamType As LoggingAudioFormat.StreamType, ByRef recordCacheSizeMs As Integer)
        ___BRDebug.EnterMethod(DebugMode.Normal)
        mConnStr = connStr
        mRecordCacheSizeMs = recordCacheSizeMs

        Me.Name = Name
        Me.Type = streamType
        Me.mLogID = logID
        Me.RootDirectory = RootDir

        ' Adds a trailing separator, so "C:\Logs" becomes "C:\Logs\". Segment paths are made
        ' relative to this folder and the file log is written there.
        If Not RootDirectory.EndsWith(Path.DirectorySeparatorChar) Then
            RootDirectory += Path.DirectorySeparatorChar
        End If

        Me.RequestedState = LogState.Stopped
        Me.State = LogState.Stopped

        ' The longest timeouts keep an idle console session from being dropped.
        mBinding.ReceiveTimeout = TimeSpan.MaxValue
        mBinding.SendTimeout = CommsManager.MaxSendTimeout
        mBinding.CloseTimeout = TimeSpan.FromSeconds(5)
        mBinding.OpenTimeout = TimeSpan.FromSeconds(5)
        ' Messages above 2 MB, in either direction of the console channel, are rejected by WCF.
        mBinding.MaxBufferSize = ByteValues.Megabytes(2)
        mBinding.MaxReceivedMessageSize = ByteValues.Megabytes(2)

        mExitTimes = New Queue(Of Date)

        mTimer = New System.Timers.Timer()
        ' 500 ms. RecorderExited divides 1000 by this interval to get ticks per second, so the
        ' pause length stays correct if the interval changes.
        mTimer.Interval = 1000 / 2
        ' Each tick starts the timer again when it ends, so no two ticks run at once.
        mTimer.AutoReset = False
        AddHandler mTimer.Elapsed, AddressOf TimerTick

        mCheckAliveTimer = New System.Timers.Timer()
        ' Fires 5 seconds after it starts. Its handler stops it on that first tick, so each launch
        ' gets a single check.
        mCheckAliveTimer.Interval = 5000
        AddHandler mCheckAliveTimer.Elapsed, AddressOf CheckAliveTimerTick

        mUserMessages = New List(Of String)

        mStopRequestTime = Nothing

        ResetLaunchCounts()

        ' If the database cannot be reached, both settings keep their default of 10. Otherwise
        ' they pass through ToRange with bounds 10 to 30 for attempts and 10 to 120 for the pause.
        Try
            Using connection As New SqlClient.SqlConnection(mConnStr)
                connection.Open()
                mConsoleRestartAttempts = ToRange(DatabaseFn.ReadSettingFromDatabase(Of Integer)(connection, "Runtime.RecorderStartAttempts", 10, True), 10, 30)
                mConsoleRestartDelay = ToRange(DatabaseFn.ReadSettingFromDatabase(Of Integer)(connection, "Runtime.RecorderStartPause", 10, True), 10, 120)
            End Using
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Closes the console callback channel, aborts it if a graceful close throws, and disposes it
    ''' in every case. Clearing the flag stops further pushes.
    ''' </summary>
    Friend Sub Close()
        If mbUIConnected Then
            Try
                DirectCast(mUIServerCallback, ICommunicationObject).Close()
            Catch ex As Exception
                DirectCast(mUIServerCallback, ICommunicationObject).Abort()
            Finally
                TryCast(mUIServerCallback, IDisposable)?.Dispose()
            End Try
            mbUIConnected = False
        End If
    End Sub

    ''' <summary>
    ''' Tells the connected console that the service is stopping.
    ''' </summary>
    Friend Sub ServiceStopping()
        If mbUIConnected Then
            Try
                ' Any failure is swallowed so the stop sequence carries on.
                mUIServerCallback.ServiceStopping()
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub IServiceUiEndpoint_Close() Implements IServiceUiEndpoint.Close
        Close()
    End Sub

    Private Sub Connect() Implements IServiceUiEndpoint.Connect

    End Sub

    Private Sub Disconnect() Implements IServiceUiEndpoint.Disconnect

    End Sub

    Public Sub GetHardwareStates() Implements IServiceUiEndpoint.GetHardwareStates
        ' Only flags the request. TimerTick sends it on its next pass while the recorder is
        ' running.
        mbRequestHardwareStates = True
    End Sub

    ''' <summary>
    ''' Called by the console to subscribe. The callback channel of this call becomes the target of
    ''' every later push. The return value is always 0.
    ''' </summary>
    Private Function Open() As Integer Implements IServiceUiEndpoint.Open
        mUIServerCallback = OperationContext.Current.GetCallbackChannel(Of IUiCallbackEndpoint)
        mbUIConnected = True
        Return 0
    End Function

    Private Sub DisableLogger() Implements IServiceUiEndpoint.DisableLog
        ' Only changes the request, without writing the database. TimerTick then sends Shutdown
        ' and sets mStopRequestTime once the message is sent.
        RequestedState = LogState.Stopped
    End Sub

    ''' <summary>
    ''' Returns name/value pairs for the console. With no live process, each metric reads as
    ''' unavailable. Otherwise values come from the Process object, plus the native
    ''' GetProcessIoCounters call for I/O totals, which shows "-" when that call fails.
    ''' </summary>
    Private Function GetExtendedInfo() As List(Of Tuple(Of String, String)) Implements IServiceUiEndpoint.GetExtendedInfo
        Dim outs As Func(Of String, String, Tuple(Of String, String)) = Function(itemName, itemValue) New Tuple(Of String, String)(itemName, itemValue)
        Dim unavailable = "This information is unavailable because the recorder is not currently running"
        Dim info = New List(Of Tuple(Of String, String))

        With info
            If mConsoleProcess Is Nothing OrElse mConsoleProcess.HasExited Then
                .Add(outs("Memory", unavailable))
                .Add(outs("Process restarts", unavailable))
                .Add(outs("Start Time", unavailable))
                .Add(outs("Up Time", unavailable))
                .Add(outs("Total CPU Time", unavailable))
                .Add(outs("I/O Write Bytes", unavailable))
                .Add(outs("I/O Read Bytes", unavailable))
                .Add(outs("Handles", unavailable))
                .Add(outs("Threads", unavailable))
                .Add(outs("Process ID", unavailable))
            Else
                .Add(outs("Memory", ByteFormatter.FormatBytes(mConsoleProcess.WorkingSet64)))
                .Add(outs("Process restarts", mRestartCount.ToString))
                .Add(outs("Start Time", mConsoleProcess.StartTime.ToString))
                .Add(outs("Up Time", (System.DateTime.Now - mConsoleProcess.StartTime).ToString))
                .Add(outs("Total CPU Time", mProcessCPUTime.ToString))

                Dim localIO As New IO_COUNTERS()
                If NativeMethods.GetProcessIoCounters(mConsoleProcess.Handle, localIO) Then
                    .Add(outs("I/O Write Bytes", ByteFormatter.FormatBytes(localIO.WriteTransferCount)))
                    .Add(outs("I/O Read Bytes", ByteFormatter.FormatBytes(localIO.ReadTransferCount)))
                Else
                    .Add(outs("I/O Write Bytes", "-"))
                    .Add(outs("I/O Read Bytes", "-"))
                End If

                .Add(outs("Handles", mConsoleProcess.HandleCount.ToString))
                .Add(outs("Threads", mConsoleProcess.Threads.Count.ToString))
                .Add(outs("Process ID", mConsoleProcess.Id.ToString))
                .Add(outs("Log ID", Me.mLogID.ToString))
            End If
        End With

        Return info
    End Function

    ''' <summary>
    ''' Names of the entries GetExtendedInfo produces, in the same order.
    ''' </summary>
    Private Function GetExtendedInfoNames() As List(Of String) Implements IServiceUiEndpoint.GetExtendedInfoNames
        Dim info = New List(Of String)()
        info.Add("Memory")
        info.Add("Process restarts")
        info.Add("Start Time")
        info.Add("Up Time")
        info.Add("Total CPU Time")
        info.Add("I/O Write Bytes")
        info.Add("I/O Read Bytes")
        info.Add("Handles")
        info.Add("Threads")
        info.Add("Process ID")
        info.Add("Log ID")
        Return info
    End Function

    ''' <summary>
    ''' Combines the actual state with the requested one. Running with a Stopped request reports
    ''' StopPending, and Stopped with a Running request reports StartPending. Running with a Running
    ''' request reports Running, and any other state is passed through.
    ''' </summary>
    Private Function GetLogState() As Integer Implements IServiceUiEndpoint.GetLogState
        Select Case mState
            Case Is = LogState.Running
                If RequestedState = LogState.Stopped Then
                    Return LogState.StopPending
                Else
                    Return LogState.Running
                End If
            Case Is = LogState.Stopped
                If RequestedState = LogState.Running Then
                    Return LogState.StartPending
                Else
                    Return LogState.Stopped
                End If
            Case Else
                Return mState
        End Select
    End Function

    Private Function GetMessages() As List(Of String) Implements IServiceUiEndpoint.GetMessages
        ' The list holds at most 200 entries, because AddMessage trims it, and is emptied each
        ' time the recorder exits.
        Return mUserMessages
    End Function

    Private Function GetMetadata() As String Implements IServiceUiEndpoint.GetMetadata
        Return mCurrentMetadata
    End Function

    Private Sub LogSettingsChanged() Implements IServiceUiEndpoint.LogSettingsChanged
    End Sub

    Private Function Ping() As Boolean Implements IServiceUiEndpoint.Ping
        ' Lets the console test the channel; reaching this line is the answer.
        Return True
    End Function

    Private Sub StartLogger() Implements IServiceUiEndpoint.StartLog
        ' Sets the request that makes TimerTick launch the recorder. The database row is updated
        ' without waiting for the result.
        RequestedState = LogState.Running
        SQLDatabase.FireAndForget(mConnStr, "USE MyriadLogging;UPDATE [Log] SET [RequestedState] = " & LogState.Running & " WHERE ID=" & Me.mLogID)
    End Sub

    Private Sub StopLogger(Username As String) Implements IServiceUiEndpoint.StopLog
        ' Logs who stopped the recorder, sets the time that starts TimerTick's 20-second kill
        ' countdown, and persists the request.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        RequestedState = LogState.Stopped
        mStopRequestTime = Now

        Dim msg As String = Date.Now.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS) & " Recorder stopped in UI by user " & Username.ToUpper
        AddMessage(msg)

        SQLDatabase.FireAndForget(mConnStr, "USE MyriadLogging;UPDATE [Log] SET [RequestedState] = " & LogState.Stopped & " WHERE ID=" & Me.mLogID)
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Private Sub mHostUIServer_Faulted(sender As Object, e As EventArgs) Handles mHostUIServer.Faulted
        ___BRDebug.EnterMethod()
        Try
            ' The faulted host cannot be reused, so it is aborted before a new one is built.
            mHostUIServer.Abort()
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ' Allows up to 10 failed reopen attempts; each successful reopen gives its count back.
        If mOpenRetries < 10 Then
            ' Counted before the attempt: a host that fails to open faults, which brings it back
            ' here before OpenUIServer returns. An attempt that opens the host is not counted.
            mOpenRetries += 1
            Try
                If OpenUIServer() Then mOpenRetries -= 1
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.Normal, ex)
            End Try
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub OpenCommunications()
        ' Opens the recorder-facing pipe server keyed by log ID, then the console host. It is
        ' called once, from Initialise.
        ___BRDebug.EnterMethod()
        mCommunicationsManager = New CommsManager

        AppendLogMessageToFileLog(Date.Now, RootDirectory, "Opening service recorder communications")
        mCommunicationsManager.OpenRuntimeRecorderServer("net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeRecorder_" & Me.mLogID)
        Call OpenUIServer()
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub CloseCommunications()
        ___BRDebug.EnterMethod()
        ' Closes both servers. A failure closing the recorder server is ignored so the console
        ' host still gets closed.
        AppendLogMessageToFileLog(Date.Now, RootDirectory, "Closing service recorder communications")

        If mCommunicationsManager IsNot Nothing Then
            Try
                mCommunicationsManager.CloseRuntimeRecorderServer()
            Catch ex As Exception
            End Try
        End If

        Call CloseUIServer()
        ___BRDebug.ExitMethod()
    End Sub

    Private Function OpenUIServer() As Boolean
        ' Builds a new host for this instance and returns False, after logging, on any failure. A
        ' host that fails can also raise Faulted, which calls this method again.
        ___BRDebug.EnterMethod()
        Dim result As Boolean
        Try
            ' The console address is a TCP address derived from a pipe name keyed by log ID.
            Dim uiUrl As String = CommsManager.GetTcpAddress("net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeUI_" & Me.mLogID)
            ' Each log gets its own address, keyed by log ID, so several streams can be
            ' hosted side by side.
            mHostUIServer = New ServiceHost(Me, {New Uri(uiUrl)})
            mHostUIServer.AddServiceEndpoint(GetType(IServiceUiEndpoint), CommsManager.WithoutTransactionFlow(mBinding), uiUrl)
            mHostUIServer.Open()
            result = True

        Catch ex As Exception
            result = False
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        ___BRDebug.ExitMethod()
        Return result
    End Function

    Private Sub CloseUIServer()
        ' Attempts a graceful close, aborts if that throws, and disposes the host in every case.
        ___BRDebug.EnterMethod()
        Try
            mHostUIServer.Close()
        Catch ex As Exception
            mHostUIServer.Abort()
        Finally
            TryCast(mHostUIServer, IDisposable)?.Dispose()
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    Private Function OpenRecorderConnection() As Boolean
        ' Reuses the existing client while its channel is Opened; otherwise it asks CommsManager
        ' for a new one. Returns False when no client could be obtained, and TimerTick then
        ' retries on a later tick.
        If Me.mRecorderConnection IsNot Nothing Then
            If DirectCast(mRecorderConnection, ICommunicationObject).State = CommunicationState.Opened Then Return True
        End If

        If mCommunicationsManager Is Nothing Then mCommunicationsManager = New CommsManager

        Return mCommunicationsManager.GetRuntimeToRecorderClient(mLogID, mRecorderConnection)
    End Function

    Private Sub mCommunicationsManager_RuntimeRecorder_OnConnect() Handles mCommunicationsManager.RuntimeRecorder_OnConnect
        ' The recorder has connected to the pipe server, so the log counts as running.
        State = LogState.Running

        'Need to get Hardware States
        mbRequestHardwareStates = True

    End Sub

    Private Sub mCommunicationsManager_RuntimeRecorder_OnDisconnect() Handles mCommunicationsManager.RuntimeRecorder_OnDisconnect
        ' Marks the log stopped when the recorder drops its connection; this also ends a waiting
        ' Stop call.
        State = LogState.Stopped
    End Sub

    Private Sub mCommunicationsManager_RuntimeRecorder_OnHardwareEvents(sender As Object, e As GenericEventArgs(Of Tuple(Of Date, HardwareServiceCore5.HardwareEventArgs))) Handles mCommunicationsManager.RuntimeRecorder_OnHardwareEvents
        ' Forwards hardware events to the console. A failed push marks the console as
        ' disconnected.
        If mbUIConnected Then
            Try
                mUIServerCallback.HardwareEvents(e)
            Catch ex As Exception
                mbUIConnected = False
            End Try
        End If
    End Sub

    Private Sub mCommunicationsManager_RuntimeRecorder_OnMetadataChanged(sender As Object, e As GenericEventArgs(Of String)) Handles mCommunicationsManager.RuntimeRecorder_OnMetadataChanged
        ' Keeps the latest metadata so GetMetadata can serve a console that connects later, then
        ' pushes the change to a console that is already connected.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Console.WriteLine("Log " & Name & " metadata changed: " & e.Data)
        mCurrentMetadata = e.Data
        ___BRDebug.Append("Recorder metadata is now: " & mCurrentMetadata)
        If mbUIConnected Then
            Try
                mUIServerCallback.MetadataChanged(mCurrentMetadata)
            Catch ex As Exception
                mbUIConnected = False
            End Try
        End If
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Private Sub mCommunicationsManager_RuntimeRecorder_OnNewSegmentRecorded(sender As Object, e As GenericEventArgs(Of String)) Handles mCommunicationsManager.RuntimeRecorder_OnNewSegmentRecorded
        ' Records when the newest segment arrived and logs its path relative to RootDirectory. The
        ' message is kept without the NewMessage push and goes out through NewSegment instead, so
        ' the console receives it only once.
        Console.WriteLine("New Segment: " & e.Data)
        mLastSegmentTime = Date.Now
        Dim msg As String = Now.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS) & " recorded " & RelativePathFromSegmentPath(RootDirectory, e.Data)
        AddMessage(msg, False)
        If mbUIConnected Then
            Try
                mUIServerCallback.NewSegment(msg)
            Catch ex As Exception
                mbUIConnected = False
            End Try
        End If
    End Sub

    Private Sub mCommunicationsManager_RuntimeRecorder_OnRecorderEvent(sender As Object, e As GenericEventArgs(Of Tuple(Of Date, String))) Handles mCommunicationsManager.RuntimeRecorder_OnRecorderEvent
        ' Uses the time stamp supplied with the recorder event, not the time the event was
        ' received here.
        Dim msg As String = e.Data.Item1.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS) & " " & e.Data.Item2
        AddMessage(msg)
    End Sub

    Public Sub Initialise()
        ' Must run before the log can record, because only mTimer launches the recorder.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        OpenCommunications()
        mTimer.Start()
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Public Sub Start()
        ' Sets the request and sets State from an immediate check, so a recorder still running
        ' from before is adopted as Running. The launch itself happens in TimerTick.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        RequestedState = LogState.Running

        If IsRecorderRunning() Then
            State = LogState.Running
        Else
            State = LogState.Stopped
        End If

        SQLDatabase.FireAndForget(mConnStr, "USE MyriadLogging;UPDATE [Log] SET [RequestedState] = " & LogState.Running & " WHERE ID=" & Me.mLogID)
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Public Sub [Stop]()
        ' Blocks, polling each second, until State becomes Stopped through RecorderExited, the
        ' disconnect event or TimerTick. Meanwhile TimerTick sends Shutdown and kills the process
        ' after 20 seconds.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        RequestedState = LogState.Stopped
        ' Starts the kill countdown in TimerTick, as StopLogger does.
        mStopRequestTime = Now
        While Me.State <> LogState.Stopped
            Thread.Sleep(1000)
        End While

        SQLDatabase.FireAndForget(mConnStr, "USE MyriadLogging;UPDATE [Log] SET [RequestedState] = " & LogState.Stopped & " WHERE ID=" & Me.mLogID)
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Public Sub Terminate()
        ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Stops the recorder first, while the communication channels are still open, and only then
        ' stops the timers and closes the servers.
        If Me.State <> LogState.Stopped Then
            'firstly we need to tell it to stop... so the last file can be closed.
            Me.Stop()
        End If

        mTimer.Stop()
        mCheckAliveTimer.Stop()
        CloseCommunications()
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    Public ReadOnly Property IsRunning() As Boolean
        Get
            ' True only when a recorder process for this log is alive and a run is still
            ' requested.
            Return IsRecorderRunning() AndAlso (RequestedState = LogState.Running)
        End Get
    End Property

    Private Sub CheckAliveTimerTick(ByVal sender As Object, _
                                    ByVal e As System.Timers.ElapsedEventArgs)
        ' Five seconds after a launch, if the same process is still alive, the launch count goes
        ' back to 0, so a recorder that survives that long uses up no attempts. A process that
        ' dies sooner keeps its count.
        Me.mCheckAliveTimer.Stop()
        Try
            If Not mConsoleProcess Is Nothing AndAlso Not mConsoleProcess.HasExited Then
                If Me.mLastProcessID = Me.mConsoleProcess.Id Then
                    Me.ResetLaunchCounts()
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ResetLaunchCounts()
        Me.mReLaunchAttempts = 0
    End Sub
    Private Sub LaunchRecorderInstance()
        ' Starts the recorder for this log unless one is already running. The executable path is
        ' resolved in this order: the cached path, the folder of this assembly, then the
        ' ConsolePath registry value. If none of these exists, State stays Stopped and nothing is
        ' started.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        If IsRecorderRunning() Then
            Me.State = LogState.Running
            ___BRDebug.ExitMethod(DebugMode.Detailed, "Recorder is running")
            Return
        End If

        If Not ___BRGeneral.CheckFileExists(Me.mConsolePath) Then
            'the registry value is frequently empty or inaccurate, so ignore the reg value and assume the recorder instance is at the same folder as this executing assembly
            Me.mConsolePath = My.Application.Info.DirectoryPath
            If Not Me.mConsolePath.EndsWith(Path.DirectorySeparatorChar) Then Me.mConsolePath &= Path.DirectorySeparatorChar
            Me.mConsolePath &= "MLRecorderInstance5.exe"

            If Not ___BRGeneral.CheckFileExists(Me.mConsolePath) Then
                Using serverKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server", False)
                    If serverKey Is Nothing Then
                        Me.State = LogState.Stopped
                        ___BRDebug.Append("Failed to read ConsolePath from registry")
                        Return
                    Else
                        Me.mConsolePath = serverKey.GetValue("ConsolePath", "") & "MLRecorderInstance5.exe"
                        If Not ___BRGeneral.CheckFileExists(Me.mConsolePath) Then
                            Me.State = LogState.Stopped
                            ___BRDebug.ExitMethod(DebugMode.Normal)
                            Return
                        End If
                    End If
                End Using
            End If
        End If

        ' Detaching Exited before disposal stops the old process object from calling
        ' RecorderExited after it has been replaced.
        If Not Me.mConsoleProcess Is Nothing Then
            RemoveHandler Me.mConsoleProcess.Exited, AddressOf RecorderExited
            Try
                Me.mConsoleProcess.Dispose()
            Catch ex As Exception
            End Try
        End If
        Me.mConsoleProcess = New Process
        Dim con As ProcessStartInfo
        ' Without this, Exited is never raised and RecorderExited would not run.
        Me.mConsoleProcess.EnableRaisingEvents = True
        AddHandler Me.mConsoleProcess.Exited, AddressOf RecorderExited

        con = Me.mConsoleProcess.StartInfo
        con.FileName = Me.mConsolePath
        ' For log 7 with a 5000 ms cache, this gives "/LR=7 /CS=5000". IsRecorderRunning finds the
        ' process again by its /LR= switch.
        con.Arguments = "/LR=" & Me.mLogID & " /CS=" & Me.mRecordCacheSizeMs

        con.UseShellExecute = False
        con.ErrorDialog = False
        con.RedirectStandardError = False
        con.RedirectStandardInput = False
        con.RedirectStandardOutput = False
        con.WindowStyle = ProcessWindowStyle.Normal

        'before the log starts, track the number of log starts
        TrackLogStarted()

        Try
            Me.mConsoleProcess.Start()
            ' A successful start clears the per-launch flags and the kill countdown, so a stop
            ' request made before this launch cannot kill the new process.
            Me.mRecorderStartTime = Now
            Me.State = LogState.Running
            Me.mLastProcessID = Me.mConsoleProcess.Id
            Me.mReLaunchAttempts += 1
            Me.mLastSegmentTime = Date.Now
            Me.mbLaunchPause = False
            Me.mbShutdownMsgSent = False
            Me.mForcedShutdown = False
            Me.mStopRequestTime = Nothing
            ' mbRestartsEnabled becomes True in RecorderExited, so only launches after an exit
            ' count as restarts.
            If mbRestartsEnabled Then Me.mRestartCount += 1

            'Start checking this periodically
            If Not mCheckAliveTimer.Enabled Then mCheckAliveTimer.Start()
        Catch ex As Exception
            ' Clearing the Id keeps CheckAliveTimerTick from matching a failed launch.
            Me.mLastProcessID = 0
            ___BRDebug.Append("Exception starting recorder process: " & ex.Message)
            Me.State = LogState.Stopped
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Returns True at once when the tracked process is alive. Otherwise it looks up running
    ''' processes by executable name and reads each command line through WMI to find one started for
    ''' this log ID. A match is adopted as mConsoleProcess with Exited wired up, so a recorder left
    ''' running from earlier is supervised rather than launched a second time.
    ''' </summary>
    Private Function IsRecorderRunning() As Boolean
        Dim ret As Boolean
        If Me.mConsoleProcess IsNot Nothing Then
            Try
                If Not Me.mConsoleProcess.HasExited Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        End If

        ret = False
        Dim recorderProcesses As List(Of Process) = Nothing
        Try
            ' The name lookup receives the lower-cased file name without its extension.
            recorderProcesses = WMIHelper.GetProcessesByName("MLRecorderInstance5.exe".ToLower.Replace(".exe", "")).ToList
            If recorderProcesses.Count = 0 Then Return False
            Using pWMI As New WMIHelper
                Dim query As String
                For j As Integer = 0 To recorderProcesses.Count - 1
                    query = "SELECT CommandLine FROM Win32_Process WHERE ProcessId = " & recorderProcesses(j).Id
                    For Each wmiObject In pWMI.Search(query)
                        If Not wmiObject("CommandLine") Is Nothing Then
                            If wmiObject("CommandLine").ToString.ToUpper & " " Like ("*/LR=" & mLogID & " *") Then
                                Me.mConsoleProcess = recorderProcesses(j)
                                Me.mConsoleProcess.EnableRaisingEvents = True
                                AddHandler Me.mConsoleProcess.Exited, AddressOf Me.RecorderExited
                                ret = True
                                mProcessCPUTime = mConsoleProcess.TotalProcessorTime
                                ' Removed from the list so the Finally block does not dispose the
                                ' process that was just adopted.
                                recorderProcesses.RemoveAt(j)
                                Return ret
                            End If
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
        Finally
            ' Disposes the remaining Process objects from the lookup, including all of them when
            ' no match was found.
            If recorderProcesses IsNot Nothing Then
                For Each recorderProcess As Process In recorderProcesses
                    recorderProcess?.Dispose()
                    recorderProcess = Nothing
                Next
            End If
        End Try
        Return ret
    End Function

    Private Sub TrackLogStarted()
        ' Counted before each launch attempt, including attempts whose start then fails.
        TrackingClass.AppMetrics.TrackEvent("LogStarted")
    End Sub

    Private Sub TrackLogStopped()
        Dim properties As New Dictionary(Of String, Double)
        ' Sends the run length in milliseconds as measured in RecorderExited.
        properties.Add("age", mRecorderAge.TotalMilliseconds)
        TrackingClass.AppMetrics.TrackEvent("LogStopped", Nothing, properties)
    End Sub

    Private Sub RecorderExited(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Runs on the process's Exited event. It measures the run's age, reads the exit code,
        ' releases the process, marks the log Stopped and enables restart counting. It then
        ' updates the crash-burst window, may send an alert email, and tells the console.
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim terminationCode As Integer = 0

        ' Both times are converted to UTC so that a clock change to or from daylight saving during
        ' the run does not distort the age.
        mRecorderAge = Date.Now.ToUniversalTime - mRecorderStartTime.ToUniversalTime

        ___BRDebug.Append2(DebugMode.Detailed, "Tracking Log Stopped")
        TrackLogStopped()

        Try
            ' If the exit code cannot be read, 1223 is used instead, and the email test below
            ' skips that value just as it skips 0.
            terminationCode = Me.mConsoleProcess.ExitCode
        Catch ex As Exception
            'failed to collect the exit code
            terminationCode = 1223
        End Try

        ___BRDebug.Append2(DebugMode.Detailed, "Removing Exited handler")
        ' After this, mConsoleProcess is Nothing, so the next TimerTick sees no live process and
        ' relaunches if a run is requested.
        RemoveHandler Me.mConsoleProcess.Exited, AddressOf RecorderExited
        Me.mConsoleProcess?.Dispose()
        Me.mConsoleProcess = Nothing
        Me.State = LogState.Stopped
        Me.mCheckAliveTimer?.Stop()
        Me.mLastExitTime = Now
        Me.mbRestartsEnabled = True

        ___BRDebug.Append2(DebugMode.Detailed, $"Enqueuing exit time, mExitTimes count {mExitTimes.Count}")
        ' The queue keeps the last 10 exit times; an 11th entry pushes out the oldest.
        Me.mExitTimes.Enqueue(Now)
        If Me.mExitTimes.Count > 10 Then
            Try
                Me.mExitTimes.Dequeue()
            Catch ex As Exception

            End Try
        End If
        ' Ten exits spanning 120 seconds or less start a pause. With the 10-second default and a
        ' 500 ms timer, mReLaunchDelayTicks becomes 10 × 2 = 20 ticks. The queue is cleared so the
        ' next burst is measured afresh.
        If Me.mExitTimes.Count = 10 Then
            If DateDiff(DateInterval.Second, Me.mExitTimes.ElementAtOrDefault(0), Me.mExitTimes.ElementAtOrDefault(9)) <= 120 Then
                'if we exit more than 10 times, within a 120 seconds, then
                'pause the recorder start-up for a while.
                Me.mReLaunchDelayTicks = Me.mConsoleRestartDelay * (1000 / Me.mTimer.Interval)
                Me.mExitTimes.Clear()
                Me.mbLaunchPause = True
            End If
        End If

        ' Emails only for an exit nobody asked for: a run is still requested, no Shutdown was
        ' sent, and the code is neither 0 nor 1223.
        If Me.RequestedState = LogState.Running Then
            ___BRDebug.Append2(DebugMode.Detailed, "Testing to send termination email")
            If Not mForcedShutdown AndAlso Not Me.mbShutdownMsgSent AndAlso terminationCode <> 0 AndAlso terminationCode <> 1223 Then
                'unexpected termination - code 1223:The operation was canceled by the user - is assumed for the ctrl c shutdown (most likely during deployment)
                ___BRDebug.Append2(DebugMode.Detailed, "Sending termination email")
                Dim sbBody As New System.Text.StringBuilder("Unexpected Recorder Termination<br/><br/>Exit Code:&nbsp;&nbsp;")
                ' Positive codes also get a description. Other codes are shown only as eight-digit
                ' hex, so -1 appears as 0xFFFFFFFF.
                If terminationCode > 0 Then
                    sbBody.Append("0x").Append(terminationCode.ToString("X8")).Append("<br/><br/>")
                    sbBody.Append("Exit Code description:&nbsp;&nbsp;")
                    sbBody.Append(GaldeLio.MLCore5.ClientRecorder.GetErrorDescription(terminationCode)).Append("<br/><br/>")
                Else
                    sbBody.Append("0x").Append(terminationCode.ToString("X8")).Append("<br/><br/>")
                End If

                ' The named settings govern whether the email is sent and how it is throttled. The
                ' log's ID and name are included in the email.
                Dim mail = New Email(mConnStr) With {
                    .Subject = "Unexpected Recorder Termination (" & Name & ")",
                    .EnabledSettingName = "Application.EnableEmail.RecorderExited",
                    .UseThrottling = True,
                    .ThrottleSettingName = "Application.EmailThrottle.RecorderExited",
                    .FrequencySettingName = "Application.EmailFrequency.RecorderExited",
                    .LastSentSettingName = "Email.LastSent.RecorderExited",
                    .EmailBody = sbBody.ToString(),
                    .EmailType = Email.EmailTypeEnum.RecorderNotRunning,
                    .SendToAdminList = True,
                    .LogId = ID,
                    .LogName = Name
                }
                mail.SendEmail()
            End If
        End If

        If mbUIConnected Then
            Try
                mUIServerCallback.NewMessage(Now.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS) & " The Recorder process has exited")
            Catch ex As Exception
            End Try
        End If

        ' Messages belong to a single recorder run, so they are dropped at each exit.
        Me.mUserMessages.Clear()
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub


    ''' <summary>
    ''' state property holds the activity state of the logger service; 1 = running, 0 = not running, 2 = unknown 
    ''' </summary>
    Public Property State() As LogState
        Get
            Return Me.mState
        End Get
        Set(ByVal value As LogState)
            ' Setting the same value does nothing. A real change is written to the file log and
            ' pushed to a connected console only while one is connected. Failures are ignored and
            ' leave mbUIConnected as it is.
            If value <> Me.mState Then
                Me.mState = value

                If mbUIConnected Then
                    Try
                        AppendLogMessageToFileLog(Date.Now, RootDirectory, "Log state changed to: " & mState.ToString)
                        mUIServerCallback.LogStateChanged(mState)
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handles restarting of recorder, if start requested, and it's dead...
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, _
                          ByVal e As System.Timers.ElapsedEventArgs)

        ' Each pass makes one liveness check and handles four cases. Running as wanted: send any
        ' pending hardware request. Stop wanted and the process alive: send Shutdown once, then
        ' kill after 20 seconds. Run wanted and no process: relaunch within the limits or count
        ' down a pause. Stop wanted and no process: settle State to Stopped.
        mTimer.Stop()
        Try
            Dim recorderAlive As Boolean = Me.IsRecorderRunning
            If Me.RequestedState = LogState.Running AndAlso recorderAlive AndAlso Me.State = LogState.Running Then
                If mbRequestHardwareStates Then
                    Try
                        If OpenRecorderConnection() Then
                            mRecorderConnection.GetHardwareStates()
                            mbRequestHardwareStates = False
                        End If
                    Catch ex As Exception

                    End Try

                End If

            ElseIf Me.RequestedState = LogState.Stopped AndAlso recorderAlive Then

                If Not mbShutdownMsgSent Then
                    ' Shutdown is sent only once. Marking the shutdown as forced keeps
                    ' RecorderExited from emailing, and resetting the stop time restarts the
                    ' 20-second wait from this moment.
                    If OpenRecorderConnection() Then
                        Try
                            mRecorderConnection.Shutdown()
                            mbShutdownMsgSent = True
                            mForcedShutdown = True
                            mStopRequestTime = Now
                        Catch ex As Exception

                        End Try

                    End If

                End If
                'but if it hangs (which I've seen it do lots of times in testing)
                If mStopRequestTime IsNot Nothing AndAlso DateDiff(DateInterval.Second, mStopRequestTime.Value, Now) > 20 Then
                    'kill it forcefully
                    Try
                        ' Runs once more than 20 seconds have passed, so a stop at second 0 leads
                        ' to a kill on the first tick after second 20.
                        Me.mConsoleProcess.Kill()
                    Catch ex As Exception
                    End Try
                End If

            ElseIf Me.RequestedState = LogState.Running AndAlso Not recorderAlive Then
                ' Launches while the launches since the last reset stay within
                ' mConsoleRestartAttempts and no pause is set. Otherwise each tick lowers
                ' mReLaunchDelayTicks, and once it drops below zero the count resets and the pause
                ' ends. With 20 ticks set by RecorderExited, that takes 21 ticks, about 10.5
                ' seconds.
                If (Me.mReLaunchAttempts <= Me.mConsoleRestartAttempts AndAlso Me.mReLaunchDelayTicks = 0 AndAlso Not Me.mbLaunchPause) Then
                    Me.LaunchRecorderInstance()
                ElseIf ((Me.mReLaunchAttempts <= Me.mConsoleRestartAttempts) And Not Me.mbLaunchPause) Then
                    Me.LaunchRecorderInstance()
                Else
                    Me.mReLaunchDelayTicks -= 1
                    If Me.mReLaunchDelayTicks < 0 Then
                        Me.ResetLaunchCounts()
                        Me.mbLaunchPause = False
                    End If
                End If

            ElseIf Me.RequestedState = LogState.Stopped AndAlso Not recorderAlive Then
                ' Covers an exit that RecorderExited did not report, such as an adopted process
                ' whose end was missed.
                Me.State = LogState.Stopped
            End If


        Catch ex As Exception
            ___BRDebug.Append("TimerTick : " & ex.Message & Environment.NewLine & ex.StackTrace)
        End Try

        ' Restarted after every pass, even one that threw, so supervision never stops while the
        ' object lives.
        mTimer.Start()


    End Sub

    ''' <summary>
    ''' ID property holds database id for this logger
    ''' </summary>
    Property ID() As Integer
        Get
            Return mLogID
        End Get
        Set(ByVal value As Integer)
            mLogID = value
        End Set
    End Property

    ''' <summary>
    ''' Writes the message to the file log, keeps it in the list, and pushes it to the console
    ''' unless SendToUI is False or the message ends with "Recorder Started". A failed push marks
    ''' the console as disconnected.
    ''' </summary>
    Friend Sub AddMessage(message As String, Optional ByRef SendToUI As Boolean = True)

        Call AppendLogMessageToFileLog(Date.Now, RootDirectory, message)


        mUserMessages.Add(message)

        'need to make sure we remove old messages in case this program runs for a long period of time and fills up the mem
        While (Me.mUserMessages.Count > 200)
            ' Oldest first: with 201 entries, entry 0 is removed and 200 remain.
            Me.mUserMessages.RemoveAt(0)
        End While


        If Not message.Trim.EndsWith("Recorder Started") AndAlso (SendToUI And mbUIConnected) Then 'avoid duplicate message in log 
            Try
                mUIServerCallback.NewMessage(message)
            Catch ex As Exception
                mbUIConnected = False
            End Try
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing the timers stops them and closes both servers. The Process object is disposed
        ' without killing the recorder; Terminate is the method that stops it.
        If Not Me.disposedValue Then
            If disposing Then
                If mTimer IsNot Nothing Then
                    mTimer.Dispose()
                End If

                If mCheckAliveTimer IsNot Nothing Then
                    mCheckAliveTimer.Dispose()
                End If

                CloseCommunications()

                mConsoleProcess?.Dispose()
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' There is no finalizer work to skip, but the call keeps the standard pattern intact for
        ' derived classes.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub mCommunicationsManager_RuntimeRecorder_OnHardwareStates(sender As Object, e As List(Of CurrentHardwareState)) Handles mCommunicationsManager.RuntimeRecorder_OnHardwareStates
        ' Forwards the states the recorder reports to the console. A failed push marks the console
        ' as disconnected.
        If mbUIConnected Then
            Try
                mUIServerCallback.HardwareStates(e)
            Catch ex As Exception
                mbUIConnected = False
            End Try
        End If
    End Sub
End Class
