' Runs the recorder service. Start reads the SQL connection settings from the registry, opens a
' named-pipe comms server, loads every log the database does not mark as deleted as a
' RuntimeStream, and then starts two timers. The processor timer launches external processor
' processes, one per log, choosing first the logs whose last successful run is oldest. It also
' queues clean-up jobs for deleted logs, cache files and old debug files, and checks the database
' size. The disk-space timer stops logs on nearly full drives, restarts them once space returns,
' sends warning emails and submits hourly usage metrics. Comms events add, delete, refresh or
' license-check logs. mLogs, mLogsToRestart and _processors are shared by the timer handlers, the
' comms handlers and the delete thread, and mbRunning is the flag the long loops poll so that Stop
' can end them early.
Imports System.Text.RegularExpressions

Imports GaldeLio.MLCore5
Imports GaldeLio.MLCore5.SQLDatabase
Imports GaldeLio.MLCore5.SyncList

Public Class Runtime : Implements IDisposable

    ''' <summary>
    ''' Each mutex guards one clean-up job. The job calls WaitOne(0), so if a run from an earlier
    ''' tick is still busy the new call returns at once instead of queueing behind it.
    ''' </summary>
    Private _deleteLogsMutex As New Threading.Mutex(False)
    Private _clearNetCacheMutex As New Threading.Mutex(False)
    Private _deleteDebugsMutex As New Threading.Mutex(False)
    ''' <summary>
    ''' Created signalled, so an instance that was never started reads as stopped. Start resets it
    ''' and Stop sets it again.
    ''' </summary>
    Private mStoppedEvent As New Threading.ManualResetEvent(True)

    ''' <summary>
    ''' Empty until Start has read the registry. Every database method below builds its connections
    ''' from this string, so none of them can work before Start.
    ''' </summary>
    Private mConnStr As String = String.Empty
    ''' <summary>
    ''' Holds the loaded logs, at most one per log ID, because LoadLog returns early for an ID that
    ''' is already present. Timer handlers, comms handlers and the delete thread all read and change
    ''' this list.
    ''' </summary>
    Private WithEvents mLogs As New List(Of RuntimeStream)
    ''' <summary>
    ''' Running logs that the service stopped for a reason of its own (changed settings, low disk space);
    ''' the disk-space check starts them again.
    ''' </summary>
    Private mLogsToRestart As New List(Of RuntimeStream)
    ''' <summary>
    ''' Set by Start and cleared first thing in Stop. The clean-up loops test it to abort, and both
    ''' timer handlers test it before restarting their timer.
    ''' </summary>
    Private mbRunning As Boolean
    Private mStartTime As DateTime

    ''' <summary>
    ''' Created in Start rather than here, so it is Nothing until Start runs; Stop and Dispose use
    ''' ?. for that reason.
    ''' </summary>
    Private WithEvents mLogProcessorTimer As Timers.Timer
    ''' <summary>
    ''' Fixed 60-second tick. Its Elapsed handler runs DiskSpaceCheck and then SubmitLogTracking.
    ''' </summary>
    Private WithEvents mDiskSpaceTimer As New Timers.Timer With {.Interval = 60000}
    Private WithEvents mclsComms As New CommsManager
    ''' <summary>
    ''' Starts at construction time, so the first tracking submission comes about an hour after the
    ''' service is created, not at startup.
    ''' </summary>
    Private mLastLogTrackingSent As Date = Now

    Public Sub New()
        BRDebug.EnterMethod()
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns the live list itself, not a copy, so callers see later additions and removals.
    ''' </summary>
    Public ReadOnly Property Logs As List(Of RuntimeStream)
        Get
            Return mLogs
        End Get
    End Property

    ''' <summary>
    ''' Order matters: build the connection string, open the comms server, load the logs, then mark
    ''' the service running and start both timers. Returns False only when the registry settings
    ''' cannot be read. Database failures while loading are logged and Start still returns True.
    ''' </summary>
    Public Function Start() As Boolean
        BRDebug.EnterMethod()

        Dim connSettings As New SQLConnSettings
        ' ReadSettings returning False is the only early exit. No comms server is opened and no
        ' timer is started in that case.
        If Not connSettings.ReadSettings(Microsoft.Win32.RegistryHive.LocalMachine, "SOFTWARE\GaldeLio\Myriad Logging v5\Server") Then
            BRDebug.ExitMethod()
            Return False
        End If
        ' The advanced settings string is used as the whole connection string for every connection
        ' in this class.
        mConnStr = connSettings.AdvancedSettingsString

        Try
            ' Adds a default catalog when none is named. If the string cannot be parsed, the
            ' exception is swallowed and mConnStr stays as read, so the failure shows up later
            ' when a connection is opened.
            Dim connStrBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder(mConnStr)
            If String.IsNullOrWhiteSpace(connStrBuilder.InitialCatalog) Then
                connStrBuilder.InitialCatalog = "MyriadLogging"
                mConnStr = connStrBuilder.ConnectionString
            End If
        Catch ex As Exception : End Try


        '  Start the comms server
        '  --------------------------------------------
        mclsComms.OpenRuntimeGlobalServer("net.pipe://127.0.0.1/MyriadLogging5Comms/RuntimeGlobal")
        '  --------------------------------------------

        Dim sb As System.Data.SqlClient.SqlConnectionStringBuilder = New System.Data.SqlClient.SqlConnectionStringBuilder(mConnStr)
        ' Blanks the credentials on a copy used only for the debug line below. mConnStr keeps
        ' them.
        sb.UserID = ""
        sb.Password = ""

        Dim tmpStr As String = $"Loading Logs from database : '{sb.ToString}'"
        BRDebug.Append(tmpStr)
        ' Runs before mbRunning is set, so logs with Autostart are started while the service still
        ' reads as not running.
        LoadLogs()

        ' mStoppedEvent stays reset while running, and Stop sets it again.
        mStoppedEvent.Reset()
        mbRunning = True

        tmpStr = "Initialising Log Processor Manager"
        BRDebug.Append(tmpStr)

        ' Start up the timer to launch log-processor processes for all running RuntimeStreams.
        mLogProcessorTimer = New Timers.Timer(30000)
        ' If the database read fails, the interval stays at 1 minute. The value read is passed
        ' through ToRange with 1 and 60; for example, a stored 5 gives 5 × 60000 = 300000 ms
        ' between ticks.
        Dim timerInterval As Integer = 1      ' Stored in registry in minutes
        Try

            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()
                ' Start falls back to 1 when the setting is missing, but the timer handler falls
                ' back to 2, so a missing setting changes the interval after the first tick.
                timerInterval = ToRange(ReadSettingFromDatabase(conn, "LogProcessor.Interval", 1), 1, 60)
            End Using
        Catch ex As Exception
            tmpStr = "Error reading log processor timer params:" & ex.Message
            BRDebug.Append(tmpStr)
        End Try
        mLogProcessorTimer.Interval = 60000 * timerInterval
        mLogProcessorTimer.Start()

        mDiskSpaceTimer.Start()

        Start = True
        BRDebug.ExitMethod()

        Return Start

    End Function

    ''' <summary>
    ''' With CloseLogs False the logs keep running and only the timers stop. With True, each log is
    ''' told the service is stopping, then closed, terminated and disposed, and the list is cleared,
    ''' so a later Start reloads everything from the database. The comms server stays open until
    ''' Terminate.
    ''' </summary>
    Public Function [Stop](ByVal CloseLogs As Boolean) As Boolean
        Dim tmpStr As String
        BRDebug.EnterMethod()

        ' Cleared before anything else, so clean-up jobs already running on pool threads leave
        ' their loops and the timer handlers do not restart their timers.
        mbRunning = False
        mDiskSpaceTimer.Stop()

        ' Close logs
        If CloseLogs Then
            tmpStr = "Closing Logs"
            BRDebug.Append(tmpStr)

            For Each log In mLogs
                log.ServiceStopping()
                log.Close()
                log.Terminate()
                log.Dispose()
            Next
            ' Clearing leaves _processors holding entries for the disposed logs. LoadLog only adds
            ' an entry when none exists for the ID.
            mLogs.Clear()
        End If

        ' The processor timer only exists once Start has read the settings.
        mLogProcessorTimer?.Stop()
        mStoppedEvent.Set()

        [Stop] = True
        BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Closes the pipe server opened in Start. Neither Stop nor Dispose closes it, so this call is
    ''' separate from both.
    ''' </summary>
    Public Sub Terminate()
        mclsComms.CloseRuntimeGlobalServer()
    End Sub

    ''' <summary>
    ''' One scheduling record per loaded log. Succeeded is set when that log's processor exits with
    ''' code 0. LastStartTime orders the launch queue, and it defaults to Date.MinValue, so a log
    ''' that has never run sorts first.
    ''' </summary>
    Private Class LogProcessorInfo
        Public Property Log As RuntimeStream
        Public Property LastStartTime As Date
        Public Property Succeeded As Boolean
    End Class

    ''' <summary>
    ''' Runs when a launched processor exits, because the launcher sets EnableRaisingEvents. The
    ''' Using disposes the Process here, since the launcher keeps no reference to it. Any exception
    ''' is swallowed.
    ''' </summary>
    Private Sub LogProcessorExited(sender As Object, e As EventArgs)
        BRDebug.EnterMethod()
        Try
            Using proc = CType(sender, Process)
                RemoveHandler proc.Exited, AddressOf LogProcessorExited
                BRDebug.EnterMethod(, $"Processor {proc.StartInfo.Arguments} Return code: {proc.ExitCode}")
                If proc.ExitCode = 0 Then
                    ' Get the log ID
                    Dim match = System.Text.RegularExpressions.Regex.Match(proc.StartInfo.Arguments, "LR=\d+ ")
                    If match.Success Then
                        ' The trimmed digit string is converted implicitly to Integer. The regex
                        ' guarantees it holds only digits.
                        Dim logId As Integer = match.Value.ToUpper.Replace("LR=", "").Trim
                        Dim processorInfo = _processors.Where(Function(p) p.Log.ID = logId).FirstOrDefault
                        If processorInfo IsNot Nothing Then
                            processorInfo.Succeeded = True
                            ' Records when the successful run started, not when it ended. A log
                            ' whose processor fails keeps Succeeded False and its older start
                            ' time, so it stays near the front of the queue.
                            processorInfo.LastStartTime = proc.StartTime
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception

        End Try
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' One entry per loaded log, added in LoadLog and removed when a log is removed or deleted.
    ''' _maxProcessors and the priority below are overwritten from settings on every processor tick;
    ''' these defaults apply only until the first tick.
    ''' </summary>
    Private _processors As New List(Of LogProcessorInfo)
    Private _maxProcessors As Integer = 2
    Private _logProcessorPriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal

    ''' <summary>
    ''' The name is lowercased and ".exe" is stripped, giving "mlprocessor5" as the process name to
    ''' search for. The caller owns the returned Process objects and disposes them.
    ''' </summary>
    Private Function GetLogProcessors() As Process()
        Return WMIHelper.GetProcessesByName("MLProcessor5.exe".ToLower.Replace(".exe", ""))

    End Function

    ''' <summary>
    ''' Looks up each process's command line through WMI and tests whether it contains
    ''' /LR=&lt;logId&gt; followed by a space. An empty array returns False at once, and any
    ''' exception also gives False, so a WMI failure reads as not running.
    ''' </summary>
    Private Function IsLogProcessorRunning(ByVal logId As Integer, ByRef procs() As Process) As Boolean
        Dim ret As Boolean = False
        Try
            '   Get a list of all command lines used currently.
            '   Search this list for log recorder processes running
            '   with /LR=<id>

            If procs.Count = 0 Then Exit Function
            Using wmi As New WMIHelper
                For Each proc In procs
                    For Each objManagementObject In wmi.Search("SELECT CommandLine FROM Win32_Process WHERE ProcessId = " & proc.Id)
                        If objManagementObject("CommandLine") IsNot Nothing AndAlso objManagementObject("CommandLine").ToString.ToUpper & " " Like "*/LR=" & logId & " *" Then
                            ret = True
                            GoTo returnValue
                        End If
                    Next
                Next
            End Using
        Catch ex As Exception
        End Try
returnValue:
        Return ret
    End Function

    ''' <summary>
    ''' Refreshes the name, root directory and requested state of each loaded log from its database
    ''' row. A log whose row is missing or marked deleted is left as it was. Returns False on any
    ''' exception; logs refreshed before the failure keep their new values.
    ''' </summary>
    Private Function UpdateLogs() As Boolean
        BRDebug.EnterMethod()

        Try
            '   We want to ensure we are loading all logs that
            '   are necessary on this machine.  And then load any new ones, somewhere
            '   in the list.
            '   To do that, ingeniously, we will take the list of all logs that we are
            '   supposed to have at present, we set up new logs for classes not currently active,
            '   and terminate classes not on the list (useful for when DSP boards are 
            '   unplugged during runtime).
            '   As per logs, we won't delete any streams, but will set their active flag to false
            '   and will simply not process their entries if inactive...

            Dim logsPresent As List(Of Int32) = (From log In mLogs Select log.ID).ToList()

            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()

                For Each logId As Integer In logsPresent
                    For Each log In mLogs
                        If log.ID = logId Then
                            ' Filtering out Deleted means a log the database has already marked
                            ' for deletion is neither refreshed nor restarted here.
                            Dim query As String = "USE MyriadLogging;SELECT ID,[StreamType],[Name],[RootDirectory],[RequestedState] FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted & " AND ID = " & log.ID
                            Using comm As New System.Data.SqlClient.SqlCommand(query, conn)
                                Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                                    If dr.Read Then
                                        log.Name = dr.Item("name") & ""
                                        log.RootDirectory = dr.Item("RootDirectory") & ""
                                        ' Val turns the column into a number, which is then
                                        ' assigned to the state property.
                                        log.RequestedState = Val(dr.Item("requestedstate"))
                                        ' Every refreshed log is started again if Autostart is set.
                                        ' Its communications are open since LoadLog.
                                        If log.Autostart Then
                                            log.Start()
                                        End If
                                    End If
                                End Using
                            End Using
                            ' Stops the inner scan once the log with this ID is found, since IDs
                            ' in mLogs are unique.
                            Exit For
                        End If
                    Next
                Next

            End Using
            UpdateLogs = True

        Catch ex As Exception
            UpdateLogs = False
            Dim tmpStr As String = "Exception in UpdateLogs: " & ex.Message
            BRDebug.Append(tmpStr)
        End Try
        BRDebug.ExitMethod()
        Return UpdateLogs


    End Function

    ''' <summary>
    ''' Brings mLogs in line with the IDs in the database that are not marked deleted. SyncList.Sync
    ''' compares the loaded IDs with the database IDs and flags each one: Added IDs are loaded,
    ''' Removed ones are stopped, terminated, disposed and dropped from mLogs and _processors, and
    ''' any NoChange result triggers one UpdateLogs after the loop. Returns False if anything
    ''' throws, with the changes made so far kept.
    ''' </summary>
    Public Function LoadOrUpdateLogs() As Boolean
        BRDebug.EnterMethod()
        Try

            ' Read fully and the connection closed before any log is loaded or removed, because
            ' LoadLog opens connections of its own.
            Dim dbIds As New List(Of Integer)
            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()
                Dim query As String = "USE MyriadLogging;SELECT ID FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted
                Using comm As New System.Data.SqlClient.SqlCommand(query, conn)
                    Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                        While dr.Read
                            dbIds.Add(dr.Item("ID"))
                        End While
                    End Using
                End Using
            End Using

            Dim liveIds As New List(Of Integer)
            For Each log In mLogs
                liveIds.Add(log.ID)
            Next

            Dim syncListResults = SyncList.Sync(liveIds, dbIds)

            ' Handle sync results
            Dim logUpdateRequired As Boolean = False
            For Each syncItem In syncListResults
                Select Case syncItem.Flag
                    Case SyncFlag.NoChange
                        '   For unchanged stream IDs, refresh their settings
                        logUpdateRequired = True
                    Case SyncFlag.Added
                        '   For added stream IDs, Load these logs
                        LoadLog(syncItem.Item)
                    Case SyncFlag.Removed
                        '   For removed stream IDs, get rid of them
                        For Each log In mLogs
                            If log.ID = syncItem.Item Then
                                log.Stop()
                                log.Terminate()
                                log.Dispose()
                                ' Removing from mLogs inside its own For Each is only survivable
                                ' because Exit For follows at once, before the enumerator moves
                                ' on.
                                mLogs.Remove(log)
                                _processors.RemoveAll(Function(p) p.Log.ID = syncItem.Item)
                                Exit For
                            End If
                        Next
                End Select
            Next

            ' A single UpdateLogs refreshes every loaded log, so it runs once however many IDs
            ' were unchanged.
            If logUpdateRequired Then
                UpdateLogs()
            End If

            LoadOrUpdateLogs = True

        Catch ex As Exception
            LoadOrUpdateLogs = False
            BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        BRDebug.ExitMethod()
        Return LoadOrUpdateLogs
    End Function


    ''' <summary>
    ''' Calls LoadLog for each non-deleted ID while this reader is still open. LoadLog opens its own
    ''' connection, so two connections are open for each load. Returns False on any exception; logs
    ''' loaded before the failure stay loaded.
    ''' </summary>
    Public Function LoadLogs() As Boolean
        BRDebug.EnterMethod()

        Try
            '   Load the streams in the application

            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()
                Dim query As String = "USE MyriadLogging;SELECT ID FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted
                Using comm As New System.Data.SqlClient.SqlCommand(query, conn)
                    Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                        While dr.Read
                            LoadLog(dr.Item("id"))
                        End While
                    End Using
                End Using

            End Using

            LoadLogs = True

        Catch ex As Exception
            LoadLogs = False
            BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        BRDebug.ExitMethod()

        Return LoadLogs

    End Function

    ''' <summary>
    ''' Loads one log. It returns early if the ID is already loaded, reads the row, works out the
    ''' license limits, and refuses the log once the limit for its stream type is reached. Otherwise
    ''' it creates and initialises the RuntimeStream, reads Autostart, adds the log, starts it if
    ''' Autostart is set and registers a processor entry. A missing or deleted row does nothing, and
    ''' exceptions are logged. ID is ByRef but never changed.
    ''' </summary>
    Public Sub LoadLog(ByRef ID As Integer)

        BRDebug.EnterMethod(5, "Log ID:" & ID)

        Try

            '   Check first time its not been loaded
            For Each Log In mLogs
                If Log.ID = ID Then
                    BRDebug.ExitMethod(5, "Log already loaded")
                    Exit Sub
                End If
            Next

            '   Load the streams in the application
            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()
                Dim rnd As New Random
                ' Gives each log a record cache between 3000 and 5000 ms. NextDouble lies in [0,
                ' 1), so 0.25 gives 3000 + 500 = 3500 ms.
                Dim recordCacheSizeMs As Integer = ToRange(3000 + 2000 * rnd.NextDouble, 3000, 5000)
                Dim query As String = "USE MyriadLogging;SELECT ID,[Name],[StreamType],[RootDirectory] FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted & " AND ID=" & ID

                Using comm As New System.Data.SqlClient.SqlCommand(query, conn)
                    Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                        If dr.Read Then

                            Dim license As New LicenseEngine.PSLicense
                            With license
                                .ProductID = 176
                                .ProductRegistryKey = "SOFTWARE\PrinoVik\Licensing\Myriad Logging v5\Recorder"
                                .ProductName = "Myriad Logging v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
                            End With

                            ' The license status is only written to the debug log here. Whether
                            ' the log is created depends on the count check below.
                            Dim licStatus = license.GetLicense(False)
                            Dim tmpStr As String = "License state is " & licStatus.ToString
                            BRDebug.Append(tmpStr)
                            ' The first 8 characters of the feature code are dropped, and
                            ' 4-character groups of the rest are read as hex. "&H...&" makes Val
                            ' parse them as a Long, so groups of &H8000 and above stay positive.
                            ' Mid is 1-based, so Mid(features, 5, 4) is characters 5 to 8, the
                            ' same as Substring(4, 4).
                            Dim features = license.FullFeaturesCode.Substring(8)
                            Dim licFeatures As New MLCore5.LicenseFeatures
                            With licFeatures
                                ' Pro is chosen when bit 7 of the first group is set. For example,
                                ' group "0A80" is 2688, and 2688 And 128 = 128, which is nonzero,
                                ' so the product is Pro.
                                .ProductType = IIf(Val("&H" & features.Substring(0, 4) & "&") And 128,
                                                ProductTypeEnum.Pro,
                                                ProductTypeEnum.Standard)
                                ' Keeps bits 1 to 10 of the second group and shifts them down one
                                ' place. For example, "0014" is 20, 20 And 2046 = 20, and 20 / 2
                                ' gives 10 device logs.
                                .AllowedDeviceLogs = Val(Trim((Val("&H" & Mid(features, 5, 4) & "&") And 2046) / 2))
                                ' Keeps bits 8 to 13 of the first group and shifts them down eight
                                ' places. For example, "0A80" is 2688, 2688 And 16128 = 2560, and
                                ' 2560 / 256 gives 10 network logs.
                                .AllowedNetLogs = Val(Trim((Val("&H" & Mid(features, 1, 4) & "&") And 16128) / 256))
                            End With
                            ' Counts the loaded logs of the same stream type as this row. With 2
                            ' device logs allowed and 2 already loaded, a third is refused and
                            ' logged. It gets no RuntimeStream and no processor entry, so
                            ' LoadOrUpdateLogs flags it as Added again on its next run.
                            Dim totalRtsCount = mLogs.Where(Function(l) l.Type = dr.Item("StreamType")).Count
                            ' Every stream type other than SoundCard counts against the network
                            ' allowance.
                            Dim allowedRtsCount As Integer = If(Val(dr.Item("StreamType")) = LoggingAudioFormat.StreamType.SoundCard,
                                                                licFeatures.AllowedDeviceLogs,
                                                                licFeatures.AllowedNetLogs)
                            Dim canStart As Boolean = False
                            If totalRtsCount < allowedRtsCount Then
                                canStart = True
                            End If


                            If canStart = False Then
                                tmpStr = "This Log cannot be started as it is more than is allowed by the license"
                                BRDebug.Append(tmpStr)
                            Else
                                tmpStr = "Creating RuntimeStream"
                                BRDebug.Append(tmpStr)
                                Dim Log As New RuntimeStream(mConnStr,
                                                         dr.Item("ID"),
                                                         dr.Item("Name") & "",
                                                         dr.Item("RootDirectory") & "",
                                                         Val(dr.Item("StreamType")),
                                                         recordCacheSizeMs)
                                ' Initialise runs before Autostart is read and before the log
                                ' joins mLogs, so the log is set up before anything else can reach
                                ' it.
                                Log.Initialise()
                                Dim db As New SQLDatabase(mConnStr)
                                ' The default of 1 makes Autostart on when the setting is missing.
                                ' Any nonzero value counts as on.
                                Log.Autostart = Val(db.GetLogSetting(Log.ID, "General.Autostart", 1)) <> 0
                                mLogs.Add(Log)

                                If Log.Autostart Then Log.Start()
                                ' Keeps _processors to one entry per log ID, even when a log with
                                ' the same ID is loaded again after Stop cleared mLogs.
                                Dim processor = _processors.Where(Function(p) p.Log.ID = Log.ID).FirstOrDefault
                                If processor Is Nothing Then
                                    _processors.Add(New LogProcessorInfo With {.Log = Log})
                                End If

                            End If


                        End If
                    End Using
                End Using
            End Using



        Catch ex As Exception
            BRDebug.AppendException(DebugMode.Normal, ex)
        End Try
        BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' Answers a license query by filling in the LicenseFeatures object the caller passed. The
    ''' results go back only through changes to e.Data.Item2. When the license status is 0, the log
    ''' must also be among the first allowed IDs of its stream type, taken in ascending ID order, or
    ''' its state is set to 1. For example, with 3 network logs allowed and network IDs 4, 7, 9 and
    ''' 12, log 12 gets state 1.
    ''' </summary>
    Private Sub mclsComms_RuntimeGlobal_OnCheckLicense(sender As Object, e As GenericEventArgs(Of Tuple(Of Integer, LicenseFeatures))) Handles mclsComms.RuntimeGlobal_OnCheckLicense
        BRDebug.EnterMethod()
        Dim logId As Integer = e.Data.Item1
        Dim licFeatures As LicenseFeatures = e.Data.Item2

        Dim license As New LicenseEngine.PSLicense
        With license
            .ProductID = 176
            .ProductRegistryKey = "SOFTWARE\PrinoVik\Licensing\Myriad Logging v5\Recorder"
            .ProductName = "Myriad Logging v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
        End With

        Dim licStatus As LicenseEngine.enInvalidLicense
        licStatus = license.GetLicense(False)

        ' Same hex parsing as in LoadLog; both places must stay in step if the feature layout
        ' changes.
        Dim features = license.FullFeaturesCode.Substring(8)
        With licFeatures
            .ProductType = IIf(Val("&H" & features.Substring(0, 4) & "&") And 128,
                            ProductTypeEnum.Pro,
                            ProductTypeEnum.Standard)
            .AllowedDeviceLogs = Val(Trim((Val("&H" & Mid(features, 5, 4) & "&") And 2046) / 2))
            .AllowedNetLogs = Val(Trim((Val("&H" & Mid(features, 1, 4) & "&") And 16128) / 256))
            .LicenseState = licStatus
        End With
        Dim tmpStr = "Allowed Device Logs = " & licFeatures.AllowedDeviceLogs & ", Allowed Net Logs = " & licFeatures.AllowedNetLogs
        BRDebug.Append(tmpStr)
        ' A nonzero status is passed back as the license engine reported it, without the per-log
        ' check.
        If licStatus = 0 Then

            Dim streamType As LoggingAudioFormat.StreamType = GetStreamType(mConnStr, logId)
            Dim allowed As Integer = If(streamType = LoggingAudioFormat.StreamType.SoundCard, licFeatures.AllowedDeviceLogs, licFeatures.AllowedNetLogs)
            Dim found As Boolean = False
            Try
                Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                    conn.Open()
                    ' If allowed is 0, TOP 0 returns no rows, found stays False and the state
                    ' becomes 1.
                    Using comm As New System.Data.SqlClient.SqlCommand("USE MyriadLogging;SELECT TOP " & allowed & " [ID] FROM [Log] WHERE [StreamType]=" & CInt(streamType) & " ORDER BY [ID]", conn)
                        Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                            While dr.Read
                                If Val(dr.Item("ID")) = logId Then
                                    found = True
                                    Exit While
                                End If
                            End While
                        End Using
                    End Using
                End Using
                If Not found Then licFeatures.LicenseState = 1
            Catch ex As Exception
                tmpStr = "Error checking Log counts: " & ex.Message
                BRDebug.Append(tmpStr)
                ' A database failure during the check also denies the log, setting its state to 1.
                licFeatures.LicenseState = 1
            End Try
        End If
        license = Nothing
        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Does the work on a background thread so the comms call returns at once. The thread stops the
    ''' log, removes it from mLogs and _processors, disposes it, waits a second and marks it deleted
    ''' in the database. Its files and rows are removed later by DeleteLogs on a processor tick. If
    ''' the ID is not loaded, nothing is done, not even the database mark.
    ''' </summary>
    Private Sub mclsComms_RuntimeGlobal_OnDeleteLog(sender As Object, e As GenericEventArgs(Of Integer)) Handles mclsComms.RuntimeGlobal_OnDeleteLog
        Dim logId = e.Data
        BRDebug.EnterMethod()

        With New Threading.Thread(Sub()
                                      Dim deletedLog As RuntimeStream = Nothing
                                      For Each log In mLogs
                                          If log.ID = logId Then
                                              deletedLog = log
                                              log.Stop()
                                              Exit For
                                          End If
                                      Next
                                      If deletedLog IsNot Nothing Then
                                          mLogs.Remove(deletedLog)
                                          deletedLog.Dispose()

                                          ' Remove any processor null-ing it's reference to the Log, and remove the log from the list...
                                          For index = _processors.Count - 1 To 0 Step -1
                                              If _processors(index).Log.ID = logId Then
                                                  _processors.RemoveAt(index)
                                              End If
                                          Next

                                          Threading.Thread.Sleep(1000)
                                          ' Marked after the pause, so that the Stopped state that
                                          ' Stop writes in the background can't overwrite it.
                                          SQLDatabase.MarkLogAsDeleted(mConnStr, logId)

                                      End If
                                  End Sub) With {.IsBackground = True, .Priority = Threading.ThreadPriority.AboveNormal}
            .Start()
        End With

        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Only a running log is stopped and queued for restart. A log that is already stopped is left
    ''' alone. The handler returns only after the log reports it is no longer running.
    ''' </summary>
    Private Sub mclsComms_RuntimeGlobal_OnLogSettingsChanged(sender As Object, e As GenericEventArgs(Of Integer)) Handles mclsComms.RuntimeGlobal_OnLogSettingsChanged
        BRDebug.EnterMethod()

        For Each log In mLogs
            If log.ID = e.Data Then
                If log.IsRunning Then
                    log.Stop()
                    ' Blocks the comms caller, polling every 500 ms until the log has stopped.
                    ' Restarting is left to the disk-space check, which starts the stopped logs of
                    ' mLogsToRestart when Autostart is set.
                    Do While log.IsRunning
                        Threading.Thread.Sleep(500)
                    Loop
                    ' The same log can be added more than once by repeated settings changes. The
                    ' disk-space check clears the whole list in one go.
                    mLogsToRestart.Add(log)
                End If
                Exit For
            End If
        Next

        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' LoadLog returns early for an ID that is already loaded, so a repeated notification loads
    ''' nothing new. A log refused by the license limit is not loaded here either.
    ''' </summary>
    Private Sub mclsComms_RuntimeGlobal_OnNewLogCreated(sender As Object, e As GenericEventArgs(Of Integer)) Handles mclsComms.RuntimeGlobal_OnNewLogCreated
        LoadLog(e.Data)

    End Sub

    ''' <summary>
    ''' Empty: the call reaching the handler is all a ping does.
    ''' </summary>
    Private Sub mclsComms_RuntimeGlobal_OnPing(sender As Object, e As EventArgs) Handles mclsComms.RuntimeGlobal_OnPing
    End Sub

    Private disposedValue As Boolean

    ''' <summary>
    ''' Releases the timers, the event and the mutexes. It does not stop or dispose the logs and
    ''' does not close the comms server; Stop and Terminate are separate calls.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                mStoppedEvent?.Dispose()
                mLogProcessorTimer?.Dispose()
                mDiskSpaceTimer?.Dispose()
                _deleteLogsMutex?.Dispose()
                _clearNetCacheMutex?.Dispose()
                _deleteDebugsMutex?.Dispose()

            End If

        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Runs at most once an hour. It sends one "Logging.Log&lt;n&gt;.Settings" event per loaded
    ''' log, numbered 1, 2, 3 in list order, with settings read through Stream.Load, then one
    ''' "Logging.Statistics" event with counts and total disk size.
    ''' </summary>
    Public Sub SubmitLogTracking()

        '   Log tracking happens every hour
        If Now - mLastLogTrackingSent < TimeSpan.FromHours(1) Then Exit Sub

        ' One dictionary is reused for every log's event and cleared only before the statistics
        ' event, so keys set only in some branches, such as the bit rates, can carry over from an
        ' earlier log into a later one's event.
        Dim eventMetrics As New System.Collections.Generic.Dictionary(Of String, Double)

        Dim deviceLogCount As Integer
        Dim networkLogCount As Integer
        '   Enumerate logs
        Dim driveSizes As New Dictionary(Of String, Long)
        Dim index As Integer = 1
        For Each log In Me.mLogs

            Dim stream As New MLCore5.Stream
            stream.Load(mConnStr, log.ID, True, True, True)
            Select Case stream.StreamType
                Case LoggingAudioFormat.StreamType.SoundCard
                    deviceLogCount += 1
                Case LoggingAudioFormat.StreamType.NetworkStream
                    networkLogCount += 1
            End Select
            ' Negating a Boolean turns True, which is -1 in VB, into 1 and False into 0. The other
            ' negated flags below work the same way.
            eventMetrics("autoStart") = -stream.AutoStart
            eventMetrics("logType") = stream.StreamType
            eventMetrics("productionFormatType") = stream.ProductionFormat.Format
            eventMetrics("productionFormatFreq") = stream.ProductionFormat.Frequency
            eventMetrics("productionFormatChannels") = stream.ProductionFormat.Channels
            If stream.ProductionFormat.Format = LoggingAudioFormat.FileFormat.MP3 Then
                eventMetrics("productionFormatBitRate") = stream.ProductionFormat.BitRate
            End If
            eventMetrics("standardAfterHours") = stream.StandardiseAfterHours
            If stream.StandardiseAfterHours > 0 Then
                eventMetrics("standardFormatType") = stream.StandardFormat.Format
                eventMetrics("standardFormatFreq") = stream.StandardFormat.Frequency
                eventMetrics("standardFormatChannels") = stream.StandardFormat.Channels
                If stream.StandardFormat.Format = LoggingAudioFormat.FileFormat.MP3 Then
                    eventMetrics("standardFormatBitRate") = stream.StandardFormat.BitRate
                End If
            End If
            eventMetrics("archiveAfterHours") = stream.ArchiveAfterHours
            If stream.ArchiveAfterHours > 0 Then
                eventMetrics("archiveFormatType") = stream.ArchiveFormat.Format
                eventMetrics("archiveFormatFreq") = stream.ArchiveFormat.Frequency
                eventMetrics("archiveFormatChannels") = stream.ArchiveFormat.Channels
                If stream.ArchiveFormat.Format = LoggingAudioFormat.FileFormat.MP3 Then
                    eventMetrics("archiveFormatBitRate") = stream.ArchiveFormat.BitRate
                End If
            End If
            eventMetrics("deleteAfterHours") = stream.DeleteAfterHours
            eventMetrics("captureStreamMetadata") = -stream.CaptureMetadata
            eventMetrics("hardCoreLines") = stream.Hardware.Connections.Count
            eventMetrics("silenceDetectorEnabled") = -stream.EnableSilenceDetector
            eventMetrics("silencePulseEnabled") = -stream.PulseHardwareLine
            eventMetrics("silenceDetectorChannels") = stream.SilenceDetectorChannels
            eventMetrics("dabEnabled") = -stream.DABEnabled
            eventMetrics("dabPassThruEnabled") = -stream.DABPassThruEnabled
            eventMetrics("twitterEnabled") = -stream.CaptureTweets
            eventMetrics("nowPlayingEnabled") = -stream.ImportNowPlaying

            '   Drive sizes
            Dim rootDrive As String = stream.RootDirectory.Substring(0, 1)
            Dim di = My.Computer.FileSystem.GetDriveInfo(rootDrive)
            If Not driveSizes.ContainsKey(rootDrive) Then driveSizes(rootDrive) = 0
            ' The drive's total size is added once for each log on that drive.
            driveSizes(rootDrive) += di.TotalSize

            TrackingClass.AppMetrics.TrackEvent($"Logging.Log{index}.Settings", Nothing, eventMetrics)
            index += 1
        Next
        eventMetrics.Clear()
        '   Get some values from the DB
        Dim db As New SQLDatabase(mConnStr)
        Dim rs As LogStreamSettings = db.GetAppSettings()
        ' Counts recording devices separately from the logs, so the figure covers devices whether
        ' or not a log uses them.
        eventMetrics("recordingDevicesCount") = ClientRecorder.EnumerateCaptureDevices()
        eventMetrics("soundcardLogsCount") = deviceLogCount
        eventMetrics("streamingLogsCount") = networkLogCount
        eventMetrics("hardwareServersCount") = db.GetHardwareServers().Count
        eventMetrics("totalDiskSpace") = driveSizes.Values.Sum
        TrackingClass.AppMetrics.TrackEvent("Logging.Statistics", Nothing, eventMetrics)

        ' Updated only after both events are sent. If anything throws earlier, the caller swallows
        ' it and the next minute's tick tries again.
        mLastLogTrackingSent = Now

    End Sub

    ''' <summary>
    ''' Deletes debug files that are too old. The folder is the registry value DebugPath if present,
    ''' otherwise BRDebug.DebugFolder. Files matching each pattern are searched in all subfolders,
    ''' and those older than Application.MaxDebugFileAgeDays (default 10) are deleted. A run still
    ''' in progress makes a new call return at once. Unlike the other clean-up jobs, it does not
    ''' test mbRunning.
    ''' </summary>
    Private Sub DeleteDebugFiles()
        Dim fileTypes As New List(Of String)
        Dim parentFolder As String = BRDebug.DebugFolder

        If _deleteDebugsMutex.WaitOne(0) Then
            BRDebug.EnterMethod()

            Try


                fileTypes.Add("MLRecorder5-*")
                fileTypes.Add("MLConverter5.*")
                fileTypes.Add("MLConverterCore5.*")
                fileTypes.Add("MLRecorderCore5-*")
                fileTypes.Add("MLRecorderInstance5.*")
                fileTypes.Add("MLRecorderService5.*")
                fileTypes.Add("MLRecorderUi5.*")
                fileTypes.Add("MLPlayback5.*")
                fileTypes.Add("MLPlaybackCore5.*")
                fileTypes.Add("BrHardCoreService5.*")
                fileTypes.Add("GaldeLio.Common5.*")
                fileTypes.Add("MyriadLoggingPlaybackEngine.*")
                fileTypes.Add("SilenceDetector*.bmp")
                fileTypes.Add("MLTwitter.*")
                fileTypes.Add("GaldeLio.OpusAudio5.*")
                fileTypes.Add("GaldeLio.Multimedia5.*")
                fileTypes.Add("GaldeLio.MLCore5.*")


                Using regRoot = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\GaldeLio\", False)
                    If regRoot IsNot Nothing Then
                        ' GetValue returns parentFolder itself when the value is absent, so the
                        ' default folder survives.
                        parentFolder = regRoot.GetValue("DebugPath", parentFolder)
                    End If
                End Using

                Dim tmpStr As String = "Debug files directory is: " & parentFolder
                BRDebug.Append(tmpStr)

                If My.Computer.FileSystem.DirectoryExists(parentFolder) Then

                    Dim maxFileAgeDays As Integer = 10
                    Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                        conn.Open()
                        maxFileAgeDays = DatabaseFn.ReadSettingFromDatabase(Of Integer)(conn, "Application.MaxDebugFileAgeDays", 10)
                    End Using
                    For Each fileType In fileTypes
                        Dim fileList = My.Computer.FileSystem.GetFiles(parentFolder, FileIO.SearchOption.SearchAllSubDirectories, fileType)
                        For Each file In fileList
                            Dim fi = My.Computer.FileSystem.GetFileInfo(file)
                            If fi IsNot Nothing Then
                                ' DateDiff with Day counts calendar-day boundaries crossed, not
                                ' whole 24-hour spans. With the default of 10, a file last written
                                ' 11 days ago is deleted and one written 10 days ago is kept.
                                If DateDiff(DateInterval.Day, fi.LastWriteTime, Now) > maxFileAgeDays Then
                                    Try
                                        My.Computer.FileSystem.DeleteFile(file)
                                        tmpStr = "Deleted debug file " & file
                                        BRDebug.Append(tmpStr)
                                        Threading.Thread.Sleep(20)
                                    Catch ex As Exception
                                        tmpStr = "Failed to delete debug file " & file & ": " & ex.Message
                                        ' A file that cannot be deleted is logged and skipped. The
                                        ' loop carries on with the rest.
                                        BRDebug.Append(tmpStr)
                                    End Try
                                End If
                            End If
                        Next
                    Next

                End If
            Catch ex As Exception
                Dim tmpStr As String = "Error deleting debug files: " & ex.Message
                BRDebug.Append(tmpStr)
            End Try

            ' Placed after the Try, so the mutex is released even when the clean-up throws.
            _deleteDebugsMutex.ReleaseMutex()
            BRDebug.ExitMethod()
        End If
    End Sub

    Private Sub RunDbccCommands()

    End Sub

    ''' <summary>
    ''' Deletes cached audio files. It reads the extension list (pipe-separated), the file age
    ''' (clamped to 5 to 60 minutes) and the configured cache path, and adds the user's
    ''' InternetCache folder. It then collects matching files in each path's root and its first
    ''' level of subfolders, and finally deletes those older than the age. Collecting happens before
    ''' deleting, and every loop stops once mbRunning is cleared.
    ''' </summary>
    Public Sub ClearInternetCache()

        If _clearNetCacheMutex.WaitOne(0) Then
            BRDebug.EnterMethod()
            With New SQLDatabase(mConnStr)
                Dim paths As New List(Of String)
                Dim extensions() As String
                Dim clearAfterMinutes As Integer
                Try
                    Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                        conn.Open()
                        ' The default list is used only when the setting is missing. An empty
                        ' stored value gives one pattern, "*.", after the normalising loop below.
                        extensions = DatabaseFn.ReadSettingFromDatabase(conn, "LogProcessor.ClearCacheExtensions", "mp3|wav|wma|aac|dat").Split("|")
                        Dim frequency As Integer = DatabaseFn.ReadSettingFromDatabase(Of Integer)(conn, "LogProcessor.ClearCacheFrequency", 5)
                        clearAfterMinutes = ToRange(frequency, 5, 60)
                        paths.Add(DatabaseFn.ReadSettingFromDatabase(conn, "LogProcessor.CachePath", ""))
                    End Using
                    For ptr = 0 To extensions.GetUpperBound(0)
                        ' Makes every entry a glob pattern. For example, "mp3|.wav" becomes
                        ' "*.mp3" and "*.wav".
                        If Not extensions(ptr).StartsWith(".") Then
                            extensions(ptr) = "." & extensions(ptr)
                        End If
                        extensions(ptr) = "*" & extensions(ptr)
                    Next
                    Dim tmpStr = "Extensions are: " & Join(extensions, ",") & "; age is " & clearAfterMinutes
                    BRDebug.Append(tmpStr)
                    Try
                        paths.Add(System.Environment.GetFolderPath(Environment.SpecialFolder.InternetCache))
                    Catch ex As Exception
                        tmpStr = "SpecialFolder InternetCache error:" & ex.Message
                        BRDebug.Append(tmpStr)
                    End Try

                    Dim files As New List(Of String)
                    Dim fileCount As Integer = 0

                    For Each path In paths
                        If Not mbRunning Then Exit For
                        ' An empty cache-path setting adds an empty entry, which is skipped here.
                        If Not String.IsNullOrWhiteSpace(path) Then
                            tmpStr = "Clearing path " & path
                            BRDebug.Append(tmpStr)
                            ' This block checks permissions to use for the path.
                            Dim infoPermissions As New Security.Permissions.FileIOPermission(Security.Permissions.PermissionState.None)
                            infoPermissions.AllLocalFiles = Security.Permissions.FileIOPermissionAccess.AllAccess
                            infoPermissions.SetPathList(Security.Permissions.FileIOPermissionAccess.AllAccess, path)

                            Try
                                infoPermissions.Demand()
                            Catch e As Security.SecurityException
                                Dim msg As String = e.Message
                                '   do nothing for now...
                            End Try

                            ' Find all folders and subfolders within the path and delete them
                            Try

                                ' Add the files from the root of the folder.
                                Dim found = extensions.SelectMany(Function(pattern) System.IO.Directory.GetFiles(path, pattern, System.IO.SearchOption.TopDirectoryOnly))
                                For Each foundFile In found
                                    files.Add(foundFile)
                                    fileCount += 1
                                Next
                            Catch ex As Exception
                                tmpStr = ex.Message
                                BRDebug.Append(tmpStr)
                            End Try
                            ' GetDirectories sits outside the inner Try blocks, so a failure here
                            ' is caught only by the outer handler, which ends the whole pass
                            ' before any file is deleted.
                            Dim directories() As String = System.IO.Directory.GetDirectories(path, "*")
                            For Each folder In directories
                                If Not mbRunning Then Exit For
                                Try
                                    ' Add the files in the folder.
                                    Dim found = extensions.SelectMany(Function(pattern) System.IO.Directory.GetFiles(folder, pattern, System.IO.SearchOption.TopDirectoryOnly))
                                    For Each foundFile In found
                                        files.Add(foundFile)
                                        fileCount += 1
                                    Next
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                    Next
                    '   Finally delete the files.  This is done here in case the
                    '   program aborted while searching for files.
                    For Each file In files
                        If Not mbRunning Then Exit For
                        Try
                            ' Both sides of the comparison are in UTC. With an age of 5 minutes, a
                            ' file last written at 10:00 UTC is deleted by the first pass after
                            ' 10:05 UTC.
                            If My.Computer.FileSystem.GetFileInfo(file).LastWriteTimeUtc.AddMinutes(clearAfterMinutes) < Now.ToUniversalTime Then
                                My.Computer.FileSystem.DeleteFile(file)
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                Catch ex As Exception
                    BRDebug.AppendException(ex)
                End Try
            End With

            _clearNetCacheMutex.ReleaseMutex()
            BRDebug.ExitMethod()
        End If

    End Sub

    ''' <summary>
    ''' Physically removes logs whose database state is Deleted. For each one it deletes the month
    ''' folders under each year folder, the log's rows in the related tables, its network share and
    ''' root directory, then its Log row, and finally its entries in the drive's catalogue file.
    ''' mbRunning is tested between stages. Because the Log row is deleted last, a log cut short by
    ''' Stop still has its row in the Deleted state and is picked up again on the next run.
    ''' </summary>
    Public Sub DeleteLogs()
        If _deleteLogsMutex.WaitOne(0) Then
            BRDebug.EnterMethod()

            Try
                Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                    conn.Open()
                    Dim deleteLogs As List(Of Integer) = GetLogsIdsWithState(conn, LogState.Deleted)
                    Dim rootDirectory As String = ""
                    Dim sharepath As String = ""
                    Dim name As String = ""
                    Dim foundLog As Boolean
                    For Each deleteLog As Integer In deleteLogs
                        If Not mbRunning Then Exit For
                        Try
                            Dim query As String = "USE MyriadLogging;SELECT [RootDirectory],[SharePath],[Name] FROM [Log] WHERE ID = " & deleteLog
                            Using comm As New System.Data.SqlClient.SqlCommand(query, conn)
                                Using dr As System.Data.SqlClient.SqlDataReader = comm.ExecuteReader
                                    If dr.Read Then
                                        rootDirectory = dr("RootDirectory") & ""
                                        ' Backslashes are stripped from the share name before it
                                        ' is passed to net share below.
                                        sharepath = (dr("SharePath") & "").Replace("\", "")
                                        name = dr("Name") & ""
                                        foundLog = True
                                    Else
                                        rootDirectory = ""
                                        sharepath = ""
                                        foundLog = False
                                    End If

                                End Using
                            End Using
                        Catch ex As Exception
                            Dim tmpStr As String = "Error reading Log parameters from database: " & ex.Message
                            BRDebug.Append(tmpStr)
                            foundLog = False
                        End Try
                        ' When the row cannot be read, the log is skipped for this run and retried
                        ' on the next.
                        If foundLog Then

                            '   Delete crates and crate tree
                            If My.Computer.FileSystem.DirectoryExists(rootDirectory) Then
                                '   Start with month folders (only recurse 1 level
                                '   at this level) and the delete crate folders
                                For Each yearFolder In My.Computer.FileSystem.GetDirectories(rootDirectory, FileIO.SearchOption.SearchTopLevelOnly, "*")
                                    If Not mbRunning Then Exit For
                                    For Each monthFolder In My.Computer.FileSystem.GetDirectories(yearFolder, FileIO.SearchOption.SearchTopLevelOnly, "*")
                                        Try
                                            IO.Directory.Delete(monthFolder, True)
                                        Catch ex As Exception
                                        End Try
                                    Next
                                Next
                            End If

                            If Not mbRunning Then Exit For

                            '   Delete entries from the database tables
                            Dim deleteQueries = <Queries>
                                USE <%= "MyriadLogging" %>
                                DELETE FROM [Events] WHERE [LogId] = <%= deleteLog %>;
                                DELETE FROM [EPG] WHERE [LogId] = <%= deleteLog %>
                                DELETE FROM [HardwareSubs] WHERE [LogId] = <%= deleteLog %>;
                                DELETE FROM [LogSettings] WHERE [LogId] = <%= deleteLog %>;
                                DELETE FROM [LogInfo] WHERE [LogId] = <%= deleteLog %>;
                                DELETE FROM [Segment] WHERE [LogId] = <%= deleteLog %>;
                                DELETE FROM [SettingsV5] WHERE [Item] LIKE 'Email.Last.<%= deleteLog %>.%';
                              </Queries>
                            Try
                                Using comm As New System.Data.SqlClient.SqlCommand(deleteQueries.Value, conn)
                                    comm.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                Dim tmpStr As String = "Error running delete queries: " & ex.Message
                                BRDebug.Append(tmpStr)
                            End Try

                            If Not mbRunning Then Exit For

                            '   Now do the sharepath
                            If My.Computer.FileSystem.DirectoryExists(rootDirectory) Then
                                If Not String.IsNullOrWhiteSpace(sharepath) Then
                                    Using pr As New Process
                                        pr.StartInfo.FileName = "net"
                                        ' Runs "net share <name> \\<machine> /DELETE" with quotes
                                        ' stripped from the name, then waits for it to exit. A
                                        ' nonzero exit code is only logged.
                                        pr.StartInfo.Arguments = "share """ & sharepath.Replace("""", "") & """ \\" & My.Computer.Name & " /DELETE"
                                        pr.StartInfo.UseShellExecute = False

                                        Try
                                            pr.Start()
                                            pr.WaitForExit()
                                            If pr.ExitCode <> 0 Then
                                                Dim strExp As String = "Error deleting share on " & rootDirectory & ": NET SHARE exit code: " & pr.ExitCode
                                                BRDebug.Append(strExp)
                                            End If
                                        Catch ex As Exception
                                        End Try
                                    End Using
                                End If


                                Try
                                    My.Computer.FileSystem.DeleteDirectory(rootDirectory, FileIO.DeleteDirectoryOption.DeleteAllContents)
                                Catch ex As Exception
                                    Dim tmpStr As String = "Error deleting directory " & rootDirectory & ":  " & ex.Message
                                    BRDebug.Append(tmpStr)
                                End Try

                            End If

                            '   Delete the log
                            Try
                                Using comm As New System.Data.SqlClient.SqlCommand("USE MyriadLogging;DELETE FROM [Log] WHERE ID = " & deleteLog, conn)
                                    comm.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                Dim tmpStr = "Error deleting Log from Log table: " & ex.Message
                                BRDebug.Append(tmpStr)
                            End Try


                            ' The catalogue file sits at the root of the log's drive. Matching
                            ' entries are gathered first and removed afterwards, because removing
                            ' from cat.Items while iterating it would break the enumeration. The
                            ' file is rewritten only when at least one entry was found.
                            Dim catalogueFile = System.IO.Path.GetPathRoot(rootDirectory)
                            catalogueFile = System.IO.Path.Combine(catalogueFile, "MyriadLoggingCatalogue\MyriadLogging5DefaultCatalogue.cat")
                            If CheckFileExists(catalogueFile) Then
                                Dim cat As New Catalogue
                                If cat.Read(catalogueFile) Then
                                    ' Lazy creates the list only when the first matching entry
                                    ' appears.
                                    Dim LogItems As New Lazy(Of List(Of Catalogue.CatalogueEntry))
                                    Dim foundInCatalogue As Boolean
                                    For Each item In cat.Items
                                        If item.ID = deleteLog Then
                                            LogItems.Value.Add(item)
                                            foundInCatalogue = True
                                        End If
                                    Next
                                    If foundInCatalogue Then
                                        For Each item In LogItems.Value
                                            cat.Items.Remove(item)
                                        Next
                                        cat.Write(catalogueFile)
                                    End If
                                End If
                            End If
                        End If
                    Next


                End Using
            Catch ex As Exception
            End Try

            _deleteLogsMutex.ReleaseMutex()
            BRDebug.ExitMethod()
        End If
    End Sub


    ''' <summary>
    ''' Reads the size of the current database's files from sys.master_files. Sizes there are counts
    ''' of 8 KB pages, so size × 8 / 1024 gives MB; for example, 131072 pages is 1024 MB. If the
    ''' data, log or total size exceeds Application.DatabaseSizeWarningMb (default 1024), a
    ''' throttled email goes to the admin list. A total of exactly 1024 MB sends nothing, since the
    ''' test is strictly greater.
    ''' </summary>
    Private Sub CheckDatabaseSize()
        BRDebug.EnterMethod()

        Dim dataFileSizeMb As Decimal = Decimal.Zero
        Dim logFileSizeMb As Decimal = Decimal.Zero
        Dim totalFileSizeMb As Decimal = Decimal.Zero
        Dim thresholdMb As Decimal = 1024
        Try

            '   Get the file sizes
            '   --------------------------
            Dim queries = <Command>
                    USE <%= "MyriadLogging" %>;
                    SELECT 
                          log_size_mb = CAST(SUM(CASE WHEN type_desc = 'LOG' THEN size END) * 8. / 1024 AS DECIMAL(8,2))
                        , row_size_mb = CAST(SUM(CASE WHEN type_desc = 'ROWS' THEN size END) * 8. / 1024 AS DECIMAL(8,2))
                        , total_size_mb = CAST(SUM(size) * 8. / 1024 AS DECIMAL(8,2))
                    FROM sys.master_files WITH(NOWAIT)
                    WHERE database_id = DB_ID()
                    GROUP BY database_id
                          </Command>

            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()

                Using comm As New System.Data.SqlClient.SqlCommand(queries.Value, conn)
                    Using dr = comm.ExecuteReader
                        ' With no row returned, all three sizes stay zero and no email is sent.
                        If dr.Read Then
                            dataFileSizeMb = Val(dr("row_size_mb") & "")
                            logFileSizeMb = Val(dr("log_size_mb") & "")
                            totalFileSizeMb = Val(dr("total_size_mb") & "")
                        End If
                    End Using
                End Using

                thresholdMb = ReadSettingFromDatabase(conn, "Application.DatabaseSizeWarningMb", 1024D)

            End Using

            If totalFileSizeMb > thresholdMb Or logFileSizeMb > thresholdMb Or dataFileSizeMb > thresholdMb Then
                Dim diagnosticStr As String = "The database file sizes for the Myriad Logging v5 database are listed below.  The database data file or the database log file may have become too large.<br/><br/>"
                ' {0} is a line break and {1} a non-breaking space, so each line of the email ends
                ' with two breaks and each value is preceded by two spaces.
                diagnosticStr &= String.Format("Database data file size (Mb): {1}{1}{2}{0}{0}Database log file size (Mb): {1}{1}{3}{0}{0}Total file sizes (Mb): {1}{1}{4}{0}{0}", "<br/>", "&nbsp;", dataFileSizeMb, logFileSizeMb, totalFileSizeMb)
                With New Email(mConnStr)
                    .Subject = "Database size warning"
                    .EnabledSettingName = "Application.EnableEmail.DatabaseSize"
                    .UseThrottling = True
                    .ThrottleSettingName = "Application.EmailThrottle.DatabaseSize"
                    .FrequencySettingName = "Application.EmailFrequency.DatabaseSize"
                    .LastSentSettingName = "Email.LastSent.DatabaseSize"
                    .EmailBody = diagnosticStr
                    .EmailType = Email.EmailTypeEnum.emtDatabaseSize
                    .SendToAdminList = True
                    .SendEmail()
                End With
            End If

        Catch ex As Exception
            Dim tmpStr As String = "Error checking database size: " & ex.Message
            BRDebug.Append(tmpStr)
        End Try

        BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Stops its timer for the whole handler so ticks never overlap. It then re-reads the interval,
    ''' the concurrency limit and the processor priority, launches processors, queues the three
    ''' clean-up jobs, checks the database size, and restarts the timer only while the service is
    ''' running. If a settings read fails, the values already held are kept.
    ''' </summary>
    Private Async Sub mLogProcessorTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mLogProcessorTimer.Elapsed
        BRDebug.EnterMethod()
        mLogProcessorTimer.Stop()


        Dim timerInterval As Integer = 1
        Try
            Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
                conn.Open()

                timerInterval = ToRange(ReadSettingFromDatabase(conn, "LogProcessor.Interval", 2), 1, 60)
                ' The default of 20 is also the upper limit, so at most 20 processors run at once.
                _maxProcessors = ToRange(ReadSettingFromDatabase(conn, "LogProcessor.ConcurrentProcessors", 20), 1, 20)
                ' Stored values 1, 2 and 3 map to BelowNormal, Normal and AboveNormal. Any other
                ' value gives Normal.
                Select Case ReadSettingFromDatabase(conn, "LogProcessor.Priority", 2)
                    Case 3 : _logProcessorPriority = Threading.ThreadPriority.AboveNormal
                    Case 1 : _logProcessorPriority = Threading.ThreadPriority.BelowNormal
                    Case 2 : _logProcessorPriority = Threading.ThreadPriority.Normal
                    Case Else : _logProcessorPriority = Threading.ThreadPriority.Normal
                End Select
            End Using
        Catch ex As Exception : End Try
        mLogProcessorTimer.Interval = 60000 * timerInterval
        ' Awaited, and the launcher waits 4 seconds after each launch, so a pass that launches n
        ' processors delays the clean-up jobs by at least 4n seconds.
        Await LaunchNextLogProcessorAsync()


        '   Clear/clean directories
        '   -----------------------

        '   Delete Log files
        Threading.ThreadPool.QueueUserWorkItem(AddressOf DeleteLogs)

        '   Clear internet cache
        Threading.ThreadPool.QueueUserWorkItem(AddressOf ClearInternetCache)

        '   Delete debug files
        Threading.ThreadPool.QueueUserWorkItem(AddressOf DeleteDebugFiles)

        '   Run DBCC
        RunDbccCommands()

        ' Runs on this handler's own thread, so a slow database query delays the timer restart.
        CheckDatabaseSize()

        If mbRunning Then mLogProcessorTimer.Start()
        BRDebug.ExitMethod()
    End Sub

    Private Async Function LaunchNextLogProcessorAsync() As Task
        BRDebug.EnterMethod()
        ' The process snapshot is taken once per pass, so processors launched in this pass are not
        ' in it; running counts them too, against the concurrency setting. The snapshot is disposed
        ' in the Finally block.
        Dim procs = GetLogProcessors()
        Dim running As Integer = procs.Count
        Try

            Try

                BRDebug.Append(5, "Processors in list: " & Join((From p In _processors Select CStr(p.Log.ID)).ToArray, ", "))
                ' When every entry has succeeded, every flag is reset and a new round begins. An
                ' empty list also meets the condition, and there is then nothing to reset.
                If _processors.Where(Function(p) p.Succeeded).ToList.Count = _processors.Count Then
                    '   If all processors are successful, reset their successful flag
                    For Each p In _processors
                        p.Succeeded = False
                    Next
                End If
                ' Only entries that have not yet succeeded are visited, oldest start time first.
                ' For example, with a limit of 2, one processor already running and three logs
                ' waiting, one is launched, running reaches 2, and the loop ends.
                For Each info In (From p In _processors Where Not p.Succeeded Order By p.LastStartTime)
                    Dim log As RuntimeStream = info.Log
                    If log Is Nothing Then
                        Continue For
                    End If
                    If IsLogProcessorRunning(log.ID, procs) Then
                        Continue For
                    End If
                    ' Tested after the already-running check, so a log whose processor is still
                    ' running never uses up a launch slot.
                    If running >= _maxProcessors Then
                        Exit For
                    End If

                    Try
                        Dim log_processor As New Process
                        AddHandler log_processor.Exited, AddressOf LogProcessorExited
                        log_processor.EnableRaisingEvents = True

                        log_processor.StartInfo.FileName = IO.Path.Combine(My.Application.Info.DirectoryPath, "MLProcessor5.exe")
                        ' LogProcessorExited reads the log ID back from these arguments using the
                        ' "LR=<digits> " pattern. Changing this format without changing that regex
                        ' would stop success from ever being recorded.
                        log_processor.StartInfo.Arguments = $"/LR={log.ID} /PR={CInt(_logProcessorPriority)}"
                        log_processor.StartInfo.UseShellExecute = False
                        BRDebug.Append(5, $"Launching processor for Log {log.ID}({log.Name})")
                        log_processor.Start()
                        running += 1
                        ' A launch that throws is swallowed before running is incremented, so a
                        ' failed launch takes no slot.
                        Await Task.Delay(4000)
                    Catch : End Try

                Next
            Catch : End Try

        Finally
            ' Disposes the snapshot taken at the start. Processors launched in this pass are not
            ' in it and are disposed by LogProcessorExited.
            For Each proc In procs
                proc?.Dispose()
                proc = Nothing
            Next
        End Try
        BRDebug.ExitMethod()
    End Function

    ''' <summary>
    ''' Builds the list of drives to check from the DiskSpace.Disks setting (comma-separated, first
    ''' character of each entry) plus each loaded log's root drive, with duplicates removed. Only
    ''' drives of a type not listed below, such as fixed disks, are measured. Under 500 MB free puts
    ''' the drive on the stop list; free space at or below the threshold puts it on the warning
    ''' list. For example, with a threshold of 2000 MB, 1.2 GB free gives a warning and 400 MB free
    ''' stops that drive's logs.
    ''' </summary>
    Private Async Function DiskSpaceCheck(sender As Object, e As Timers.ElapsedEventArgs) As Task
        BRDebug.EnterMethod()
        ' The timer stays stopped for the whole check and is started again at the end while the
        ' service runs, so a slow check never overlaps the next tick.
        mDiskSpaceTimer.Stop()
        ' The database last-accessed time is updated on every tick, before any drive is checked.
        Await SQLDatabase.UpdateDatabaseLastAccessedTime(mConnStr)
        '   Check free disk space on local disks holding a log root-directory
        '   or listed in the settings.  Email the admin user when the space
        '   is low, and stop the logs on disks that are nearly full.

        Dim threshold As Long = 500       'in Mb
        Dim disks As String()

        '   Get settings
        Dim sendEmail As Boolean
        Dim sendStopEmail As Boolean
        Using conn As New System.Data.SqlClient.SqlConnection(mConnStr)
            conn.Open()
            '   Get email settings.
            sendEmail = ReadSettingFromDatabase(Of Integer)(conn, "Application.EnableEmail.LowDiskSpace", -1) <> 0
            sendStopEmail = ReadSettingFromDatabase(Of Integer)(conn, "Application.EnableEmail.LogsStoppedLowDiskSpace", -1) <> 0

            disks = Split(ReadSettingFromDatabase(conn, "DiskSpace.Disks", ""), ",")
            ' The threshold is in MB, from 500 to the largest value whose bytes still fit in a Long.
            threshold = ToRange(ReadSettingFromDatabase(Of Long)(conn, "DiskSpace.Threshold", 500), 500, 8796093022207)
        End Using

        Dim disksToCheck As New List(Of String)
        Dim disk As String
        ' Blank entries, including the single empty entry that an empty setting gives, are
        ' skipped.
        For Each disk In (From s In disks Where s.Trim.Length > 0)
            disksToCheck.Add(disk.Substring(0, 1))
        Next

        '   Add log root drives
        For Each Log In mLogs
            If Log IsNot Nothing Then
                disksToCheck.Add(Log.RootDirectory.Substring(0, 1))
            End If
        Next
        disksToCheck = disksToCheck.Distinct.ToList

        Dim spaceCritical As New List(Of Tuple(Of String, String))
        Dim infoErrors As New List(Of Tuple(Of String, String))
        Dim disksStopCritical As New List(Of String)

        Dim diagnosticInfo = "Edit the Disks option in Myriad Logging Recorder"
        For Each deviceStr In disksToCheck
            Try

                ' An exception from this lookup or from the free-space read is recorded as a read
                ' error for that drive, and the loop moves on to the next.
                Dim diskInfo As System.IO.DriveInfo = My.Computer.FileSystem.GetDriveInfo(deviceStr)
                Select Case diskInfo.DriveType
                    Case IO.DriveType.CDRom
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"CD-ROM drives cannot be checked for free space.  {diagnosticInfo}"))
                        Continue For
                    Case IO.DriveType.Network
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"Network drives cannot be checked for free space.  {diagnosticInfo}"))
                        Continue For
                    Case IO.DriveType.NoRootDirectory
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"The drive does not have a root directory.  {diagnosticInfo}"))
                        Continue For
                    Case IO.DriveType.Ram
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"The drive is a RAM drive.  {diagnosticInfo}"))
                        Continue For
                    Case IO.DriveType.Removable
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"Removable drives cannot be checked for free space.  {diagnosticInfo}"))
                        Continue For
                    Case IO.DriveType.Unknown
                        infoErrors.Add(New Tuple(Of String, String)(deviceStr, $"The drive type could not be determined.  {diagnosticInfo}"))
                        Continue For

                End Select

                Dim drvFreeBytes As Int64 = diskInfo.AvailableFreeSpace
                ' 500 × 1024 × 1024 = 524288000, which fits in an Integer. The threshold product
                ' uses the Long threshold, so it cannot overflow within the clamped range.
                If drvFreeBytes < 500 * 1024 * 1024 Then
                    disksStopCritical.Add(deviceStr.ToUpper)
                ElseIf drvFreeBytes <= threshold * 1024 * 1024 Then
                    spaceCritical.Add(New Tuple(Of String, String)(deviceStr, diskInfo.AvailableFreeSpace.ToString))
                End If

            Catch ex As Exception
                infoErrors.Add(New Tuple(Of String, String)(deviceStr, ex.Message))
            End Try
        Next


        '   Sort out stopped logs
        disksStopCritical = disksStopCritical.Distinct.ToList

        '   Email if we get critical errors
        If (spaceCritical.Count Or infoErrors.Count) <> 0 Then
            Dim sb As New Text.StringBuilder("")
            For Each spaceItem In spaceCritical
                ' The free space was stored as a string and is passed as a string to FormatBytes.
                sb.Append($"<font style='color:red'>WARNING</font>&nbsp;&nbsp;Drive {spaceItem.Item1} only has {ByteFormatter.FormatBytes(spaceItem.Item2)} of available free space.<br/><br/>")
            Next

            If infoErrors.Count Then
                sb.Append("<p></p>")
                For Each infoError In infoErrors
                    sb.Append($"<font style='color:blue'>ERROR</font>&nbsp;&nbsp;Free space on drive {infoError.Item1} could not be read:&nbsp;&nbsp;{infoError.Item2}<br/><br/>")
                Next
            End If
            With New GaldeLio.MLCore5.Email(mConnStr)
                .Subject = "Low Disk Space Warning"
                .EnabledSettingName = "Application.EnableEmail.LowDiskSpace"
                .UseThrottling = True
                .ThrottleSettingName = "Application.EmailThrottle.LowDiskSpace"
                .FrequencySettingName = "Application.EmailFrequency.LowDiskSpace"
                .LastSentSettingName = "Email.LastSent.LowDiskSpace"
                .EmailBody = sb.ToString
                .EmailType = GaldeLio.MLCore5.Email.EmailTypeEnum.emtDiskSpace
                .SendToAdminList = True
                .DefaultFrequency = 5
                .SendEmail()
            End With
        End If

        'V4: Stop Logs on critical disks...
        If disksStopCritical.Count Then

            Dim CriticalLogNames As New List(Of String)
            Dim tmpStr = "Not enough free space to run Logs - logs must be stopped."
            BRDebug.Append(tmpStr)
            For Each drvStr In disksStopCritical
                For Each log In mLogs
                    ' The drive is compared by its first letter, in upper case, on both sides.
                    If log.State = LogState.Running AndAlso log.RootDirectory.Substring(0, 1).ToUpper = drvStr.ToUpper Then
                        log.AddMessage(Now.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS) & " Stopping Log due to insufficient disk space.")
                        '   Give the add message time to write the debug text to file!
                        Threading.Thread.Sleep(1000)
                        log.Stop()
                        mLogsToRestart.Add(log)
                        CriticalLogNames.Add(log.Name)
                        tmpStr = "Sending Logs stopped email"
                        BRDebug.Append(tmpStr)

                        With New GaldeLio.MLCore5.Email(mConnStr)
                            .Subject = "Logs Stopped - Low Disk Space"
                            .EnabledSettingName = "Application.EnableEmail.LogsStoppedLowDiskSpace"
                            .UseThrottling = True
                            .ThrottleSettingName = "Application.EmailThrottle.LogsStoppedLowDiskSpace"
                            .FrequencySettingName = "Application.EmailFrequency.LogsStoppedLowDiskSpace"
                            .LastSentSettingName = "Email.LastSent.LogsStoppedLowDiskSpace"
                            .EmailBody = $"<br/><br/>{Join(CriticalLogNames.ToArray(), "<br/><br/>")}"
                            .EmailType = GaldeLio.MLCore5.Email.EmailTypeEnum.emtLogsStoppedLowDiskSpace
                            .SendToAdminList = True
                            .DefaultFrequency = 30
                            .SendEmail()
                        End With
                    End If
                Next
            Next


        Else

            '   Start any stopped logs on good disks
            '   Log restart.  We should only restart if runtime wants it running,
            '   if it is not acting as backup, and the log has autostart set.
            '   The processor server will pick up stopped logs and launch processes for it.
            For Each Log In mLogs
                ' A stopped log is restarted only if Autostart is set and either its requested
                ' state is Running or the service itself stopped it.
                If Log.State = LogState.Stopped AndAlso (Log.RequestedState = LogState.Running OrElse mLogsToRestart.Contains(Log)) AndAlso Log.Autostart Then
                    Log.Start()
                End If
            Next
            ' Every listed log leaves the list at the first check with space, restarted or not.
            mLogsToRestart.Clear()
        End If

        If mbRunning Then mDiskSpaceTimer.Start()
        BRDebug.ExitMethod()
    End Function

    Private Async Sub mDiskSpaceTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles mDiskSpaceTimer.Elapsed
        ' Stopped before the await, since a timer tick can arrive while the previous check is
        ' still running.
        mDiskSpaceTimer.Stop()

        Try
            Await DiskSpaceCheck(sender, e)
            ' Inside the same Try as the disk check, so tracking is skipped on any tick where the
            ' check throws.
            SubmitLogTracking()
        Catch ex As Exception : End Try

        ' The timer is restarted even if the disk check or tracking throws, unless the service
        ' stopped meanwhile.
        If mbRunning Then mDiskSpaceTimer.Start()
    End Sub

End Class
