' Keeps one stream's recorder running and keeps its companion servers in step with the settings
' stored in the database. StartRecorder builds, initialises and starts a ClientRecorder, recording
' each step that succeeds in mStartupState. StopRecorder reads those flags to undo only what
' succeeded. The settings checks reload the stream, compare it with the cached mStream, copy the
' changed fields and restart just the affected part: the recorder, silence detector, Now Playing,
' DAB, Twitter or EPG. The status timer restarts a recorder that has stopped producing segments,
' and it sets mExitEvent when that restart fails or memory passes RecorderMaxRamUse; hardware
' servers are pinged and reconnected with their event handlers re-attached.
#Region " Imports "

Imports System
Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common5.Logging
Imports GaldeLio.Common5.Config
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports GaldeLio.MLCore5
Imports GaldeLio.HardwareServiceCore5
Imports System.Timers
Imports System.Net
Imports GaldeLio.Common5

#End Region

Partial Module ModMain

#Region "Declarations"

#End Region

#Region "Event Handlers"

#End Region

    ''' <summary>
    ''' Returns True only when the recorder is started, or when it returns early because the process
    ''' is exiting or a start is already under way. Callers treat False as a failed start and arm a
    ''' retry; CheckLogMainSettingsChanged starts mRecorderTimer. The mStartingRecorder guard is a
    ''' plain Boolean flag, not a lock.
    ''' </summary>
    Private Function StartRecorder() As Boolean

        ' WaitOne(0) tests the exit event without blocking. Returning True here keeps callers from
        ' scheduling a retry while the process shuts down.
        If mExitEvent.WaitOne(0) Then Return True
        ' A start is already running, so report success rather than have this caller arm a second
        ' retry.
        If mStartingRecorder Then Return True

        mStartingRecorder = True

        ___BRDebug.EnterMethod(___BRDebug.DebugMode, "Initialising recorder")

        Try
            ' Both flags are reset first, so a failed start leaves StopRecorder with nothing to
            ' stop or terminate. VuTimerStarted is not reset here.
            mStartupState.RecorderInitialised = False
            mStartupState.RecorderStarted = False


            ' A new recorder replaces mRecorder on every attempt. The restart paths in this module
            ' call StopRecorder before coming here.
            mRecorder = New ClientRecorder(mStream.RootDirectory)
            Dim lngErrorCode = mRecorder.Initialise(mStream.ID,
                                                    mStream.StreamType,
                                                    mStream.DeviceIDOrURL,
                                                    LoggingAudioFormat.FileFormat.WAV,
                                                    mStream.AudioChannels,
                                                    CInt(mStream.ProductionFormat.Frequency),
                                                    mStream.Name,
                                                    mStream.RootDirectory,
                                                    mRecordCacheSizeMs)
            ' An error code of zero means success. Any other code is turned into text by
            ' ClientRecorder.GetErrorDescription for the log, console, service event and email.
            mStartupState.RecorderInitialised = (lngErrorCode = 0)
            If Not mStartupState.RecorderInitialised Then
                Dim msg = "Recorder failed to Initialise : " &
                           ClientRecorder.GetErrorDescription(lngErrorCode)
                ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
                WriteConsoleLine(msg, ConsoleColor.White)
                SendEventToService(msg)

                ' The email body is HTML built with &nbsp; and <br/>. The code is printed with
                ' Hex, so error code 255 appears as "Exit Code: 0xFF".
                Dim strBody As New StringBuilder("Exit Code:&nbsp;&nbsp;0x")
                strBody.Append(Hex(lngErrorCode)).Append("<br/><br/>")
                strBody.Append("Exit Code Description:&nbsp;&nbsp;").Append(ClientRecorder.GetErrorDescription(lngErrorCode)).Append("<br/><br/>")

                strBody.Append("Log Source:&nbsp;&nbsp;")

                Dim AudioDevName As String = ""
                If mStream.StreamType = LoggingAudioFormat.StreamType.DirectShow Then
                    ' Looks for the configured device ID among the current capture devices to get
                    ' a readable name. With zero devices the loop does not run, and the name stays
                    ' empty but is still appended.
                    For count = 0 To ClientRecorder.EnumerateCaptureDevices() - 1
                        If ClientRecorder.GetCaptureDeviceID(count) = mStream.DeviceIDOrURL Then
                            AudioDevName = ClientRecorder.GetDeviceName(count)
                            Exit For
                        End If
                    Next count
                    strBody.Append(String.Format("<Unknown Audio Device>&nbsp;&nbsp;{0}&nbsp;&nbsp;Check the device is plugged in and switched on.", AudioDevName))
                Else
                    strBody.Append(String.Format("Could not connect to {0}", mStream.DeviceIDOrURL))
                End If

                Dim strError As String = "Recorder Initialisation Failure (" & mStream.Name & ")"
                ' Whether this email is sent and how often is governed by the named settings,
                ' because UseThrottling is on. It goes to the admin list and is tagged with this
                ' stream's ID and name.
                Dim MyEmail As New Email(mstrConn)

                MyEmail.Subject = strError
                MyEmail.EnabledSettingName = "Application.EnableEmail.RecorderFailedToStart"
                MyEmail.UseThrottling = True
                MyEmail.ThrottleSettingName = "Application.EmailThrottle.RecorderFailedToStart"
                MyEmail.FrequencySettingName = "Application.EmailFrequency.RecorderFailedToStart"
                MyEmail.LastSentSettingName = "Email.LastSent.RecorderFailedToStart"
                MyEmail.EmailBody = strBody.ToString
                MyEmail.EmailType = Email.EmailTypeEnum.RecorderError
                MyEmail.SendToAdminList = True
                MyEmail.DefaultFrequency = 15
                MyEmail.LogId = mStream.ID
                MyEmail.LogName = mStream.Name
                MyEmail.SendEmail()

            End If

            ' Start is only tried after a successful Initialise. A failed Start is logged but,
            ' unlike a failed Initialise, sends no email or service event.
            If mStartupState.RecorderInitialised Then
                lngErrorCode = mRecorder.Start
                mStartupState.RecorderStarted = (lngErrorCode = 0)
                If Not mStartupState.RecorderStarted Then
                    Dim msg = "Failed to start Recorder: " & ClientRecorder.GetErrorDescription(lngErrorCode)
                    ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
                    WriteConsoleLine(msg, ConsoleColor.White)
                End If
            End If

            If mStartupState.RecorderStarted Then
                Try
                    ' A VU timer that fails to start is only written to the debug log. The
                    ' recorder still counts as started.
                    mVUTimer.Start()
                    mStartupState.VuTimerStarted = True
                Catch ex As Exception
                    ___BRDebug.Append("Error starting VU timer: " & ex.Message)
                End Try

                ' The no-segment check in CheckStatusesTimerTick compares against this time in
                ' UTC. Setting it here gives a fresh recorder its full two minutes before it is
                ' judged stalled.
                mLastSegmentTime = Now.ToUniversalTime

                ' The first status check after a start comes 70 s away instead of the usual 10 s,
                ' which gives the recorder time to produce its first segment.
                mCheckStatusesTimer.Interval = 70000

                Dim msg = "Recorder Started"
                ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, msg)
                WriteConsoleLine(msg, ConsoleColor.White)

                If mStream.EnableSilenceDetector Then
                    InitialiseSilenceDetector()
                End If

            End If
        Catch ex As Exception
            ' A start that throws, e.g. with the database unreachable, fails like any other, so the
            ' starting flag is cleared below and the callers retry.
            AppendException(DebugMode.Normal, ex)
        End Try

        mStartingRecorder = False

        ___BRDebug.ExitMethod()

        Return mStartupState.RecorderStarted

    End Function

    ''' <summary>
    ''' Undoes the start steps in reverse order: VU timer, then Stop, then Terminate. Each step runs
    ''' only if its startup flag is set. The flags are not cleared here; StartRecorder resets them.
    ''' The silence detector is terminated whenever the current settings enable it. The reason only
    ''' reaches the debug trace.
    ''' </summary>
    Private Sub StopRecorder(ByRef reason As String)

        ___BRDebug.EnterMethod(DebugMode.Normal, reason)

        If mStartupState.VuTimerStarted Then mVUTimer.Stop()

        If mStartupState.RecorderStarted Then
            ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Stopping recorder")

            WriteConsoleLine("Stopping recorder", ConsoleColor.Red)

            mRecorder.Stop()

            WriteConsoleLine("Recorder stopped", ConsoleColor.Red)
        End If

        If mStartupState.RecorderInitialised Then

            ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Terminating Recorder")

            WriteConsoleLine("Terminating MF Recorder", ConsoleColor.Red)

            mRecorder.Terminate()

            WriteConsoleLine("Recorder terminated", ConsoleColor.Red)

        End If

        If mStream.EnableSilenceDetector Then
            TerminateSilenceDetector()
        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Reloads the stream and, when any recorder setting differs, stops the recorder, copies the
    ''' recorder-related fields into mStream and starts it again. If the load fails or nothing
    ''' relevant changed, the running recorder is left alone.
    ''' </summary>
    Private Sub CheckLogMainSettingsChanged()

        ___BRDebug.EnterMethod()

        Dim newStream As New MLCore5.Stream
        Dim changes As New List(Of String)
        If newStream.Load(mstrConn, mLogReference, True, True, False) Then

            If MLCore5.Stream.RecorderSettingsChanged(mStream, newStream) Then

                Dim reason = "Recorder settings changed"
                StopRecorder(reason)
                ' The attempt counter restarts from zero, so the new settings get a full set of
                ' retries.
                mRecorderStartAttempts = 0

                mStream.StreamType = newStream.StreamType

                ' The comparison ignores case and must run before the assignment below, after
                ' which both values match. For example, "D:\Logs" and "d:\logs" count as
                ' unchanged.
                If String.Compare(mStream.DeviceIDOrURL, newStream.DeviceIDOrURL, True) <> 0 Then
                    changes.Add("Audio source changed...")
                End If
                mStream.DeviceIDOrURL = newStream.DeviceIDOrURL

                mStream.AudioChannels = newStream.AudioChannels
                mStream.ProductionFormat = newStream.ProductionFormat

                If String.Compare(mStream.RootDirectory, newStream.RootDirectory, True) <> 0 Then
                    changes.Add("Log directory changed...")
                End If
                mStream.RootDirectory = newStream.RootDirectory

                ' On failure the retry timer takes over. The change events below are sent whether
                ' or not the restart succeeded.
                If Not StartRecorder() Then
                    mRecorderTimer.Start()
                End If
                For Each change In changes
                    SendEventToService(change)
                Next
            End If
        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Compares the reloaded stream with mStream one feature at a time. For each feature that
    ''' differs, it stops that feature, copies its fields and starts it again. DAB, Twitter, EPG and
    ''' preview settings are only handled on the multi-channel product.
    ''' </summary>
    Private Sub CheckLogOtherSettingsChanged()

        ___BRDebug.EnterMethod()

        Dim NewStream As New MLCore5.Stream
        If NewStream.Load(mstrConn, mLogReference, False, True, False) Then

            ___BRDebug.Append("Checking if Silence Detection has changed")

            If MLCore5.Stream.SilenceDetectorChanged(mStream, NewStream) Then

                ___BRDebug.Append("It has, reloading Silence Detection info...")

                ' The detector is terminated before the new fields are copied, so it is shut down
                ' under the settings it was started with. It is re-initialised only if the new
                ' settings enable it.
                TerminateSilenceDetector()

                mStream.EnableSilenceDetector = NewStream.EnableSilenceDetector
                mStream.SilenceAlarmSendEmail = NewStream.SilenceAlarmSendEmail
                mStream.SilenceAlarmSendEmailTo = NewStream.SilenceAlarmSendEmailTo
                mStream.SilenceDetectorChannels = NewStream.SilenceDetectorChannels
                mStream.SilenceSendAdminEmail = NewStream.SilenceSendAdminEmail
                mStream.SilenceStartTriggerSec = NewStream.SilenceStartTriggerSec
                mStream.SilenceEndTriggerSec = NewStream.SilenceEndTriggerSec
                mStream.SilenceVolumePercent = NewStream.SilenceVolumePercent

                If mStream.EnableSilenceDetector Then
                    InitialiseSilenceDetector()
                End If

            End If

            ___BRDebug.Append("Checking if Now Playing has changed")

            If MLCore5.Stream.NowPlayingChanged(mStream, NewStream) Then

                ___BRDebug.Append("It has, reloading Now Playing info...")


                ' Unlike the other features, Now Playing is re-initialised whether or not
                ' ImportNowPlaying is now on.
                TerminateNowPlayingServer()

                mStream.ImportNowPlaying = NewStream.ImportNowPlaying
                mStream.NowPlayingPort = NewStream.NowPlayingPort

                InitialiseNowPlayingServer()

            End If

            If mFeatures.ProductType = ProductTypeEnum.MultiChannelPlatform Then

                ___BRDebug.Append("Checking if DAB has changed")

                If MLCore5.Stream.DabChanged(mStream, NewStream) Then

                    ___BRDebug.Append("It has, reloading DAB info...")

                    ' Only the running server is stopped here. InitialiseDABServer then disposes
                    ' it if DAB is now disabled, or replaces it if DAB is enabled.
                    If mDABServer IsNot Nothing Then
                        SendEventToService("Stopping DAB service...")
                        mDABServer.StopServer()
                    End If


                    mStream.DABEnabled = NewStream.DABEnabled
                    mStream.DABServiceName = NewStream.DABServiceName
                    mStream.DABServicePass = NewStream.DABServicePass
                    mStream.DABPort = NewStream.DABPort
                    mStream.DABPassThruServiceName = NewStream.DABPassThruServiceName
                    mStream.DABPassThruServicePass = NewStream.DABPassThruServicePass
                    mStream.DABPassThruPort = NewStream.DABPassThruPort
                    mStream.DABPassThruEnabled = NewStream.DABPassThruEnabled
                    mStream.DABPassThruAddress = NewStream.DABPassThruAddress

                    InitialiseDABServer()

                End If

                ___BRDebug.Append("Checking if Twitter has changed")

                If MLCore5.Stream.TwitterChanged(mStream, NewStream) Then

                    ___BRDebug.Append("It has, reloading Twitter info...")

                    ' Disabling capture stops the timer and notes it, so enabling it again counts as
                    ' a change. Enabling it copies the accounts and re-initialises capture.
                    If Not NewStream.CaptureTweets Then
                        mTwitterTimer.Stop()
                        mStream.CaptureTweets = NewStream.CaptureTweets
                    ElseIf NewStream.CaptureTweets Then

                        mStream.CaptureTweets = NewStream.CaptureTweets
                        mStream.CaptureTwitterAccounts = NewStream.CaptureTwitterAccounts
                        InitialiseTwitterCapture()
                    End If

                End If

                ___BRDebug.Append("Checking if EPG has changed")

                If MLCore5.Stream.EpgChanged(mStream, NewStream) Then

                    ___BRDebug.Append("It has, reloading EPG info...")


                    ' The EPG receiver is always terminated on a change, but it is only recreated
                    ' when import is enabled.
                    TerminateEpgServer()

                    mStream.EpgImportEnabled = NewStream.EpgImportEnabled
                    mStream.EpgPort = NewStream.EpgPort
                    mStream.EpgSendLateEmail = NewStream.EpgSendLateEmail
                    mStream.EpgLateEmailMins = NewStream.EpgLateEmailMins

                    If mStream.EpgImportEnabled Then
                        InitialiseEpgServer()
                    End If
                End If

                ' Preview settings are copied on every call without a comparison, because nothing
                ' needs restarting for them.
                mStream.CreatePreviews = NewStream.CreatePreviews
                mStream.PreviewFormat = NewStream.PreviewFormat
            End If

        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Runs on each Elapsed of the status timer. The timer is stopped during the tick and restarted
    ''' only at the end of a healthy tick, so ticks never overlap. Every tick after the first is 10
    ''' s apart.
    ''' </summary>
    Private Sub CheckStatusesTimerTick(sender As Object, e As ElapsedEventArgs) Handles mCheckStatusesTimer.Elapsed

        If mExitEvent.WaitOne(0) Then Exit Sub

        ___BRDebug.EnterMethod(DebugMode.Normal)
        'Check for log notication issues and write to the database
        WriteEventsToDatabase()

        mCheckStatusesTimer.Stop()
        mCheckStatusesTimer.Interval = 10000

        ' Called on every tick: it returns at once when DAB is disabled or already connected, so
        ' this is how a dropped DAB server gets recreated.
        If mFeatures.ProductType = ProductTypeEnum.MultiChannelPlatform Then InitialiseDABServer()

        Dim restartRequired = False
        Dim restartNumber = 0

        ' Both times are UTC. Once two minutes have passed since the last segment, the recorder is
        ' restarted in place. If that restart fails, the process is asked to exit.
        If DateDiff(DateInterval.Minute, mLastSegmentTime, Now.ToUniversalTime) >= 2 Then

            Dim reason = $"No file recorded since {mLastSegmentTime.ToString}"
            StopRecorder(reason)

            If Not StartRecorder() Then
                restartRequired = True
                restartNumber = 1
            End If

        Else
            'Check RAM usage
            Using thisProcess As Process = Process.GetCurrentProcess
                ' Memory is only checked when segments are flowing. WorkingSet64 is in bytes, so
                ' with a limit of 1073741824 the message below reads 1024Mb.
                If thisProcess.WorkingSet64 > RecorderMaxRamUse Then
                    restartRequired = True
                    restartNumber = 2
                End If
            End Using
        End If

        If restartRequired Then

            mCheckStatusesTimer.Stop()

            Dim reason = "Restart required"
            ___BRDebug.Append(reason)
            Dim strEmailBody As String = ""
            If restartNumber = 1 Then
                strEmailBody = "Closing due to no segment recorded for more than 2 minutes"
            ElseIf restartNumber = 2 Then
                strEmailBody = $"Closing due to recorder process memory limit of {Int(RecorderMaxRamUse / 1024 / 1024)}Mb reached"
            End If
            Try
                ' Errors are swallowed because the service may already be going away. The shutdown
                ' continues regardless.
                mRuntime.RecorderEvent(DateTime.Now, strEmailBody)
            Catch ex As Exception
                'Do nothing... Probably the service is being shutdown...
            End Try

            ' The reason is stored before the exit event is signalled, so whatever reacts to the
            ' event can read it. The status timer stays stopped.
            _shutdownReason = strEmailBody
            mExitEvent.Set()

        Else

            ' Housekeeping and the thread-dump check run only on ticks that don't end in shutdown.
            MoveOrDeleteTempFiles(True)
            CheckThreadDump()

            Try
                mCheckStatusesTimer.Start()
            Catch ex As Exception
                'Do nothing...
            End Try
        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Dropping a file named DumpThreads.txt into the stream's root directory asks for a dump. On
    ''' the next status tick, the ID, start time and CPU time of each running thread are written to
    ''' the debug log after a header line.
    ''' </summary>
    Private Sub CheckThreadDump()

        ___BRDebug.EnterMethod2(DebugMode.Normal)

        Dim dumpFileName = Path.Combine(mStream.RootDirectory, "DumpThreads.txt")
        If My.Computer.FileSystem.FileExists(dumpFileName) Then
            Dim thisDump As String = "### ThreadDump ###" & Environment.NewLine
            Using thisProcess As Process = Process.GetCurrentProcess
                For Each t As ProcessThread In thisProcess.Threads
                    If t.ThreadState = Diagnostics.ThreadState.Running Then
                        thisDump &= $"Thread ID:{t.Id} Start:{t.StartTime}, CPU time:{t.TotalProcessorTime}"
                    End If
                Next
            End Using

            ___BRDebug.Append(thisDump)
            Try
                ' Deleting the file makes the request one-shot. If the delete fails, the file
                ' stays and the dump repeats on every tick until it is gone.
                My.Computer.FileSystem.DeleteFile(dumpFileName)
            Catch ex As Exception
                'Do nothing...
            End Try

        End If

        ___BRDebug.ExitMethod2(DebugMode.Normal)

    End Sub

    ''' <summary>
    ''' Disposes any existing receiver and builds a fresh one from mStream. A port outside 0 to
    ''' 65535 makes CUShort throw before the Try, so that exception reaches the caller. An exception
    ''' from Start is only logged.
    ''' </summary>
    Private Sub InitialiseEpgServer()

        ___BRDebug.EnterMethod()

        If mEPGServer IsNot Nothing Then
            mEPGServer.Dispose()
        End If

        mEPGServer = New EpgReceiver
        mEPGServer.Port = CUShort(mStream.EpgPort)
        mEPGServer.ConnectionStr = mstrConn
        mEPGServer.LogId = mLogReference
        mEPGServer.LogName = mStream.Name
        ' With EpgLateEmailMins at 30 the timeout is 30 minutes. When late emails are off, the
        ' timeout is passed as TimeSpan.Zero instead.
        mEPGServer.UpdateTimeout = TimeSpan.FromMinutes(mStream.EpgLateEmailMins)
        If Not mStream.EpgSendLateEmail Then mEPGServer.UpdateTimeout = TimeSpan.Zero

        Try
            mEPGServer.Start()
        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Stops and disposes the receiver but leaves mEPGServer pointing at it. InitialiseEpgServer
    ''' disposes and replaces that reference when it runs.
    ''' </summary>
    Private Sub TerminateEpgServer()

        ___BRDebug.EnterMethod()

        SendEventToService("Stopping EPG Server")

        Try
            If mEPGServer IsNot Nothing Then
                mEPGServer.Stop()
                mEPGServer.Dispose()
            End If

        Catch ex As Exception
            ___BRDebug.AppendException(DebugMode.Normal, ex)
        End Try

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Runs both on settings changes and on every status tick, so it must be safe to call
    ''' repeatedly. When DAB is disabled it tears the server down; when the server is connected it
    ''' does nothing; otherwise it rebuilds the server and starts it. A failing start sends a
    ''' service event on each call.
    ''' </summary>
    Private Sub InitialiseDABServer()

        ___BRDebug.EnterMethod()

        If Not mStream.DABEnabled Then
            If mDABServer IsNot Nothing Then mDABServer.StopServer()

            If mDABServer IsNot Nothing Then mDABServer.Dispose()
            mDABServer = Nothing

            ___BRDebug.ExitMethod()
            Exit Sub

        End If

        ' A connected server is kept as is, so settings changes that reach here while connected
        ' don't rebuild it.
        If mDABServer IsNot Nothing Then
            If mDABServer.Connected Then
                ___BRDebug.ExitMethod(, "DAB Connected")
                Exit Sub
            End If
        End If

        ___BRDebug.Append($"DAB service {mStream.DABServiceName} is enabled")

        Dim dabInitialisingError As Boolean = False
        Dim strError As String = ""

        Try

            ' A server that exists but isn't connected is stopped, disposed and replaced, rather
            ' than started again.
            If mDABServer IsNot Nothing Then
                mDABServer.StopServer()
                mDABServer.Dispose()
                mDABServer = Nothing
            End If

            ___BRDebug.Append($"Creating DAB Server for {mStream.DABServiceName}")
            ' IPAddress.Any makes the server listen on all local interfaces at the configured DAB
            ' port.
            mDABServer = New DabServer(IPAddress.Any,
                                             mStream.DABPort,
                                             mStream.DABServiceName,
                                             mStream.DABServicePass)

            With mDABServer
                .LogId = mLogReference
                .LogName = mStream.Name
                .ConnectionStr = mstrConn
                ' The late-update timeout is DABEmailFrequency when late emails are on, and
                ' TimeSpan.Zero otherwise.
                .UpdateTimeout = If(mStream.DABSendLateEmail, mStream.DABEmailFrequency, TimeSpan.Zero)
                .PassThroughEnabled = mStream.DABPassThruEnabled

                'NB When ProductType is MCP and one of the streams has enabled DAB Pass Through, then set it
                If .PassThroughEnabled = True Then
                    .PassThroughIP = mStream.DABPassThruAddress
                    .PassThroughPort = mStream.DABPassThruPort
                    .PassThroughServiceName = mStream.DABPassThruServiceName
                    .PassThroughServicePassword = mStream.DABPassThruServicePass
                End If

                ___BRDebug.Append($"Starting DAB Server {mStream.DABServiceName}")
                ' StartServer's result becomes the startup flag. LastError is read even on success
                ' and logged only when it is not blank.
                mStartupState.DabInitialised = .StartServer

                dabInitialisingError = Not mStartupState.DabInitialised

                strError = .LastError

                If Not String.IsNullOrWhiteSpace(strError) Then ___BRDebug.Append($"Error starting DAB Server {mStream.DABServiceName}: " & strError)

            End With

        Catch ex As Exception

            dabInitialisingError = True
            strError = ex.Message

            ___BRDebug.Append(strError)

        End Try

        If dabInitialisingError Then
            SendEventToService($"Failed to start DAB Server {mStream.DABServiceName} : {strError}")
        End If

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Pings each hardware server that has line connections and reconnects any that fail to answer.
    ''' A ping that throws counts as Faulted, just like one that returns False. Streams without
    ''' hardware return straight away.
    ''' </summary>
    Private Sub CheckHardwareConnections()

        ___BRDebug.EnterMethod()

        Dim state As System.ServiceModel.CommunicationState

        If mStream.Hardware Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Detailed, "Hardware is Nothing")
            Exit Sub
        End If

        For Each connection In mStream.Hardware.Connections
            If connection.LineConnections.Count = 0 Then Continue For ' Nothing to do

            ___BRDebug.Append("Pinging HW server " & connection.Server.Description)
            Try
                If connection.Ping = True Then
                    state = ServiceModel.CommunicationState.Opened
                Else
                    state = ServiceModel.CommunicationState.Faulted
                End If
            Catch ex As Exception
                ___BRDebug.AppendException(DebugMode.Normal, ex)
                state = ServiceModel.CommunicationState.Faulted
            End Try

            ___BRDebug.Append("State of HW server " & connection.Server.Description & " is " & state.ToString)
            If state <> ServiceModel.CommunicationState.Opened Then
                ConnectHardwareConnection(connection)
            End If

        Next connection

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Returns early for a missing connection, one with no lines, or one that is connected and
    ''' answers a ping. Otherwise it disconnects, ignoring errors, then reconnects with line
    ''' auto-subscription and re-attaches its event handlers.
    ''' </summary>
    Private Sub ConnectHardwareConnection(ByRef conn As HardwareServiceCore5.Connection)

        ___BRDebug.EnterMethod()

        If conn Is Nothing Then
            ___BRDebug.ExitMethod(DebugMode.Detailed, "connection is nothing")
            Exit Sub
        End If

        If conn.LineConnections.Count = 0 Then
            ___BRDebug.ExitMethod(DebugMode.Detailed, "no line connections")
            Exit Sub
        End If

        ' AndAlso means the ping is only sent when the connection already reports Connected.
        If conn.ConnectionState = HardwareCommunicationState.Connected AndAlso conn.Ping() Then
            ___BRDebug.ExitMethod(DebugMode.Detailed, "connection is okay")
            Exit Sub
        End If

        Try
            conn.Disconnect()
            ___BRDebug.Append($"disconnected from HW Server")
        Catch ex As Exception
            ' do nothing
        End Try

        ' Messages reach the file log and the runtime only when OpenRuntimeConnection succeeds.
        ' Otherwise they are dropped from both.
        Dim dLogAction As Action(Of String) =
            Sub(message As String)
                If OpenRuntimeConnection() Then
                    Try
                        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, message)
                        mRuntime.RecorderEvent(Now, message)
                    Catch
                        'Do nothing... Probably the service is being shutdown...
                    End Try
                End If
            End Sub

        Dim strError As String = ""

        Try

            ' Set before Connect so lines are subscribed as part of connecting; the lines and devices
            ' that the server lacks are reported while it subscribes them.
            conn.AutoSubscribeToLines = True
            ' The unavailable handlers are attached before Connect because those reports arrive
            ' while connecting. Removing each handler before adding it keeps repeated reconnects
            ' from stacking duplicate subscriptions.
            RemoveHandler conn.DeviceUnavailable, AddressOf OnDeviceUnavailable
            RemoveHandler conn.LineUnavailable, AddressOf OnHardwareLineUnavailable
            AddHandler conn.DeviceUnavailable, AddressOf OnDeviceUnavailable
            AddHandler conn.LineUnavailable, AddressOf OnHardwareLineUnavailable
            If conn.Connect <> HardwareReturnCodeEnum.OK Then
                dLogAction("Failed to connect to Hardware Server " & conn.Server.Description & " : " & conn.LastError)
                ___BRDebug.Append($"failed to connect to HW Server:{conn.LastError}")
                Exit Sub
            Else
                ___BRDebug.Append($"Connected to HW Server")
                dLogAction("Connected to Hardware Server " & conn.Server.Description)
                ' The remaining handlers are attached only after a successful connect, again
                ' removed first so each handler is attached once.
                RemoveHandler conn.OnHardwareEvents, AddressOf OnHardwareEventsEx
                RemoveHandler conn.ConfigurationChanged, AddressOf OnHardwareConfigChanged
                RemoveHandler conn.OnServiceTerminating, AddressOf OnHardwareServiceTerminating
                RemoveHandler conn.Faulted, AddressOf OnHardwareConnectionFaulted

                AddHandler conn.OnHardwareEvents, AddressOf OnHardwareEventsEx
                AddHandler conn.ConfigurationChanged, AddressOf OnHardwareConfigChanged
                AddHandler conn.OnServiceTerminating, AddressOf OnHardwareServiceTerminating
                AddHandler conn.Faulted, AddressOf OnHardwareConnectionFaulted
            End If

        Catch ex As Exception
            ' An exception from connecting is reported the same way as a non-OK return code. The
            ' handlers attached before Connect stay in place.
            strError = "Failed to connect to Hardware Server " & conn.Server.Description & " : " & ex.Message
            dLogAction(strError)

            ___BRDebug.ExitMethod(, strError)
            Exit Sub
        End Try

        ___BRDebug.ExitMethod()

    End Sub

End Module
