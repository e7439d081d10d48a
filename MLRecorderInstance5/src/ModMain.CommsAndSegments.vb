Imports System.CodeDom
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Diagnostics.Contracts
Imports System.IO
Imports System.IO.MemoryMappedFiles
Imports System.ServiceModel
Imports System.Threading
Imports System.Timers
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MLCore5
Imports System.ServiceProcess
Imports System.Text
Imports System.Threading.Thread
Imports GaldeLio.Multimedia5
Imports GaldeLio.Multimedia5.Audio
Imports Newtonsoft.Json
Imports GaldeLio.Multimedia5.OpusAudio
Imports Microsoft.Win32

Partial Module ModMain

    Private Function InitialiseHardwareConnections() 'As Boolean
        ___BRDebug.EnterMethod()
        Dim bCapture As Boolean
        Dim uiInfo As SQLDatabase.HardwareLineUiInfo

        If mStream.Hardware.Connections.Count <> 0 Then
            SendEventToService("Loading hardware...")
        End If

        For Each objServer As Connection In mStream.Hardware.Connections
            'The server config may have changed, so don't use the cached hardware info
            bCapture = False
            For Each objLine As ClientLineSubscription In objServer.LineConnections
                uiInfo = TryCast(objLine.Tag, SQLDatabase.HardwareLineUiInfo)
                If uiInfo IsNot Nothing Then
                    bCapture = uiInfo.CaptureEnabled
                End If

                ' The scan stops at the first capturing line.
                If bCapture Then Exit For
            Next

            If bCapture Then
                'Connect the server if its not connected;
                'this adds the hardware to the instance of the recorder
                ConnectHardwareConnection(objServer)
            End If

        Next objServer

        ' This is set even when no server was connected.
        mStartupState.HardwareInitialised = True

        ___BRDebug.ExitMethod()

        ' The function has no declared type, so it returns Object, and it always returns True.
        Return True
    End Function 'InitialiseHardwareConnections

    Private Sub TerminateHardwareConnections()
        ___BRDebug.EnterMethod()
        Dim result As HardwareReturnCodeEnum

        'Can do stream-specific disconnection here
        For Each objServer As Connection In mStream.Hardware.Connections
            'Unsubscribe events here;
            RemoveHandler objServer.OnHardwareEvents, AddressOf OnHardwareEventsEx
            RemoveHandler objServer.DeviceUnavailable, AddressOf OnDeviceUnavailable
            RemoveHandler objServer.LineUnavailable, AddressOf OnHardwareLineUnavailable
            RemoveHandler objServer.ConfigurationChanged, AddressOf OnHardwareConfigChanged
            RemoveHandler objServer.OnServiceTerminating, AddressOf OnHardwareServiceTerminating
            RemoveHandler objServer.Faulted, AddressOf OnHardwareConnectionFaulted

            ' An exception on one server is logged and the loop goes on to the next.
            Try
                If objServer.ConnectionState = HardwareCommunicationState.Connected Then
                    result = objServer.Disconnect()
                    If result <> HardwareReturnCodeEnum.OperationSuccessful Then
                        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory,
                                                            "Failed to disconnect from Hardware Server " +
                                                            objServer.Server.Description + " : " + result.ToString)

                        Dim strMessage = "Failed to disconnect from Hardware Server " + objServer.Server.Description +
                                         " : " + result.ToString
                        ModMain.SendEventToService(strMessage)
                    End If
                End If
            Catch ex As Exception
                Dim msg As String = "Error disconnecting hardware from " + objServer.Server.Address + ": " + ex.Message
                ___BRDebug.Append(msg, DebugMode.Normal, DebugIndent.None)
            End Try

        Next objServer

        ___BRDebug.ExitMethod()
    End Sub

    Private Sub InitialiseComms()
        ___BRDebug.EnterMethod()

        ' The comms server is opened before the runtime connection, and the start is logged after
        ' both.
        OpenCommsServer()
        OpenRuntimeConnection()

        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Recorder Started")
        SendEventToService("Recorder Started")
        ___BRDebug.ExitMethod()
    End Sub

    Private Function OpenRuntimeConnection() As Boolean
        ' An already opened runtime channel is reused; otherwise a new client is requested.
        If mRuntime IsNot Nothing AndAlso DirectCast(mRuntime, ICommunicationObject).State = CommunicationState.Opened Then
            Return True
        End If

        If mclsComms Is Nothing Then
            mclsComms = New CommsManager
        End If

        Return mclsComms.GetRecorderToRuntimeClient(mLogReference, mRuntime)
    End Function 'OpenRuntimeConnection

    Private Sub OpenCommsServer()
        ___BRDebug.EnterMethod()

        If mclsComms Is Nothing Then 'Init only if necessary
            mclsComms = New CommsManager
        End If

        Try
            ' The pipe address includes mLogReference, so each recorder gets its own endpoint. On
            ' failure or exception CommsServerInitialised stays False.
            If mclsComms.OpenRecorderServer("net.pipe://127.0.0.1/MyriadLogging5Comms/Recorder_" & mLogReference) = False Then
                Exit Sub
            End If
            mStartupState.CommsServerInitialised = True
        Catch ex As Exception
            Dim strMessage As String = "Error opening comms server: " + ex.Message
            ___BRDebug.Append(strMessage, DebugMode.Normal, DebugIndent.None)
        End Try

        ___BRDebug.ExitMethod()
    End Sub

#Region "Exit Methods and event handlers"

    ''' <summary>
    ''' This attribute lets the handler run for corrupted-state exceptions such as access
    ''' violations.
    ''' </summary>
    <System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions>
    <System.Security.SecurityCritical>
    Private Sub UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' Resume Next makes sure an error while building the report cannot skip mExitEvent.Set
        ' below.
        On Error Resume Next

        Dim strErr As New Text.StringBuilder("")

        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            'HResult may be 0 if ex.GetBaseException() was an RWE
            If Environment.ExitCode = 0 Then Environment.ExitCode = ex.HResult
            With strErr
                .Append("======= EXCEPTION =======").Append(Environment.NewLine)
                .Append(ex.Message).Append(Environment.NewLine)
                .Append("====== STACK TRACE ======").Append(Environment.NewLine)
                .Append(ex.StackTrace)
                If ex.InnerException IsNot Nothing Then
                    .Append("====== INNER EX STACK TRACE ======").Append(Environment.NewLine)
                    .Append(ex.InnerException.StackTrace)
                End If
            End With
        End If

        Dim rwe As System.Runtime.CompilerServices.RuntimeWrappedException = TryCast(e.ExceptionObject, System.Runtime.CompilerServices.RuntimeWrappedException)
        If rwe IsNot Nothing Then
            'HResult appears to be 0 if the RWE was thrown by 'throw <non-exception>'
            If Environment.ExitCode = 0 Then Environment.ExitCode = rwe.HResult
            With strErr
                .Append("======= RWE EXCEPTION =======").Append(Environment.NewLine)
                .Append(rwe.Message).Append(Environment.NewLine)
                .Append("====== RWE STACK TRACE ======").Append(Environment.NewLine)
                .Append(rwe.StackTrace)
            End With
        End If

        _shutdownReason = strErr.ToString

        ' This wakes the main thread so it can run the exit sequence.
        mExitEvent.Set()
    End Sub
    Public Function ConsoleHandler(ctrlType As ModCommon.CtrlTypes) As Boolean
        Dim strMessage As String = ""

        Select Case ctrlType
            Case ModCommon.CtrlTypes.CtrlBreak
                Environment.ExitCode = &H0
                strMessage = "A Ctrl-Break event occurred"
            Case ModCommon.CtrlTypes.CtrlC
                Environment.ExitCode = &H0
                strMessage = "A Ctrl-C event occurred"
            Case ModCommon.CtrlTypes.Logoff
                Environment.ExitCode = &H0
                strMessage = "The user is logging off"
            Case ModCommon.CtrlTypes.SystemShutdown
                ' System shutdown and user close exit with nonzero codes, while Ctrl-C, Ctrl-Break
                ' and logoff exit with 0.
                Environment.ExitCode = &H281
                strMessage = "The system is shutting down"
            Case ModCommon.CtrlTypes.UserClose
                Environment.ExitCode = &H4C7
                strMessage = "The User terminated the process"
        End Select

        'Find out who as ended the session
        My.User.InitializeWithWindowsUser()
        ' The Windows user name is appended in upper case, e.g. "A Ctrl-C event
        ' occurred(DOMAIN\USER)".
        strMessage &= String.Format("({0})", My.User.Name.ToUpper)

        ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, strMessage)
        ModMain.SendEventToService(strMessage)

        'Set exit reason object here for potential reuse in future work;
        _shutdownReason = String.Format("Exiting ({0}), Console Event:{1}", strMessage, ctrlType.ToString())

        mExitEvent.Set()

        ' Returning True marks the console event as handled, so no later handler in the chain is
        ' called.
        Return True
    End Function
    Private Sub TerminateComms()
        WriteConsoleLine("Disconnecting from runtime", ConsoleColor.Red)
        Dim objComms = TryCast(mRuntime, ICommunicationObject)
        If objComms IsNot Nothing Then
            ' Only an opened channel is disconnected and disposed. Errors from Disconnect are
            ' ignored so that the dispose still runs.
            If objComms.State = CommunicationState.Opened Then
                Try
                    mRuntime.Disconnect()
                Catch ex As Exception

                End Try
                TryCast(objComms, IDisposable)?.Dispose()
            End If
        End If
    End Sub

    Private Sub WritePeaks(sender As Object, e As ElapsedEventArgs) Handles mVUTimer.Elapsed
        ' WaitOne(0) only polls; ticks after exit has been signalled do nothing.
        If mExitEvent.WaitOne(0) Then Exit Sub
        Try
            mRecorder.GetPeaks(mfPeakLeft, mfPeakRight)
            'Do the silence detection now
            If mStream.EnableSilenceDetector Then
                mSilenceDetector.SetPeakValues(mfPeakLeft, mfPeakRight, Now.ToUniversalTime)
            End If
            ' Any failure reading peaks drops this tick only; the timer keeps running.
            mStatusListener.SetLevels(mfPeakLeft, mfPeakRight)
        Catch ex As Exception

        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Handle messages that have been returned from the native recorder
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnRecorderMessage(ByVal e As LoggingMessage)
        ___BRDebug.EnterMethod()
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Core Recorder: " & e.MessageText)

        Select Case e.MessageID
            Case LoggingMessage.MessageType.RecordAutoStoppedDueToCallback, LoggingMessage.MessageType.RecordAutoStoppedDueToBufferError, LoggingMessage.MessageType.RecordStopError, LoggingMessage.MessageType.RecordAutoStoppedDueToFileError
                ' Once exit has been signalled, the recorder is not restarted.
                If mExitEvent.WaitOne(0) Then Exit Select
                'Native Recorder threw an error...restart it

                Dim strMessage As String = "The Recorder encountered an error: "
                ' Numeric text is treated as a native error code. Without a description it is
                ' shown as at least 8 hex digits, e.g. 255 becomes "000000FF".
                If IsNumeric(e.MessageText) Then
                    Dim strDetail = ClientRecorder.GetErrorDescription(CInt(Val(e.MessageText)))
                    'Errors are a 32 bit number
                    If String.IsNullOrWhiteSpace(strDetail) Then
                        strMessage &= CLng(Val(e.MessageText)).ToString("X8")
                    Else
                        strMessage &= strDetail
                    End If
                Else
                    strMessage &= e.MessageText
                End If

                AppendLogMessageToFileLog(Now, mStream.RootDirectory, strMessage)
                ModMain.SendEventToService(strMessage)

                strMessage = "Native recorder error : " & e.MessageID.ToString
                StopRecorder(strMessage)
                ' If the restart fails, the timer keeps retrying it later.
                If StartRecorder() = False Then mRecorderTimer.Start()


            Case LoggingMessage.MessageType.RecordAutoStoppedDueToDeviceLoss
                Dim strMessage = "The audio device was disconnected...closing."
                ModMain.SendEventToService(strMessage)

                strMessage = "Audio device disconnected"
                StopRecorder(strMessage)
                If StartRecorder() = False Then mRecorderTimer.Start()

            Case LoggingMessage.MessageType.RecordFileClosed
                'Data in format 2006-11-24 14:05:55.897 | 2006-11-24 14:05:56.000 | filename

                'Extract required info
                'Get the start and end times as UTC - we want 'proper' unique values for each file;
                'when we convert the display items to local time they will uniquely represent something
                'in that users local time.
                Dim dtStartUTC As DateTime
                Dim dtEndUTC As DateTime

                Dim strFilename As String = ""

                'First, split the string on the '|'
                Dim strSplit() As String = e.MessageText.Split(New Char() {"|"c})

                ' The message needs at least two '|' separators, as in the format above. With
                ' fewer, indexing strSplit throws.
                strSplit(0) = strSplit(0).Replace("{", "").Replace("}", "")
                strSplit(1) = strSplit(1).Replace("{", "").Replace("}", "")

                If DateTime.TryParse(strSplit(0), dtStartUTC) AndAlso DateTime.TryParse(strSplit(1), dtEndUTC) Then
                    Dim info As NewSegmentInfo

                    ' TryParse gives an Unspecified kind. The recorder already reports UTC, so the
                    ' kind is set without shifting the time.
                    dtStartUTC = DateTime.SpecifyKind(dtStartUTC, DateTimeKind.Utc)
                    dtEndUTC = DateTime.SpecifyKind(dtEndUTC, DateTimeKind.Utc)

                    strFilename = strSplit(2).Replace("{", "").Replace("}", "").Trim

                    info.StartTime = dtStartUTC
                    info.EndTime = dtEndUTC
                    info.Path = strFilename

                    mLastSegmentTime = dtEndUTC

                    ' The work is queued so this handler returns at once, since ProcessNewSegment
                    ' sleeps for 1 to 10 seconds. The length check runs before conversion in the
                    ' same work item, so it sees the file as recorded.
                    Interlocked.Increment(mPendingSegments)
                    ThreadPool.QueueUserWorkItem(Sub(state)
                                                     Try
                                                         CheckFileLength(dtStartUTC, info.Path)
                                                         ProcessNewSegment(info)
                                                     Finally
                                                         Interlocked.Decrement(mPendingSegments)
                                                     End Try
                                                 End Sub)
                    mSegmentsRecorded += 1

                    ' The segment count is sent once the hour differs from the last send and the
                    ' minute has reached mMetricSendTime.Minute. The count starts again from zero
                    ' after each send.
                    If Now.Hour <> mLastMetricSent.Hour AndAlso Now.Minute >= mMetricSendTime.Minute AndAlso mMetricSentThisHour = False Then
                        TrackSegmentsRecorded()

                        mSegmentsRecorded = 0
                        mLastMetricSent = Now
                        mMetricSentThisHour = True
                    Else
                        mMetricSentThisHour = False
                    End If

                End If

                Try
                    ' Tracking settings are reloaded after every closed file, even one whose times
                    ' failed to parse.
                    Metrics.Settings.ReloadSettings()
                Catch ex As Exception
                    Dim strError As String = "Failed to reload tracking settings:" & ex.Message
                    ___BRDebug.Append(strError, DebugMode.Normal, DebugIndent.None)
                End Try

            Case LoggingMessage.MessageType.RecordMetadataUpdated
                'Is metadata being logged for this stream
                If mStream.CaptureMetadata Then

                    'Data in format
                    '2006-11-24 14:05:55.897 | metadata
                    Dim strSplit() As String = e.MessageText.Split(New Char() {"|"c})

                    'First, convert the metadata date into a date time object
                    Dim dtMetaData As DateTime
                    Dim bHasChanged As Boolean = True
                    Dim bAssignError As Boolean

                    'Add 30 seconds to
                    If DateTime.TryParse(strSplit(0), dtMetaData) = False Then Exit Sub

                    ' The metadata time is moved 30 seconds later. It is then used both to end the
                    ' current event and to start the new one.
                    dtMetaData = dtMetaData.AddSeconds(30)

                    ' On the first metadata message there is no current event, so a new one is
                    ' just started.
                    If mStreamMetadataEvent IsNot Nothing Then
                        ' With OnlyLogMetadataOnChange, unchanged metadata leaves the current
                        ' event open and writes no new one.
                        If mStream.OnlyLogMetadataOnChange Then
                            'we should only be logging metadata if its different
                            'from the current metadata
                            bHasChanged = SQLDatabase.LogMetadataHasChanged(mstrConn, New [Event](mstrConn) With {.LogId = mLogReference, .Type = mStreamMetadataEvent.Type, .SubType = mStreamMetadataEvent.SubType, .Description = SQLDatabase.GetFormattedMetadata(mstrConn, mLogReference, strSplit(1), Nothing)})
                        End If

                        If bHasChanged Then
                            'We can log this if the metadata does not equate to the metadata on the current event.
                            'End the current metadata event
                            mStreamMetadataEvent.WriteEnd(dtMetaData)
                        End If

                    End If

                    If bHasChanged Then
                        'Start a new metadata event
                        mStreamMetadataEvent = New [Event](mstrConn)

                        With mStreamMetadataEvent
                            .StartTimeUTC = dtMetaData
                            .LogId = mLogReference
                            .Type = [Event].EventTypeEnum.Audio
                            .SubType = [Event].EventSubTypeEnum.Metadata
                            .Description = _
                                SQLDatabase.GetFormattedMetadata _
                                    (mstrConn, mLogReference, strSplit(1), bAssignError)
                            .Source = [Event].EventSourceEnum.MediaLogger
                            If bAssignError Then .WriteStart()
                        End With

                        If bAssignError = False Then
                            'Log that something went wrong
                            mStreamMetadataEvent = Nothing
                        Else
                            'Also send the new Metadata info to the runtime for tracking in the MediaGrid software.
                            If OpenRuntimeConnection() Then
                                ' Runtime notification is best effort; a failure does not stop
                                ' event tracking.
                                Try
                                    mRuntime.MetadataChanged(strSplit(1))
                                Catch ex As Exception

                                End Try
                            End If
                            TrackEvent([Event].EventTypeEnum.Audio, [Event].EventSubTypeEnum.Metadata, Now.ToUniversalTime)
                        End If
                    End If

                End If

            Case LoggingMessage.MessageType.RecordStartErrorExclusiveMode
                Dim strMessage As String
                strMessage = "Another process has taken exclusive access to the audio device: " & e.MessageText

                ModCommon.AppendLogMessageToFileLog(Now, mStream.RootDirectory, strMessage)
                strMessage = "Audio device exclusive mode override"

                StopRecorder(strMessage)
                If StartRecorder() = False Then mRecorderTimer.Start()

            Case LoggingMessage.MessageType.SplashText
                SendEventToService(e.MessageText)

        End Select

        ___BRDebug.ExitMethod()
    End Sub

    Private Sub CheckFileLength(ByRef dtStart As DateTime, ByVal filePath As String)
        ___BRDebug.EnterMethod(DebugMode.Normal)
        Dim result As ShortFileCheckResult
        Dim secondsTolerance As UShort
        Try
            'We only need to perform the check if the file name ends in 00.wav
            If filePath.ToLower.EndsWith("00.wav") = False _
                AndAlso filePath.ToLower.EndsWith("00.mp3") = False _
                AndAlso filePath.ToLower.EndsWith("00.opus") = False Then
                'The file doesn't need to be checked
                ___BRDebug.ExitMethod(DebugMode.Normal, "Filename is " & filePath & ": do not need to check file length " & _
                                    "as the file did not start on a minute boundary")
                Exit Sub
            End If

            'Load the tolerance setting from the database.  This is done here to avoid the settings being cached
            '-- we may modify them at runtime
            secondsTolerance = &H5US
            'Connection not used after this code block...
            Using conn As New SqlConnection(mstrConn)
                conn.Open()
                ' The tolerance is read on every check, so a changed setting applies without a
                ' restart. The default is 5 seconds and the value is clamped to 1..30 before use.
                secondsTolerance = CUShort(ToRange(CInt(ReadSettingFromDatabase(Of UShort)(conn, "Application.ShortFileTolerance",
                                           &H5US, False)), 1, 30))
            End Using 'conn

            'Calculate a time period to add to the start time that is equivalent to the minutes and seconds value of the 
            Dim minuteOffSet As New TimeSpan(0, 0, dtStart.Minute, dtStart.Second, dtStart.Millisecond)

            If filePath.ToLower.EndsWith("00.opus") Then
                result = ModMain.CheckOpusFileLength(minuteOffSet, filePath, secondsTolerance)
            Else
                result = CheckWAVFileLength(minuteOffSet, filePath, secondsTolerance)
            End If
            If result.IsShort Then
                Dim timeShort As TimeSpan = TimeSpan.Zero
                ' This guards the division. Opus results set -1, so their time short stays zero.
                ' Example: 1,920,000 bytes short at 192,000 bytes/s shows "00:00:10".
                If result.FileBytesPerSecond > 0 Then
                    timeShort = TimeSpan.FromSeconds(
                        CDbl(result.ExpectedBytes - result.ActualBytes)/
                        result.FileBytesPerSecond)
                End If
                Dim body As String =
                        String.Format(
                            "File:{0}{0}{6}{1}{1}<span style='color:red'>*</span>Expected size in bytes:{0}{0}{2}{1}{1}Actual size in bytes:{0}{0}{3}{1}{1}Bytes short:{0}{0}{4}{1}{1}Time short:{0}{0}{5}{1}{1}Tolerance setting:{0}{0}{7} seconds{1}{1}{1}{1}<span style='color:red'>*</span>This is an approximate value.",
                            New Object() {"&nbsp;", "<br/>", FormatNumber(result.ExpectedBytes, 0, , , TriState.True),
                             FormatNumber(result.ActualBytes, 0, , , TriState.True),
                             FormatNumber((result.ExpectedBytes - result.ActualBytes), 0, , , TriState.True),
                             timeShort.ToString("hh\:mm\:ss"), filePath, secondsTolerance})

                Dim email As New Email(mstrConn)

                With email
                    .Subject = "Short File Detected (" & mStream.Name & ")"
                    .EnabledSettingName = "Application.EnableEmail.ShortFile"
                    .EmailBody = body
                    .EmailType = Email.EmailTypeEnum.ShortFileCheck
                    .SendToAdminList = True
                    .LogId = mStream.ID
                    .LogName = mStream.Name

                    .SendEmail()
                End With
            End If
        Catch ex As Exception
            Dim strError As String = String.Format("Error checking file length of {0} : {1}", filePath, ex.Message)
            ___BRDebug.Append(strError, DebugMode.Normal, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Check the length of an Opus file against the minute offset
    ''' </summary>
    ''' <returns>ShortFileCheckResult</returns>
    Public Function CheckOpusFileLength(ByRef minuteOffset As TimeSpan, ByVal Filepath As String,
                                   SecondsTolerance As UShort) As ShortFileCheckResult
        ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim result As New ShortFileCheckResult
        Dim apiHandle As Int32
        Dim resultCode As OpusApi.OpusErrorCodeEnum
        Dim strError As String

        ' A missing file counts as not short, so no e-mail is sent.
        If Not ___BRGeneral.CheckFileExists(Filepath) Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "File " & Filepath & " not found")
            Return New ShortFileCheckResult With{.IsShort = False}
        End If
        Try

            apiHandle = OpusApi.CreateApi()

            ' A handle below 1 means the API was not created; the result stays not short.
            If apiHandle < 1 Then
                result.IsShort = False
                'Nothing to do, so clean up
                Exit Try
            End If

            resultCode = OpusApi.OpenFile(apiHandle, Filepath)

            If resultCode <> OpusApi.OpusErrorCodeEnum.ErrOK Then
                strError = String.Format("Failed to open file {0} : {1}", Filepath, resultCode.ToString)
                ___BRDebug.Append(strError, DebugMode.Normal, DebugIndent.None)
                Exit Try
            End If

            Dim sampleCount As Int64 = 0

            resultCode = OpusApi.GetSampleCount(apiHandle, sampleCount)

            If resultCode <> OpusApi.OpusErrorCodeEnum.ErrOK Then
                strError = String.Format("Failed to get sample count for {0} : {1}", Filepath, resultCode.ToString)
                ___BRDebug.Append(strError, DebugMode.Normal, DebugIndent.None)
                Exit Try
            End If

            Dim fileHeader As New OpusApiHeader

            resultCode = OpusApi.GetHeader(apiHandle, fileHeader)

            ' Opus samples are counted at 48,000 per second. With a tolerance of 5 the threshold
            ' is 240,000 samples, so against 2,880,000 for one minute a file passes at 2,640,000
            ' samples (55 s) or more. The caller clamps the tolerance to 1..30, so the threshold
            ' runs from 48,000 to 1,440,000 samples.
            Dim secondsThreshold As Int64 = SecondsTolerance*48000 'secondsTolerance * 48K samples/second
            Dim oneMinute As Int64 = 2880000 '60 seconds * 48000 samples/second
            If sampleCount >= oneMinute - secondsThreshold Then
                'Good to go
                result.IsShort = False
            Else
                result.IsShort = True
                result.ActualBytes = -1
                result.ExpectedBytes = -1
                result.FileBytesPerSecond = -1
            End If

        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            ' Errors count as not short, so a failed read never sends an e-mail.
            result.IsShort = False
            'SWALLOW
        Finally
            ' Finally also runs after Exit Try, so the file and API are released on every path.
            OpusApi.CloseFile(apiHandle)
            OpusApi.DestroyApi(apiHandle)
        End Try

        ___BRDebug.ExitMethod(DebugMode.Normal)

        Return result
    End Function

    Private Sub ProcessNewSegment(ByVal info As NewSegmentInfo)
        ___BRDebug.EnterMethod()

        ' A missing file ends processing with no database row and no runtime message.
        If Not ___BRGeneral.CheckFileExists(info.Path) Then
            ___BRDebug.ExitMethod(DebugMode.Normal, "File " & info.Path & " not found")
            Exit Sub
        End If

        'We've received a new segment and are ready to encode from *.wav to *.Mp3
        'We use a randomised delay to:
        ' 1) Smooth the load on the core databases during high stream numbers
        ' 2) Prevent collisions on generated file names
        ' 3) Prevent stepping on other recorders configuring '*.edi' files.

        'First retrieve the min and max values from the registry.

        Dim lMin As Integer = 1000
        Dim lMax As Integer = 10000

        'NB: We use the 32 bit registry key in case any legacy 16 bit apps
        'want to set recording conversion delay values
        Try
            'Reference the 32 bit WOW6432 node in Windows for registry details
            Using rk = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine,
                                               RegistryView.Registry32)
                Using bk = rk.OpenSubKey("SOFTWARE\GaldeLio\Myriad Logging v5", False)
                    ' If the subkey is missing, bk is Nothing and this throws. The catch then
                    ' keeps the defaults for any value not yet read. A non-numeric registry value
                    ' also throws on conversion to Integer.
                    lMin =
                        bk.GetValue("RecordConversionDelayMinMs",
                                    lMin)
                    lMax =
                        bk.GetValue("RecordConversionDelayMaxMs",
                                    lMax)
                End Using 'bk

            End Using 'rk
        Catch ex As Exception
            'Swallow
        End Try

        'Ensure min and max are within bounds
        lMin = ToRange(lMin, 1000, 10000)
        lMax = ToRange(lMax, 1000, 10000)

        'Now get a random value between min and max
        Dim objRandom As New Random
        ' Worked example: min 1000, max 10000 and NextDouble 0.5 give 5500 ms. If max is below
        ' min, the delay falls between max and min instead. The clamp below keeps it within
        ' 1000..10000 ms either way.
        Dim lDelay As Integer = CInt(lMin + objRandom.NextDouble()*(lMax - lMin))

        'Bound it again
        lDelay = ToRange(lDelay, 1000, 10000)

        ___BRDebug.Append($"Sleeping for {lDelay}ms", DebugMode.Normal, DebugIndent.None)

        'Now sleep for a bit
        Sleep(lDelay)

        Dim strName As String = ""
        Dim strPreview As String = ""
        Dim strWorkingFile As String = info.Path
        Dim strEncodeError As String = ""
        Dim AudioConvertResult As Integer
        Dim bPreviewFileCreated As Boolean
        Dim bInsertError As Boolean


        'Now process the other tasks. If the Prefs are not set to add the preview file, then the work file preview will be empty.

        'Only do the convert if we need to, the preferences will take care of whether mp3 is required.
        Dim strPreviewFilename As String = ""
        ' Previews are made only for Professional licences with CreatePreviews on.
        If mFeatures.ProductType = ProductTypeEnum.Professional Then
            'Create a Preview file if required. We copy the original wav file
            If mStream.CreatePreviews Then
                strPreviewFilename = Path.Combine(Path.GetDirectoryName(info.Path),
                                                  Path.GetFileNameWithoutExtension(info.Path) &
                                                  "-preview.wav")
                Try
                    ' The original is copied before conversion. CopyFile without overwrite throws
                    ' if the preview file already exists, and no preview is then made.
                    My.Computer.FileSystem.CopyFile(info.Path, strPreviewFilename)
                    bPreviewFileCreated = True
                Catch ex As Exception
                    ___BRDebug.Append($"Failed to copy original audio file for Preview file : {ex.Message}", DebugMode.Normal, DebugIndent.None)
                End Try
            End If
        Else
            'We dont need to create a Preview file
            ___BRDebug.Append("License is Standard, not creating Preview file", DebugMode.Normal, DebugIndent.None)
        End If


        AudioConvertResult = ModMain.ConvertFileToProductionFormat(mLogReference, strWorkingFile, strName)

        ' On conversion failure the original path is stored and reported in place of the converted
        ' file.
        If AudioConvertResult <> 0 Then
            Dim message = ConverterErrorToString(AudioConvertResult)
            strEncodeError = "Error: Failed to convert file " & info.Path & " to production format: " & message
            strName = info.Path
        End If

        If mFeatures.ProductType = ProductTypeEnum.Professional Then
            'Check the preview creation flag
            If mStream.CreatePreviews Then
                'We need to do this here because the test file length may not be stable in the File Segmentation code.
                If bPreviewFileCreated Then
                    ' A preview is only converted from a successful copy; otherwise strPreview
                    ' stays empty.
                    AudioConvertResult = ModMain.CreatePreviewFile(mLogReference, strPreviewFilename,
                                                                   strPreview)
                Else
                    'Do Nothing as the NewSegmentEncoderComplete will handle this.
                    ___BRDebug.Append("Original file copy failed, not creating Preview file", DebugMode.Normal, DebugIndent.None)
                End If

            Else
                'Do nothing as the NewSegmentEncoderComplete will handle this
                ___BRDebug.Append("Preview audio is disabled, not creating Preview file", DebugMode.Normal, DebugIndent.None)
            End If
        Else
            'We dont need to create a Preview file
            ___BRDebug.Append("License is Standard, not creating Preview file", DebugMode.Normal, DebugIndent.None)
        End If

        'Finally insert a row into the database.

        Dim strInsertError As String = ""

        Try
            SQLDatabase.InsertNewSegment(mstrConn, mStream, strName, strPreview, info.StartTime,
                                         info.EndTime)
        Catch ex As Exception
            bInsertError = True
            strInsertError = String.Format("Failed to insert new Segment row: {0}", ex.Message)
        End Try

        'Send a message to the runtime
        If OpenRuntimeConnection() Then
            Try
                mRuntime.NewSegmentRecorded(strName)
                If bInsertError Then
                    mRuntime.RecorderEvent(Now, strInsertError)
                End If
            Catch ex As Exception

            End Try
            ' The encode error is only sent when the runtime connection opened.
            If String.IsNullOrWhiteSpace(strEncodeError) = False Then
                SendEventToService(strEncodeError)
                strEncodeError = ""
            End If
        End If

        If bInsertError Then
            'Add a fault-tolerant mechanism
            'IF an error occurred trying to insert into the database
            'because the database is down, we need to store the segment
            'file info in a protected folder and make an entry in the registry,
            ' so the next time the recorder runs,
            'the datatbase insert will be retried. This should happen most
            'of the time as part of the canned closedown/startup behaiviour
            'in our automation; but there are no gaurantees (users may choose
            'to kill a recorder mid recorder, too). So, we must store these
            'details using the minimum number of IO (and thus, locking etc) calls.
            ' There is a strong case for using MM files here, too.

            HandleFailedSegmentInsert(mstrConn, mStream, strName, strPreview, info.StartTime, info.EndTime)
        End If

        ___BRDebug.ExitMethod()
    End Sub

End Module
