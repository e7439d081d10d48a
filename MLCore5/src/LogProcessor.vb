' Runs one maintenance pass over a single recorded log. It loads the log's settings and target
' audio formats from the database, deletes expired Segment, Events and EPG rows and expired hour
' directories, converts aged segments to the archive and standard formats through an external
' converter process, and finally clears stale temp and job files. Start runs the whole pass
' synchronously on the caller's thread through Run, which calls each stage in a fixed order on one
' open connection and checks a cancel flag between stages. Stop sets that flag and blocks on a
' ManualResetEvent until Run finishes, so only a call from another thread can end a pass early.
' Problems collected by the stages are emailed to administrators at the end when a database
' setting enables it. The disk layout read is RootDirectory, then day directories named with an
' eight-digit year-month-day, then hour directories whose names begin with two hour digits.
Imports System.IO
Imports System.Text
Imports GaldeLio.Common5
Imports GaldeLio.Common5.DatabaseProvider
Imports GaldeLio.Multimedia5
Imports GaldeLio.OpusAudio
Imports System.Data.SqlClient
Imports GaldeLio.HardwareServiceCore5
Imports System.Threading

''' <summary>
''' One instance serves one log ID. The constructor sets only that ID, and ReadLog fills the
''' remaining LogInfo fields at the start of each pass.
''' </summary>
Public Class LogProcessor
    Implements IDisposable
    ''' <summary>
    ''' Raised synchronously on the processing thread. It carries the log ID and a readable status
    ''' line for start, completion, counts of processed items and per-file failures.
    ''' </summary>
    Event Message(ByVal sender As Object, ByVal e As LogProcessorEventArgs)
    ''' <summary>
    ''' Run uses this for its shared connection, and ConvertFile and the error Email use it for
    ''' their own, so it must be set before Start.
    ''' </summary>
    Public Property ConnectionStr As String = ""
    ''' <summary>
    ''' The executable started once per conversion, with a single /JOB= argument naming the
    ''' generated job file.
    ''' </summary>
    Public Property ConverterPath As String = ""
    ''' <summary>
    ''' Cleared when each pass starts. It then holds the message of the last exception caught in
    ''' ReadLog or Run.
    ''' </summary>
    Public Property LastError As String = ""

    Private _IsRunning As Boolean
    ''' <summary>
    ''' Reset when Start begins and set when Run ends. Stop waits on it until the pass in progress
    ''' is over.
    ''' </summary>
    Private _RunDone As New ManualResetEvent(False)
    ''' <summary>
    ''' The value is in milliseconds, so 600000 is ten minutes. It is written into the job file as
    ''' Timeout and is also how long ConvertFile waits before killing the converter.
    ''' </summary>
    Private _converterTimeout As Integer = 600000
    ''' <summary>
    ''' Checked between stages in Run and after each file in the conversion loops. A cancelled pass
    ''' also skips the error email.
    ''' </summary>
    Private _Cancelled As Boolean
    ''' <summary>
    ''' The list is created only when the first problem is added. This lets Run use IsValueCreated
    ''' to tell whether there is anything to email.
    ''' </summary>
    Private _Problems As New Lazy(Of List(Of String))
    ''' <summary>
    ''' Its hour thresholds start at Integer.MaxValue until ReadLog overwrites them.
    ''' </summary>
    Private _LogInfo As New LogProcessorStreamInfo

    Public Sub New(ByVal logId As Integer)
        _LogInfo.ID = logId
    End Sub

    ''' <summary>
    ''' Returns the same instance the pass works on, so a caller sees the values ReadLog loaded.
    ''' </summary>
    Public ReadOnly Property LogInfo As LogProcessorStreamInfo
        Get
            Return _LogInfo
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when a pass is already running. Otherwise it runs the whole pass before
    ''' returning True, whatever the stages hit, because their errors are caught and kept in
    ''' LastError and the problem list.
    ''' </summary>
    Public Function Start() As Boolean
        If _IsRunning Then Return False
        Debug.EnterMethod()
        RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Processor started"))
        _IsRunning = True
        Me.LastError = ""
        ' Resetting before Run means a concurrent Stop waits for this pass, not for the signal
        ' left by an earlier one.
        _RunDone.Reset()
        _Cancelled = False
        Run()
        ' Run has already set the event on every path through it, so this second Set changes
        ' nothing for waiters.
        _RunDone.Set()
        _IsRunning = False
        RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Processor completed"))
        Debug.ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Returns at once when idle. Otherwise it blocks until Run ends. Because the conversion loops
    ''' look at the flag only after each file, the wait can last as long as the conversion in
    ''' progress, which is bounded by the converter timeout.
    ''' </summary>
    Public Function [Stop]() As Boolean
        If Not _IsRunning Then Return True
        Debug.EnterMethod()
        _Cancelled = True
        'Wait for thread to stop
        _RunDone.WaitOne()
        _IsRunning = False
        Debug.ExitMethod()
        Return True
    End Function


    ''' <summary>
    ''' Fills _LogInfo from the Log row and from the two format entries in LogSettings. If
    ''' RequestedState is Deleted, the code leaves the Try before loading anything, so the earlier
    ''' or default values stay and the format reads are skipped too. The function always returns
    ''' True. Failures go to LastError and, for a positive ID, to the Message event.
    ''' </summary>
    Private Function ReadLog(ByVal conn As SqlConnection) As Boolean
        Debug.EnterMethod()
        Try
            'Read log settings
            Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT ID,Name,RequestedState,StandardiseAfterHours,ArchiveAfterHours,DeleteAfterHours,RootDirectory,AudioFrequency FROM Log WHERE ID = " & _LogInfo.ID, conn)
                Using rdr As SqlDataReader = sqlCmd.ExecuteReader
                    With _LogInfo
                        If rdr.Read Then
                            'Validate RequestedState
                            If rdr("RequestedState") = ModCommon.LogDbState.Deleted Then Exit Try

                            'Otherwise continue
                            .ID = Val(rdr("ID"))
                            .Name = rdr("Name") & ""
                            ' A stored value of 0 disables the matching stage, because each stage
                            ' returns early when its threshold is zero or less.
                            .StandardiseAfterHours = ToRange(Val(rdr("StandardiseAfterHours")), 0, Integer.MaxValue)
                            .ArchiveAfterHours = ToRange(Val(rdr("ArchiveAfterHours")), 0, Integer.MaxValue)
                            .DeleteAfterHours = ToRange(Val(rdr("DeleteAfterHours")), 0, Integer.MaxValue)
                            .RootDirectory = rdr("RootDirectory") & ""
                            ' The trailing separator matters because later code builds paths by
                            ' plain concatenation of RootDirectory with relative segment and job
                            ' file names, and strips RootDirectory back out with Replace.
                            If Not .RootDirectory.EndsWith(Path.DirectorySeparatorChar) Then .RootDirectory &= Path.DirectorySeparatorChar

                        Else
                            'Don't process
                            .StandardiseAfterHours = Integer.MaxValue
                            .ArchiveAfterHours = Integer.MaxValue
                            .DeleteAfterHours = Integer.MaxValue
                        End If
                    End With
                End Using
            End Using

            'Read Standard Format
            Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM LogSettings WHERE [Name] = 'Audio.StandardFormat' AND LogId = " & _LogInfo.ID, conn)
                Using rdr As SqlDataReader = sqlCmd.ExecuteReader
                    If rdr.Read Then
                        _LogInfo.StandardFormat = LoggingAudioFormat.FromString(rdr("Value"))
                    Else
                        ' With no setting the format stays Nothing, and ConvertFile then returns
                        ' False for every segment of the standardise stage without touching any
                        ' file.
                        _LogInfo.StandardFormat = Nothing
                    End If
                End Using
            End Using

            'Read Archive Format
            Using sqlCmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM LogSettings WHERE [Name] = 'Audio.ArchiveFormat' AND LogId = " & _LogInfo.ID, conn)
                Using rdr As SqlDataReader = sqlCmd.ExecuteReader
                    If rdr.Read Then
                        _LogInfo.ArchiveFormat = LoggingAudioFormat.FromString(rdr("Value"))
                    Else
                        ' The same rule applies to the archive stage when no archive format is
                        ' configured.
                        _LogInfo.ArchiveFormat = Nothing
                    End If
                End Using
            End Using

            ' Cleared only when every read has succeeded without an exception.
            LastError = ""

        Catch ex As Exception
            Debug.Append("Exception in ReadLogParameters: " & ex.Message)
            LastError = ex.Message
            ' No event is raised for an ID of zero or less, but LastError is still set.
            If _LogInfo.ID > 0 Then RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, "Failed to Initialise Log Processor for Log: " & ex.Message))
        End Try

        Debug.ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Stage order is rows, then files, then archive, then standardise, then temp and job cleanup.
    ''' ConvertFile updates the database through its own connection, because conn has a reader open
    ''' while each file is converted.
    ''' </summary>
    Private Function Run() As Boolean

        Debug.EnterMethod()

        Dim logProcessorEmailOnError As Boolean
        Try
            Using conn As New SqlConnection(ConnectionStr)
                conn.Open()
                ' A nonzero setting enables the problem email at the end of the pass. It is read
                ' before ReadLog, so it applies even when loading the log fails.
                logProcessorEmailOnError = DatabaseFn.ReadSettingFromDatabase(Of Integer)(conn, "LogProcessor.EmailOnFail", 0, False) <> 0
                'Read information about log files.
                If _Cancelled Then Exit Try
                ' The return value is ignored. If loading fails, the stages run with whatever
                ' LogInfo already held.
                ReadLog(conn)

                DeleteExpiredRows(conn)

                If _Cancelled Then Exit Try
                DeleteExpiredFiles()

                'Archive files
                If _Cancelled Then Exit Try
                ' Archiving runs before standardising. A segment already past both thresholds is
                ' therefore converted once, straight to the archive format, since the standardise
                ' query excludes archived rows.
                DoArchiveStage(conn)

                'Standardise files
                If _Cancelled Then Exit Try
                DoStandardiseStage(conn)

                'Cleanup temporary files
                If _Cancelled Then Exit Try
                CleanupTempFiles()

                'Clear job files
                ClearJobFiles()
            End Using

        Catch ex As Exception
            LastError = ex.Message
            ' An exception that escapes a stage ends the pass here and becomes one more emailed
            ' problem.
            _Problems.Value.Add("An exception occurred in the Run method : " & ex.Message)
            Debug.Append(String.Format("Error processing Log in {0}", ex.Message))
        End Try

        ' The email goes out only when the pass was not cancelled, the setting is on and at least
        ' one problem was recorded.
        If Not _Cancelled Then
            If (logProcessorEmailOnError) AndAlso (_Problems.IsValueCreated) Then
                ' The first 20 problems are joined, each followed by a break tag. For example,
                ' with 25 problems the body holds 20 lines and then the line "There were an
                ' additional 5 problems."
                Dim errorString = String.Concat((From str In _Problems.Value
                                                 Select str & "</br>").Take(20))

                If Not String.IsNullOrWhiteSpace(errorString) Then

                    If _Problems.Value.Count > 20 Then errorString = errorString & "There were an additional " & (_Problems.Value.Count - 20).ToString & " problems.</br>"

                    Dim SendEmail As New Email(ConnectionStr)
                    With SendEmail
                        .Subject = "Log Processor Errors"
                        .LogId = _LogInfo.ID
                        .LogName = _LogInfo.Name
                        .EnabledSettingName = "Application.EnableEmail.LogProcessorErrors"
                        .EmailBody = errorString
                        .EmailType = Email.EmailTypeEnum.LogProcessorErrors
                        .SendToAdminList = True
                        .SendEmail()
                    End With

                End If
            End If
        End If
        ' Setting the event here wakes a waiting Stop as soon as the email step is done, before
        ' Start raises its completion message.
        _RunDone.Set()
        Debug.ExitMethod()
        Return True
    End Function

    ''' <summary>
    ''' Walks RootDirectory, then each day directory, then each hour directory. Every hour directory
    ''' whose start hour falls before the cutoff is deleted, and day directories left empty are then
    ''' removed. The cutoff is UTC truncated to the hour: with DeleteAfterHours 48 at 10:37 UTC, the
    ''' cutoff is 10:00 two days earlier, so that day's 09 directory is deleted and its 10 directory
    ''' is kept.
    ''' </summary>
    Private Sub DeleteExpiredFiles()
        ' A threshold of zero or less turns file deletion off.
        If _LogInfo.DeleteAfterHours <= 0 Then Return

        Debug.EnterMethod()
        Dim deleteDate = DateTime.UtcNow - TimeSpan.FromHours(_LogInfo.DeleteAfterHours)
        Dim searchDir = _LogInfo.RootDirectory

        'Only delete on hour
        deleteDate = New DateTime(deleteDate.Year, deleteDate.Month, deleteDate.Day, deleteDate.Hour, 0, 0)

        Try

            'Find all Day Directories
            For Each dayDir As String In My.Computer.FileSystem.GetDirectories(searchDir, FileIO.SearchOption.SearchTopLevelOnly, "*")
                Dim hourDirs = My.Computer.FileSystem.GetDirectories(dayDir, FileIO.SearchOption.SearchTopLevelOnly, "*")
                Dim curDir As New IO.DirectoryInfo(dayDir)

                'Find all Hour Directories
                For Each hourDir In hourDirs
                    ' The day name is parsed inside the hour loop. A day directory with no hour
                    ' subdirectories is therefore never parsed and goes straight to the empty
                    ' check.
                    Dim year As Integer = Val(curDir.Name.Substring(0, 4))
                    Dim month As Integer = Val(curDir.Name.Substring(4, 2))
                    Dim day As Integer = Val(curDir.Name.Substring(6, 2))
                    Dim hourInfo As New IO.DirectoryInfo(hourDir)
                    Dim hour As Integer = Val(hourInfo.Name.Substring(0, 2))

                    Dim dirDate As New DateTime(year, month, day, hour, 0, 0)
                    'Check if this directory is older than the deleteDate.
                    If dirDate < deleteDate Then
                        Try
                            My.Computer.FileSystem.DeleteDirectory(hourDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Catch ex As Exception
                            ' A failed hour deletion is reported through the Message event, and
                            ' the walk continues.
                            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, String.Format("Failed to delete expired audio directory {0} : {1}", hourDir, ex.Message)))
                        End Try
                    End If
                Next

                'If dayDir is empty then delete it.
                Dim itemList = My.Computer.FileSystem.GetDirectories(dayDir, FileIO.SearchOption.SearchAllSubDirectories, "*").ToList
                itemList.AddRange(My.Computer.FileSystem.GetFiles(dayDir, FileIO.SearchOption.SearchAllSubDirectories, "*").ToList)
                If itemList.Count = 0 Then
                    Try
                        My.Computer.FileSystem.DeleteDirectory(dayDir, FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Catch ex As Exception
                    End Try
                End If
            Next

        Catch ex As Exception
            Debug.AppendException(ex)
        Finally
            Debug.ExitMethod()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the log's Segment rows whose EndTime is older than DeleteAfterHours. It then deletes
    ''' Events and EPG rows that ended before the earliest remaining segment's start. It returns the
    ''' number of segment rows removed.
    ''' </summary>
    Private Function DeleteExpiredRows(ByVal conn As SqlConnection) As Integer
        If _LogInfo.DeleteAfterHours <= 0 Then Return 0

        Debug.EnterMethod()
        Dim rowsDeleted As Integer

        Dim sw = Stopwatch.StartNew()
        Try
            'Read log settings
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = " & _LogInfo.ID, conn)
                ' A log marked Deleted leaves the Try before any delete, so the function returns 0
                ' and raises no message.
                If cmd.ExecuteScalar = ModCommon.LogDbState.Deleted Then Exit Try

            End Using
            'Delete old file entries
            Dim tran As SqlTransaction = Nothing
            Try
                Using cmd As SqlCommand = conn.CreateCommand
                    ' The command is tied to the transaction because SqlClient rejects commands on
                    ' a connection with a pending local transaction unless they carry it.
                    tran = conn.BeginTransaction
                    cmd.Connection = conn
                    cmd.Transaction = tran
                    cmd.CommandText = "USE MyriadLogging;DELETE FROM [Segment] WHERE LogID = @LogID AND [EndTime] < DATEADD(hour, @DeleteHours,SYSUTCDATETIME())"
                    ' The hours are negated so DATEADD moves the cutoff back from now. For
                    ' example, 72 becomes -72, which gives the time three days ago.
                    cmd.Parameters.AddWithValue("@DeleteHours", -_LogInfo.DeleteAfterHours)
                    cmd.Parameters.AddWithValue("@LogID", _LogInfo.ID)
                    rowsDeleted = cmd.ExecuteNonQuery
                    tran.Commit()
                End Using
            Catch ex As Exception
                ' A failed segment delete is rolled back and swallowed. rowsDeleted stays 0, and
                ' the Events and EPG deletions still run.
                If tran IsNot Nothing Then tran.Rollback()
            Finally
                If tran IsNot Nothing Then tran.Dispose()
            End Try

            'Delete old events rows
            Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [Events] WHERE LogID = @LogId AND [EndTime] < ISNULL((SELECT MIN(startTime) FROM [Segment] WHERE LogId = @LogId), SYSUTCDATETIME())", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.ExecuteNonQuery()
            End Using


            'Delete old EPG rows
            Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [EPG] WHERE LogID = @LogId AND [EndTime] < ISNULL((SELECT MIN(startTime) FROM [Segment] WHERE LogId = @LogId), SYSUTCDATETIME())", conn)
                cmd.Parameters.AddWithValue("@LogId", _LogInfo.ID)
                cmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Debug.AppendException(ex)
        End Try

        ' Only the segment count is reported. Events and EPG deletions raise no message.
        If rowsDeleted > 0 Then
            Dim msg As New StringBuilder("")
            msg.Append(String.Format("Deleted {0} expired row{1} (time taken {2})", rowsDeleted, If(rowsDeleted = 1, "", "s"), ModGeneral.RoundUpToSecond(sw.Elapsed).ToString))
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If

        Debug.ExitMethod()
        Return rowsDeleted
    End Function

    ''' <summary>
    ''' Converts at most 10 segments per pass to StandardFormat. These are segments that ended more
    ''' than StandardiseAfterHours ago and are neither standardised nor archived. A success sets the
    ''' Standardised flag, so later passes pick up the rest. A failed segment keeps its flags and is
    ''' selected again next time.
    ''' </summary>
    Private Sub DoStandardiseStage(ByVal conn As SqlConnection)
        If _LogInfo.StandardiseAfterHours <= 0 Then Exit Sub

        Debug.EnterMethod()
        Dim numberFilesProcessed As Integer

        Dim sw = Stopwatch.StartNew
        Try

            'Read log settings
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = " & _LogInfo.ID, conn)
                ' For a log marked Deleted, the stage does nothing and reports nothing.
                If cmd.ExecuteScalar = ModCommon.LogDbState.Deleted Then
                    'Skip
                Else
                    Using cmdSegment As New SqlCommand(String.Format("USE {0};SELECT TOP 10 [ID],[Filename] FROM [Segment] WHERE LogID = {1} AND [EndTime] < DATEADD(hour,-{2}, SYSUTCDATETIME()) AND [Standardised]=0 AND [Archived]=0", _
                                                                     "MyriadLogging", _LogInfo.ID, _LogInfo.StandardiseAfterHours), conn)
                        Using rdrSegment As SqlDataReader = cmdSegment.ExecuteReader
                            'Handle empty file list.
                            If Not rdrSegment.HasRows Then
                                Debug.Append("No files to Standardise")
                                Exit Try
                            End If
                            While rdrSegment.Read
                                Debug.Append(String.Format("Standardising {0}", rdrSegment("Filename")))
                                Try
                                    ' Errors in one file, including database update errors thrown
                                    ' by ConvertFile, are logged, and the loop moves on to the
                                    ' next row.
                                    If ConvertFile(_LogInfo, Val(rdrSegment("ID")), rdrSegment("Filename") & "", _LogInfo.StandardFormat, False) Then
                                        numberFilesProcessed += 1
                                    End If
                                Catch ex As Exception
                                    Debug.Append(String.Format("Failed to convert file {0} : {1}", rdrSegment("Filename") & "", ex.Message))
                                End Try

                                ' Cancellation is honoured only between files, never during a
                                ' conversion.
                                If _Cancelled Then
                                    Exit While
                                End If
                            End While
                        End Using
                    End Using
                End If
            End Using
        Catch ex As Exception
            Debug.AppendException(ex)
        End Try

        If numberFilesProcessed <> 0 Then
            Dim msg As New StringBuilder("")
            msg.Append(String.Format("Standardised {0} file{1} (time taken {2})", numberFilesProcessed, If(numberFilesProcessed = 1, "", "s"), ModGeneral.RoundUpToSecond(sw.Elapsed).ToString))
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If

        Debug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Works like the standardise stage, but it selects up to 10 unarchived segments whatever their
    ''' Standardised flag. It converts them to ArchiveFormat with ToArchiveFormat True, which marks
    ''' both flags on success.
    ''' </summary>
    Private Sub DoArchiveStage(ByVal conn As SqlConnection)
        If _LogInfo.ArchiveAfterHours <= 0 Then Exit Sub

        Debug.EnterMethod()
        Dim numberFilesProcessed As Integer

        Dim sw = Stopwatch.StartNew
        Try
            'Read log settings
            Using cmd As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = " & _LogInfo.ID, conn)
                If cmd.ExecuteScalar = ModCommon.LogDbState.Deleted Then
                    'Skip
                Else
                    Using cmdFiles As New SqlCommand(String.Format("USE {0};SELECT TOP 10 [ID],[Filename] FROM [Segment] WHERE LogID = {1} AND [EndTime] < DATEADD(hour,-{2}, SYSUTCDATETIME()) AND [Archived]=0", _
                                                                     "MyriadLogging", _LogInfo.ID, _LogInfo.ArchiveAfterHours), conn)
                        Using rdrFiles As SqlDataReader = cmdFiles.ExecuteReader
                            'Handle empty file list.
                            If Not rdrFiles.HasRows Then
                                Debug.Append("No more files to Archive")
                                Exit Try
                            End If
                            While rdrFiles.Read
                                Debug.Append(String.Format("Archiving {0}", rdrFiles("Filename")))
                                Try
                                    If ConvertFile(_LogInfo, Val(rdrFiles("ID")), rdrFiles("Filename") & "", _LogInfo.ArchiveFormat, True) Then
                                        numberFilesProcessed += 1
                                    End If
                                Catch ex As Exception
                                    Debug.Append(String.Format("Failed to convert file {0} : {1}", rdrFiles("Filename") & "", ex.Message))
                                End Try
                                ' As in standardising, a Stop takes effect only after the current
                                ' file's conversion returns.
                                If _Cancelled Then Exit While
                            End While
                        End Using
                    End Using
                End If
            End Using

        Catch ex As Exception
            Debug.AppendException(ex)
        End Try

        If numberFilesProcessed > 0 Then
            Dim msg As New StringBuilder("")
            msg.Append(String.Format("Archived {0} file{1} (time taken {2})", numberFilesProcessed, If(numberFilesProcessed = 1, "", "s"), ModGeneral.RoundUpToSecond(sw.Elapsed).ToString))
            RaiseEvent Message(Me, New LogProcessorEventArgs(_LogInfo.ID, msg.ToString))
        End If

        Debug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Removes *.job files at the top level of RootDirectory, where ConvertFile writes its job
    ''' files, once DateDiff counts an hour or more since their creation.
    ''' </summary>
    Private Sub ClearJobFiles()
        Debug.EnterMethod()
        Try
            Dim jobfiles = Directory.EnumerateFiles(_LogInfo.RootDirectory, "*.job", SearchOption.TopDirectoryOnly)
            For Each f In jobfiles
                Try
                    Dim file = My.Computer.FileSystem.GetFileInfo(f)
                    'Is the job file more than an hour old?
                    If DateDiff(DateInterval.Hour, file.CreationTime, Now) >= 1 Then
                        Debug.Append("Need to delete " & f)
                        Try
                            My.Computer.FileSystem.DeleteFile(f)
                        Catch ex As Exception
                            ' A job file that cannot be deleted is added to the emailed problems.
                            ' Any other per-file error is ignored.
                            _Problems.Value.Add("Could not delete job file " & f & " : " & ex.Message)
                            Debug.Append("Error deleting " & f & ":" & ex.Message)
                        End Try
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Debug.Append("Error deleting job files: " & ex.Message)
        End Try

        Debug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Converts one segment file. It resolves the source path, probes the source format, writes a
    ''' key=value job file and runs the converter, waiting up to the timeout. On success it stores
    ''' the new relative filename and flags in the Segment row. It returns True only when the
    ''' converter exits with code 0. Database errors are not caught here and reach the stage loop.
    ''' </summary>
    Private Function ConvertFile(ByRef LogInfo As LogProcessorStreamInfo, ByRef SegmentID As Integer, ByRef FilePath As String, ByRef Format As LoggingAudioFormat, ByRef ToArchiveFormat As Boolean) As Boolean
        Debug.EnterMethod("(" & FilePath & ")")

        ' Both guards return False before any file or database work, so the segment stays
        ' unflagged.
        If SegmentID <= 0 Then
            Debug.ExitMethod("Segment Id is 0")
            Return False
        End If
        If Format Is Nothing Then
            Debug.ExitMethod("Format is not set")
            Return False
        End If

        'Initialisation
        Dim converterSuccess As Boolean
        Dim exitCode As Integer = 0

        ' If the stored path is missing, the .wav and .mp3 extensions are swapped and the other
        ' file is used when it exists. If neither exists, the original path is kept.
        Dim oldFile = LogInfo.RootDirectory & FilePath
        If Not CheckFileExists(oldFile) Then
            Dim oldBase = Left(oldFile, oldFile.Length - 4)
            If oldFile.ToUpper.EndsWith(".WAV") Then
                oldBase &= ".mp3"
            ElseIf oldFile.ToUpper.EndsWith(".MP3") Then
                oldBase &= ".wav"
            ElseIf oldFile.ToUpper.EndsWith(".OPUS") Then
                oldBase &= ".opus"
            End If

            If CheckFileExists(oldBase) Then
                oldFile = oldBase
            End If
        End If

        ' GetExtension includes the dot, so the result is the old path with its extension replaced
        ' by Format.Extension exactly as given.
        Dim newFile = oldFile.Substring(0, oldFile.Length - IO.Path.GetExtension(oldFile).Length) & Format.Extension
        Dim fileInfo As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(oldFile)
        ' The hour and day directories are the parent and grandparent of the source file. A source
        ' <root>\D\H\seg.wav gives the job file <root>\LPS-D-H-seg.job.
        Dim hourDir As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(oldFile))
        Dim dayDir As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(hourDir.FullName))
        ' If probing fails or the file is missing, the job file declares 44.1 kHz stereo input.
        Dim audioInfo = GetAudioFileFormat(oldFile)
        Dim SrcFrequency As Integer
        Dim srcChannels As Integer
        If audioInfo IsNot Nothing Then
            SrcFrequency = audioInfo.Frequency
            srcChannels = audioInfo.Channels
        Else
            SrcFrequency = LoggingAudioFormat.AudioFrequency.Hz44100
            srcChannels = LoggingAudioFormat.AudioChannels.Stereo
        End If

        Dim jobFilePath As String = LogInfo.RootDirectory & "LPS-" & dayDir.Name & "-" & hourDir.Name & "-" & fileInfo.Name.Replace(fileInfo.Extension, "") & ".job"
        Dim sb As New StringBuilder
        'Generate Converter Job file
        Dim srcFormat As LoggingAudioFormat.FileFormat
        ' Any other extension leaves srcFormat at its zero value.
        Select Case fileInfo.Extension.ToUpper
            Case ".WAV" : srcFormat = LoggingAudioFormat.FileFormat.WAV
            Case ".MP3" : srcFormat = LoggingAudioFormat.FileFormat.MP3
            Case ".OPUS" : srcFormat = LoggingAudioFormat.FileFormat.OPUS
        End Select

        With sb
            .AppendLine("Source=" & oldFile)
            .AppendLine("Dest=" & newFile)
            .AppendLine("InFrequency=" & SrcFrequency)
            .AppendLine("InChannels=" & srcChannels)
            .AppendLine("InFormat=" & CInt(srcFormat))
            .AppendLine("OutFormat=" & Format.Format)
            .AppendLine("OutFrequency=" & Format.Frequency)
            .AppendLine("OutBits=" & Format.BitsPerSample)
            .AppendLine("OutChannels=" & Format.Channels)
            .AppendLine("OutKbps=" & Format.BitRate)
            ' The converter receives the current thread's priority.
            .AppendLine("Priority=" & Thread.CurrentThread.Priority)
            .AppendLine("DeleteJob=1")
            .AppendLine("DeleteSrc=1")
            .AppendLine("PipelineDelay=0")
            .AppendLine("Timeout=" & _converterTimeout)
            .AppendLine("LogName=" & ModCommon.SanitizeFilename(LogInfo.Name))
        End With

        Try
            'Create job file
            Dim fi As New IO.FileInfo(jobFilePath)
            Using fs = fi.Create
                fi.Attributes = IO.FileAttributes.Temporary
                ' The job text is written with Encoding.Default and flushed to disk before the
                ' converter starts.
                Dim jobFileContents = System.Text.Encoding.Default.GetBytes(sb.ToString)
                fs.Write(jobFileContents, 0, jobFileContents.Length)
                fs.Flush(True)
            End Using

        Catch ex As Exception
            ' Failing to create the job file returns False without recording a problem or raising
            ' an event, so the segment is retried on a later pass.
            Return False
        End Try

        'Run converter process
        Dim outputstring As String = ""
        Using proc As New Process
            With proc.StartInfo
                .FileName = ConverterPath
                ' The job path is quoted so spaces in RootDirectory survive argument parsing.
                .Arguments = "/JOB=""" & jobFilePath & """"
                .UseShellExecute = False
            End With

            Try
                proc.Start()
            Catch ex As Exception
                ' If the process cannot start, the job file stays behind. ClearJobFiles removes it
                ' once it is an hour old.
                Return False
            End Try
            ' A timeout kills the process and records the Timeout return code, so the failure path
            ' below reports it like any other converter error.
            If proc.WaitForExit(_converterTimeout) Then
                'process completed normally.
                exitCode = proc.ExitCode
                converterSuccess = (exitCode = 0)
                outputstring = "Comverter exit code: " & CStr(exitCode)
            Else
                'Converter has timed out.  Typically encoder hung or didn't terminate
                Try
                    proc.Kill()
                Catch ex As Exception
                    Debug.Append("Failed to terminate converter process after " & _converterTimeout & " milliseconds.")
                End Try
                exitCode = ModCommon.ConverterReturnCodeEnum.Timeout
                outputstring = ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & " Failed to " & IIf(ToArchiveFormat, "archive", "standardise") & " file " & newFile & ".  The converter timed out after " & TimeSpan.FromMilliseconds(_converterTimeout).ToString
                converterSuccess = False
            End If
        End Using

        'Update the database

        Using conn As New SqlClient.SqlConnection(ConnectionStr)
            conn.Open()
            ' The stored filename is made relative again by removing the RootDirectory text. For
            ' example, <root>\D\H\seg.mp3 becomes D\H\seg.mp3.
            newFile = newFile.Replace(LogInfo.RootDirectory, "")

            If converterSuccess Then
                'Update the DB with new info.
                Dim sql As String

                If ToArchiveFormat Then
                    ' An archived segment is marked standardised as well, so the standardise stage
                    ' never selects it again.
                    sql = "USE MyriadLogging;UPDATE [Segment] SET [Standardised]=1,[Archived]=1,[Filename]=@Filename WHERE ID = " & SegmentID
                Else
                    sql = "USE MyriadLogging;UPDATE [Segment] SET [Standardised]=1,[Filename]=@Filename WHERE ID = " & SegmentID
                End If

                Using cmd As New SqlCommand(sql, conn)
                    cmd.Parameters.Add(New SqlParameter("@Filename", newFile))
                    cmd.ExecuteNonQuery()
                End Using
                outputstring = ToFixedFormat(Now, DateFormatEnum.dfYYYYMMDDHHMMSS) & IIf(ToArchiveFormat, " Archived     ", " Standardised ") & newFile
                ' Each success is also appended to a file log under RootDirectory.
                ModCommon.AppendLogMessageToFileLog(Now, LogInfo.RootDirectory, outputstring)
            Else
                ' Exit code 700006 (102 where exit codes keep 8 bits) is not added to the problems
                ' or raised as an event; the file still counts as not converted.
                If exitCode <> ModCommon.ConverterReturnCodeEnum.SourceFileNotFound AndAlso exitCode <> (ModCommon.ConverterReturnCodeEnum.SourceFileNotFound And &HFF) Then
                    ' Any other failure code is turned into text, added to the emailed problems
                    ' and raised through Message.
                    Dim errMsg = ModCommon.ConverterErrorToString(exitCode)
                    outputstring = String.Format("Failed to {0} file {1}: {2}", IIf(ToArchiveFormat, "archive", "standardise"), newFile, errMsg)
                    _Problems.Value.Add("Failed to convert file " & newFile & " : " & errMsg)
                    RaiseEvent Message(Me, New LogProcessorEventArgs(LogInfo.ID, outputstring))
                End If
            End If
        End Using

        ' This logs either the success line, the failure text or the raw exit code.
        Debug.Append(outputstring)
        Debug.ExitMethod()
        Return converterSuccess
    End Function


    ''' <summary>
    ''' Returns the file's channels, frequency and bitrate, or Nothing when the file is missing,
    ''' cannot be opened, has another extension or throws. Opus files are always reported as 48 kHz.
    ''' WAV files are split into IMA ADPCM or PCM by format tag. The bitrate is converted to kbps
    ''' with CInt, so 705600 becomes 706.
    ''' </summary>
    Private Function GetAudioFileFormat(ByVal path As String) As LoggingAudioFormat
        If Not My.Computer.FileSystem.FileExists(path) Then Return Nothing
        Debug.EnterMethod()
        Dim outputFormat As LoggingAudioFormat = Nothing
        Dim Success As Boolean
        Dim aFile As PSqAUDIOFILE2Lib.AudioFile2 = Nothing
        Try
            'Handle OPUS
            If path.ToLower.EndsWith(".opus") Then
                Dim apiInstance = OpusApi.CreateApi
                If OpusApi.OpenFile(apiInstance, path) = OpusApi.OpusErrorCodeEnum.Success Then
                    Dim header As New OpusApiHeader()
                    If OpusApi.GetHeader(apiInstance, header) = OpusApi.OpusErrorCodeEnum.Success Then
                        Dim BitRate As LoggingAudioFormat.AudioBitRate
                        If OpusApi.GetBitRate(apiInstance, BitRate) = OpusApi.OpusErrorCodeEnum.Success Then
                            Dim Channels As LoggingAudioFormat.AudioChannels = header.ChannelCount
                            Dim Frequency As LoggingAudioFormat.AudioFrequency = LoggingAudioFormat.AudioFrequency.Hz48000
                            outputFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.OPUS, Channels, Frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, BitRate)
                        End If
                    End If
                    OpusApi.CloseFile(apiInstance)
                End If
                ' The Opus API instance is destroyed whether or not the file opened, but the file
                ' is closed only when it opened.
                OpusApi.DestroyApi(apiInstance)
            Else
                aFile = New PSqAUDIOFILE2Lib.AudioFile2
                aFile.OpenFile(path, PSqAUDIOFILE2Lib.FormatTypeConstants.DEFAULT, PSqAUDIOFILE2Lib.FlagOpen.READ)
                Success = (aFile.LastErrorNum = PSqAUDIOFILE2Lib.ErrorConstants.NOERRORS)

                If Success Then
                    Dim Channels As LoggingAudioFormat.AudioChannels = aFile.nChannels
                    Dim Frequency As LoggingAudioFormat.AudioFrequency = aFile.Frequency
                    Dim BitRate As LoggingAudioFormat.AudioBitRate = CInt(aFile.Bitrate / 1000)
                    If path.ToLower.EndsWith(".wav") Then
                        If aFile.FormatTag = AudioFormat.WavFormatTagsEnum.IMAAudioADPCM Then
                            'Adaptive Diff PCM
                            outputFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.IMAADPCM, Channels, Frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, BitRate)
                        Else
                            'Assume PCM
                            outputFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.WAV, Channels, Frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, BitRate)
                        End If
                    ElseIf path.ToLower.EndsWith(".mp3") Then
                        outputFormat = New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, Channels, Frequency, LoggingAudioFormat.AudioBitsPerSample.br16Bit, BitRate)
                    End If
                End If
            End If

        Catch ex As Exception
            Debug.AppendException(ex)
            outputFormat = Nothing
        Finally
            ' The non-Opus reader is closed only when its open succeeded.
            If Success AndAlso aFile IsNot Nothing Then
                aFile.CloseFile()
                aFile = Nothing
            End If
            Debug.ExitMethod()
        End Try

        Return outputFormat
    End Function

    ''' <summary>
    ''' Returns midnight local time for an eight-character numeric name, and Nothing for any other
    ''' name. An impossible month or day makes the DateTime constructor throw to the caller.
    ''' </summary>
    Private Function GetDateFromDayDirectory(ByVal dirName As String) As DateTime?
        If dirName.Length <> 8 Then Return Nothing
        If IsNumeric(dirName) = False Then Return Nothing

        Dim year = dirName.Substring(0, 4)
        Dim month = dirName.Substring(4, 2)
        Dim day = dirName.Substring(6, 2)
        Return New DateTime(CInt(year), CInt(month), CInt(day), 0, 0, 0, 0, DateTimeKind.Local)
    End Function

    ''' <summary>
    ''' Visits only day directories dated no earlier than two days before today, that is today,
    ''' yesterday, the day before and any later ones. In each of their hour directories it deletes
    ''' *.tmp files last written ten or more minutes ago, pausing 10 ms between directories and
    ''' after each deletion.
    ''' </summary>
    Private Sub CleanupTempFiles()
        If My.Computer.FileSystem.DirectoryExists(_LogInfo.RootDirectory) = False Then
            Exit Sub
        End If

        Debug.EnterMethod()
        Try

            Dim dayDirectories = Directory.EnumerateDirectories(_LogInfo.RootDirectory)
            For Each dayDir In dayDirectories
                Dim tmpDate = GetDateFromDayDirectory(New IO.DirectoryInfo(dayDir).Name)
                If tmpDate.HasValue Then
                    ' A day directory is kept in scope while its date plus two days is not before
                    ' today.
                    Dim dirDate = tmpDate + TimeSpan.FromDays(2)
                    If dirDate >= Now.Date Then
                        Thread.Sleep(10)
                        Dim hourDirectories = Directory.EnumerateDirectories(dayDir)
                        For Each hourDir In hourDirectories
                            Thread.Sleep(10)
                            Dim tempFiles = Directory.EnumerateFiles(hourDir, "*.tmp", SearchOption.TopDirectoryOnly)
                            For Each tempFile In tempFiles
                                Dim file = My.Computer.FileSystem.GetFileInfo(tempFile)
                                If DateDiff(DateInterval.Minute, file.LastWriteTime, Now) >= 10 Then
                                    IO.File.Delete(tempFile)
                                    Thread.Sleep(10)
                                End If
                            Next
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            ' The first exception ends the whole cleanup and is recorded as a single problem.
            _Problems.Value.Add("An exception occurred deleting temporary files in " & _LogInfo.RootDirectory & " : " & ex.Message)
            Debug.Append("Error deleting temp files: " & ex.Message)
        End Try

        Debug.ExitMethod()
    End Sub

#Region "IDisposable Support"
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return _IsRunning
        End Get
    End Property
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _RunDone IsNot Nothing Then _RunDone.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Public Class LogProcessorEventArgs
        Inherits EventArgs
        Public Property LogID As Integer
        Public Property Message As String
        ''' <summary>
        ''' Both values are copied into properties, so the ByRef arguments are never changed.
        ''' </summary>
        Public Sub New(ByRef iLogId As Integer, ByRef sMessage As String)
            Me.LogID = iLogId
            Me.Message = sMessage
        End Sub
    End Class

    ''' <summary>
    ''' Holds one log's settings. The Integer.MaxValue defaults apply until ReadLog loads real
    ''' thresholds, and a missing format leaves that stage unable to convert.
    ''' </summary>
    Public Class LogProcessorStreamInfo
        Public Property ID As Integer
        Public Property StandardiseAfterHours As Integer = Integer.MaxValue
        Public Property ArchiveAfterHours As Integer = Integer.MaxValue
        Public Property DeleteAfterHours As Integer = Integer.MaxValue
        Public Property RootDirectory As String = ""
        Public Property ArchiveFormat As LoggingAudioFormat
        Public Property StandardFormat As LoggingAudioFormat
        Public Property Name As String = ""
    End Class

End Class
