' Handles the recorder's file conversions and its reactions to hardware, DAB and runtime-service
' events. The two conversion functions read a format from the log settings and a clamped timeout
' from the database, then run the external converter found by GetConverterPath, so that method
' must have filled mConverterPath first. The event handlers write to the stream's file log,
' forward messages to the service and keep the shared mEvents list and mDABEvent current. The
' restart and shutdown handlers set mExitEvent, which SilenceStopped also checks so it can ignore
' callbacks once exit has begun.
Imports System.IO
Imports System.Threading
Imports GaldeLio.Common5
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MLCore5

Partial Module ModMain

    ''' <summary>
    ''' Writes a segment row that could not be inserted as a T-SQL INSERT, appended to
    ''' failedInserts.txt in the stream's root directory, so it can be run against the database
    ''' later. Both paths are stored relative to the root.
    ''' </summary>
    Private Sub HandleFailedSegmentInsert(connStr As String, stream As MLCore5.Stream, segmentPath As String, previewFilePath As String, dtStart As Date, dtEnd As Date)
        Dim segmentRelativePath As String = ModCommon.RelativePathFromSegmentPath(stream.RootDirectory, segmentPath)
        Dim previewRelativePath As String = ModCommon.RelativePathFromSegmentPath(stream.RootDirectory, previewFilePath)

        Dim outputFilePath As String = Path.Combine(stream.RootDirectory, "failedInserts.txt")
        Dim strSQL As String = ""
        Try
            ' The USE line is written only when the file is new, so the file starts with one
            ' database selection and later calls add only INSERT statements.
            If Not CheckFileExists(outputFilePath) Then
                strSQL &= "USE MyriadLogging;" & Environment.NewLine
            End If
            strSQL &= "INSERT INTO [Segment] (LogID, Filename, PreviewFilename, StartTime, EndTime, Standardised, Archived) "
            ' Single quotes in the paths are doubled so the SQL literals stay intact, and null
            ' paths become empty strings. LogID is written unquoted, and Standardised and Archived
            ' are always 0.
            strSQL &= $" VALUES ({stream.ID}, '{If(segmentRelativePath, "").Replace("'", "''")}', '{If(previewRelativePath, "").Replace("'", "''")}', CONVERT(datetime2, '{dtStart.ToString("yyyy-MM-dd HH:mmm:sss.fffffff")}'), CONVERT(datetime2,'{dtEnd.ToString("yyyy-MM-dd HH:mmm:sss.fffffff")}'), 0,0);" & Environment.NewLine
            File.AppendAllText(outputFilePath, strSQL)
        Catch ex As Exception
            Append($"Failed to append to failedInserts.txt: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Converts a recorded file to the log's preview format. On success OutPath is the new file; on
    ''' any other converter result it is InPath, so the caller always gets a usable path. The
    ''' converter's code is returned.
    ''' </summary>
    Private Function CreatePreviewFile(ByRef LogID As Integer, ByRef InPath As String, ByRef OutPath As String) As ModCommon.ConverterReturnCodeEnum
        EnterMethod()
        If Not CheckFileExists(mConverterPath) Then
            ExitMethod(DebugMode.Detailed, "Converter not found")
            Return ModCommon.ConverterReturnCodeEnum.ConverterNotFound
        End If

        Dim logDb As New SQLDatabase(mstrConn)
        Dim strFormatName As String = logDb.GetLogSetting(LogID, "Audio.PreviewFormat")
        Dim logPreviewFormat As LoggingAudioFormat = LoggingAudioFormat.FromString(strFormatName)
        ' A missing or unrecognised preview setting falls back to the default preview format. The
        ' production path instead fails with InvalidOutFormat.
        If logPreviewFormat Is Nothing Then
            logPreviewFormat = LoggingAudioFormat.DefaultPreviewFormat()
        End If

        ' Keeps the input's folder and base name and appends the format's extension. If Extension
        ' were ".mp3", an input of "D:\Log\seg1.wav" would give "D:\Log\seg1.mp3".
        Dim OutFilePath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(InPath), System.IO.Path.GetFileNameWithoutExtension(InPath) & logPreviewFormat.Extension)
        Dim timeout As Integer
        Try
            Using cn As New System.Data.SqlClient.SqlConnection(mstrConn)
                cn.Open()
                ' The setting is read with 600000 as its fallback and passed through ToRange with
                ' bounds 5000 and 600000, so, for example, a stored 1000 becomes 5000.
                timeout = ToRange(ReadSettingFromDatabase(Of Integer)(cn, "LogProcessor.ConvertorProcessTimeout", 600000, False), 5000, 600000)
            End Using
        Catch ex2 As Exception

        End Try
        Dim converter As New FileConverter

        converter.ConverterPath = mConverterPath
        ' Preview conversion always asks the converter to delete the source, unlike the production
        ' path, which asks only when the extension changes.
        converter.DeleteSourceFile = True

        Dim args As New FileConverter.FileConverterParams()
        args.SourceFile = InPath
        args.RootDir = mStream.RootDirectory
        ' The input frequency comes from the module's mStream, not from LogID, and the input is
        ' always treated as two-channel.
        args.InFrequency = mStream.ProductionFormat.Frequency
        args.InChannels = 2
        args.OutFormat = logPreviewFormat
        args.DestFile = OutFilePath
        args.TimeOut = timeout
        args.LogName = mStream.Name

        Dim conversionResult As ModCommon.ConverterReturnCodeEnum = converter.Convert(args)

        If conversionResult = ModCommon.ConverterReturnCodeEnum.OK Then
            OutPath = OutFilePath
            ' The input is deleted again after success unless it is the output (a preview format
            ' with the input's extension), and any error, such as the file already being gone, is
            ' ignored.
            Try
                If String.Compare(InPath, OutFilePath, True) <> 0 Then My.Computer.FileSystem.DeleteFile(InPath)
            Catch ex As Exception
            End Try
        Else
            OutPath = InPath
        End If

        ExitMethod()
        Return conversionResult
    End Function

    ''' <summary>
    ''' Fills mConverterPath with the full path of MLConverter5.exe. It tries the registry folder
    ''' first, then the folder of the running assembly. Both conversion functions return
    ''' ConverterNotFound if this file is missing.
    ''' </summary>
    Private Sub GetConverterPath()
        EnterMethod()
        Dim retVal As Boolean = True
        mConverterPath = ""
        Try

            mConverterPath = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\GaldeLio\Myriad Logging v5\Server", "ConverterPath")
            If Not String.IsNullOrWhiteSpace(mConverterPath) Then
                ' The separator is added only when it is missing, so a registry value with or
                ' without a trailing slash gives the same path.
                If Not mConverterPath.EndsWith(Path.DirectorySeparatorChar) Then mConverterPath &= Path.DirectorySeparatorChar
                mConverterPath &= "MLConverter5.exe"
            End If

            ' The fallback runs when the registry value is empty or names a folder without the
            ' converter.
            If mConverterPath = "" OrElse Not CheckFileExists(mConverterPath) Then

                mConverterPath = System.Reflection.Assembly.GetExecutingAssembly.Location
                mConverterPath = My.Computer.FileSystem.GetParentPath(mConverterPath)
                If Not mConverterPath.EndsWith(Path.DirectorySeparatorChar) Then mConverterPath &= Path.DirectorySeparatorChar
                mConverterPath &= "MLConverter5.exe"
            End If
            ' mConverterPath keeps the fallback path even if the file is absent there; retVal only
            ' chooses which message is logged.
            retVal = CheckFileExists(mConverterPath)

        Catch ex As Exception
            retVal = False
            AppendException(DebugMode.Normal, ex)
        End Try
        If retVal Then
            Append("Converter path is : " & mConverterPath)
        Else
            Append("Failed to get converter path")
        End If
        ExitMethod()
    End Sub

    ''' <summary>
    ''' Converts a file to the log's production format. An unknown format returns InvalidOutFormat
    ''' before OutPath is set. Otherwise OutPath becomes the converted file on OK, or InPath on any
    ''' other result.
    ''' </summary>
    Private Function ConvertFileToProductionFormat(ByRef LogID As Integer, ByRef InPath As String, ByRef OutPath As String) As ModCommon.ConverterReturnCodeEnum
        EnterMethod()
        If Not CheckFileExists(mConverterPath) Then
            ExitMethod(DebugMode.Detailed, "Converter not found")
            Return ModCommon.ConverterReturnCodeEnum.ConverterNotFound
        End If

        Dim logDb As New SQLDatabase(mstrConn)
        Dim strFormatName As String = logDb.GetLogSetting(LogID, "Audio.ProductionFormat")
        Dim prodAudioFormat As LoggingAudioFormat = LoggingAudioFormat.FromString(strFormatName)
        If prodAudioFormat Is Nothing Then
            ExitMethod(DebugMode.Detailed, "Invalid Out Format")
            Return ModCommon.ConverterReturnCodeEnum.InvalidOutFormat
        End If

        ' Only the extension changes, so when the input already has the production extension,
        ' DestFile and SourceFile are the same path.
        Dim OutFilePath As String = System.IO.Path.ChangeExtension(InPath, prodAudioFormat.Extension)
        Dim timeout As Integer
        ' As in the preview path, a connection or read failure leaves timeout at 0.
        Try
            Using cn As New System.Data.SqlClient.SqlConnection(mstrConn)
                cn.Open()
                timeout = ToRange(ReadSettingFromDatabase(Of Integer)(cn, "LogProcessor.ConvertorProcessTimeout", 600000, False), 5000, 600000)
            End Using
        Catch ex2 As Exception
        End Try

        Dim Converter As New FileConverter

        ' The extension comparison ignores case, so the source is marked for deletion only when
        ' the output is a different file from the input.
        If Path.GetExtension(InPath).ToLower() <> prodAudioFormat.Extension.ToLower() Then Converter.DeleteSourceFile = True

        Converter.ConverterPath = mConverterPath
        Dim args As New FileConverter.FileConverterParams
        args.SourceFile = InPath
        args.RootDir = mStream.RootDirectory
        args.InFrequency = mStream.ProductionFormat.Frequency
        args.InChannels = 2
        args.OutFormat = prodAudioFormat
        args.DestFile = OutFilePath
        args.TimeOut = timeout
        args.LogName = mStream.Name

        ' The result is kept as an Integer and compared through CInt, then cast back to the enum
        ' for the caller.
        Dim res As Integer = Converter.Convert(args)
        If res = CInt(ModCommon.ConverterReturnCodeEnum.OK) Then
            OutPath = OutFilePath
        Else
            OutPath = InPath
        End If

        ExitMethod()
        Return CType(res, ModCommon.ConverterReturnCodeEnum)
    End Function

    ''' <summary>
    ''' Every line goes to the debug log, and it reaches the console only in an interactive session.
    ''' The console colour is not reset, so later console output keeps it.
    ''' </summary>
    Private Sub WriteConsoleLine(ByRef strLine As String, Optional foreColour As ConsoleColor = ConsoleColor.White)
        Append2(DebugMode.Normal, strLine)
        If Environment.UserInteractive Then
            Console.ForegroundColor = foreColour
            Console.WriteLine(strLine)
        End If
    End Sub

    Private Sub OnHardwareLineUnavailable(sender As Object, e As HardwareServiceCore5.HardwareServerEventArgs)

        EnterMethod()
        ' Reports the failure to the stream's file log and to the service, naming the hardware
        ' server's description.
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Failed to connect to hardware line on hardware server " & e.Server.Description)
        SendEventToService("Failed to connect to hardware line on hardware server " & e.Server.Description)
        ExitMethod()
    End Sub

    Private Sub OnDeviceUnavailable(sender As Object, e As HardwareServiceCore5.HardwareServerEventArgs)
        EnterMethod()
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, "Failed to connect to hardware device on hardware server " & e.Server.Description)
        SendEventToService("Failed to connect to hardware device on hardware server " & e.Server.Description)
        ExitMethod()
    End Sub

    Private Sub OnHardwareConfigChanged(sender As Object, e As HardwareServiceCore5.HardwareConfigEventArgs)
        ' Existing connections are torn down before new ones are built, so a changed configuration
        ' never runs beside the old one.
        TerminateHardwareConnections()
        InitialiseHardwareConnections()
    End Sub


    ''' <summary>
    ''' Handles a batch of hardware line changes in three passes. Each event is printed to the
    ''' console, the whole batch goes to the runtime, and then each event is matched to the stream's
    ''' line connections to update source-change events and build one file-log summary.
    ''' </summary>
    Private Sub OnHardwareEventsEx(sender As Object, e As HardwareServiceCore5.HardwareEventArgs)
        EnterMethod2(DebugMode.Normal, "")

        For Each evnt As HardwareEvent In e.Events
            Dim msg As String
            msg = $"Event on device {evnt.ServiceDeviceIndex} line {evnt.DeviceLineIndex} : {If(evnt.NewState = HardwareLineStateEnum.hlsOn, "ON", "OFF")}"
            WriteConsoleLine(msg, ConsoleColor.White)
        Next

        ' A runtime failure is caught and printed, so the local event tracking below still runs.
        If OpenRuntimeConnection() = True Then
            Try
                mRuntime.HardwareEvents(DateTime.Now, e)
            Catch ex As Exception
                WriteConsoleLine($"OnHardwareEvents error: {ex.Message}")
            End Try
        Else
            Append("Failed to open runtime connection")
        End If

        Dim sb As New Text.StringBuilder("")
        For Each cn As Connection In mStream.Hardware.Connections

            For Each hwEvent As HardwareEvent In e.Events
                ' A connection matches only when update source, device and line index all agree,
                ' and only the first match is used.
                Dim lineConnection = cn.LineConnections.Where(Function(c) (c.Line.UpdateSourceID = hwEvent.LineData) AndAlso (c.Line.DeviceIndex = hwEvent.Device) AndAlso (c.Line.DeviceLineIndex = hwEvent.DeviceLineIndex)).FirstOrDefault()
                If lineConnection IsNot Nothing Then
                    If TypeOf lineConnection.Tag Is SQLDatabase.HardwareLineUiInfo Then
                        ' Any event on a tagged line, ON or OFF, closes every open SourceChange
                        ' event at that event's time. An ON then opens a new one named after the
                        ' line, so an OFF on a tagged line ends the current source with nothing
                        ' replacing it.
                        For Each ev In mEvents.Where(Function(evnt) (evnt.Type = [Event].EventTypeEnum.SourceChange) AndAlso (Not evnt.EndTimeUTC.HasValue))
                            ev.EndTimeUTC = hwEvent.Timestamp.ToUniversalTime()
                        Next
                        If hwEvent.IsOn Then
                            Dim srcEvent As New MLCore5.Event(mstrConn)
                            With srcEvent
                                .LogId = mLogReference
                                .StartTimeUTC = hwEvent.Timestamp.ToUniversalTime()
                                .Type = MLCore5.Event.EventTypeEnum.SourceChange
                                .SubType = MLCore5.Event.EventSubTypeEnum.None
                                .Description = lineConnection.LocalName
                                .Source = lineConnection.Reference
                            End With
                            mEvents.Add(srcEvent)
                        End If
                    End If
                    ' The summary line is added for every matched line, tagged or not, with the
                    ' timestamp in local time.
                    sb.AppendLine($"Hardware Line {lineConnection.Parent.Server.Description} : {lineConnection.DeviceName} : {lineConnection.LocalName} went {If(hwEvent.IsOn, "ON", "OFF")} at {ToFixedFormat(hwEvent.Timestamp.ToLocalTime(), DateFormatEnum.dfYYYYMMDDHHMMSSFFF)}")
                End If
            Next
        Next
        ' The summary is written as one file-log entry, and only when at least one line matched.
        If sb.Length <> 0 Then AppendLogMessageToFileLog(Now, mStream.RootDirectory, sb.ToString)

        ExitMethod2(DebugMode.Normal, "")
    End Sub

    Private Sub OnHardwareServiceTerminating(sender As Object, e As System.EventArgs)
        EnterMethod()

        ' The sender is expected to be a Connection; anything else is reported as an unknown
        ' server.
        Dim server As Connection = TryCast(sender, Connection)
        Dim hwName As String
        If Not server Is Nothing Then
            hwName = server.Server.Description & " (" & server.Server.Address & ")"
        Else
            hwName = "(unknown)"
        End If
        hwName = "Hardware server " & hwName & " is shutting down"
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, hwName)
        SendEventToService(hwName)
        ExitMethod()
    End Sub

    Private Sub mDABServer_NetworkError(sender As Object, e As DabServer.DabTextEventArgs) Handles mDABServer.NetworkError
        EnterMethod()
        Dim strMessage As String = "DAB Server error : " & e.Text
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, strMessage)
        SendEventToService(strMessage)
        ExitMethod()
    End Sub

    Private Sub mDABServer_Started(sender As Object, e As DabServer.DabTextEventArgs) Handles mDABServer.Started
        AppendLogMessageToFileLog(Now, mStream.RootDirectory, "DAB Service '" & e.Text & "' started")
        SendEventToService("DAB Service '" & e.Text & "' started")
    End Sub

    ''' <summary>
    ''' A probe event is built only to ask whether the DAB text differs from the stored metadata. On
    ''' a change, the previous DAB event gets its end time, a new one is started and written, and
    ''' the change is tracked. The text is logged and sent to the service even when unchanged.
    ''' </summary>
    Private Sub mDABServer_TextUpdated(sender As Object, e As DabServer.DabTextEventArgs) Handles mDABServer.TextUpdated
        EnterMethod()

        Dim newEvent As New MLCore5.Event(mstrConn)
        With newEvent
            .Description = e.Text
            .Type = [Event].EventTypeEnum.MetaDataChange
            .SubType = [Event].EventSubTypeEnum.DABTextUpdated
            .LogId = mLogReference
            If SQLDatabase.LogMetadataHasChanged(mstrConn, newEvent) Then
                ' mDABEvent is Nothing until the first change, so the first start has no end to
                ' write.
                If Not mDABEvent Is Nothing Then mDABEvent.WriteEnd(DateTime.Now.ToUniversalTime())
                mDABEvent = New MLCore5.Event(mstrConn)
                With mDABEvent
                    .LogId = mLogReference
                    .Type = [Event].EventTypeEnum.MetaDataChange
                    .SubType = [Event].EventSubTypeEnum.DABTextUpdated
                    .Source = 0
                    .Description = e.Text
                    .StartTimeUTC = DateTime.Now.ToUniversalTime()
                    .WriteStart()
                End With
                TrackEvent([Event].EventTypeEnum.MetaDataChange, [Event].EventSubTypeEnum.DABTextUpdated, Now.ToUniversalTime())
            End If
        End With

        AppendLogMessageToFileLog(Now, mStream.RootDirectory, "DAB: " & e.Text)
        SendEventToService("DAB: " & e.Text)
        ExitMethod()
    End Sub

    Private Sub mclsComms_Recorder_OnRestart() Handles mclsComms.Recorder_OnRestart
        _shutdownReason = $"The {"Myriad Logging"} Runtime Service requested that the Recorder restart."
        ' Setting mExitEvent also makes SilenceStopped ignore any later calls.
        mExitEvent.Set()
    End Sub

    Private Sub mclsComms_Recorder_OnShutdown() Handles mclsComms.Recorder_OnShutdown
        _shutdownReason = $"The {"Myriad Logging"} Runtime Service requested that the Recorder terminate."
        mExitEvent.Set()
    End Sub

    Private Sub SilenceStopped(sender As Object, e As SilenceDetector.SilenceEventArgs)
        ' WaitOne(0) tests the exit signal without blocking.
        If mExitEvent.WaitOne(0) Then Exit Sub
        EnterMethod2(DebugMode.Normal, "")

        Dim strMessage As String = $"({e.SilenceEndTime}) Silence Stopped"
        SendEventToService(strMessage)

        ' Every open Silence event is closed at the reported end time, converted to UTC.
        For Each ev In mEvents.Where(Function(evnt) (evnt.Type = [Event].EventTypeEnum.Silence AndAlso Not evnt.EndTimeUTC.HasValue))
            ev.EndTimeUTC = e.SilenceEndTime.ToUniversalTime()
        Next

        Dim props As New Dictionary(Of String, Double)()
        ' The metric is the raw duration in milliseconds, so a 90-second silence records 90000.
        props.Add("silenceLength", (e.SilenceEndTime - e.SilenceStartTime).TotalMilliseconds)
        AppMetrics.TrackEvent("silenceEnded", Nothing, props)

        Append("Sending silence ended email")

        Dim strBody As New System.Text.StringBuilder("")
        strBody.Append("<table style='font-family:tahoma;font-size:10pt;' cellpadding='0' cellspacing='0' border='0'>")
        strBody.Append("<tr><td>Silence Start:</td><td style='width:20px'></td><td>" & e.SilenceStartTime.ToString & "</td></tr>")
        strBody.Append("<tr><td>Silence End:</td><td style='width:20px'></td><td>" & e.SilenceEndTime.ToString & "</td></tr>")

        Dim length As TimeSpan = ModGeneral.RoundUpToSecond(e.SilenceEndTime - e.SilenceStartTime)

        Dim strLength As String = ""
        ' A length of 1 day 2:03:04 gives "1 days 02:03:04"; anything up to one day gives only
        ' hh:mm:ss.
        If length > TimeSpan.FromDays(1) Then
            strLength = length.Days & " days "
            length = length - (TimeSpan.FromDays(length.Days))
            strLength = strLength & length.ToString("hh\:mm\:ss")
        Else
            strLength = length.ToString("hh\:mm\:ss")
        End If
        strBody.Append("<tr><td>Silence Length:</td><td style='width:20px'></td><td>" & strLength & "</td></tr>")
        strBody.Append("<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr>")
        strBody.Append("<tr><td>Volume Threshold:</td><td style='width:20px'></td><td>" & CStr(mStream.SilenceVolumePercent) & "%</td></tr>")
        strBody.Append("<tr><td>Silence Start Threshold:</td><td style='width:20px'></td><td>" & CStr(mStream.SilenceStartTriggerSec) & " seconds</td></tr>")
        strBody.Append("<tr><td>Silence End Threshold:</td><td style='width:20px'></td><td>" & CStr(mStream.SilenceEndTriggerSec) & " seconds</td></tr>")
        strBody.Append("</table>")

        Dim img As Drawing.Image = mSilenceDetector.EndImage

        ' Stays Nothing when silence emails are off or no addresses are set, so no extra
        ' recipients are passed.
        Dim summaryEmailRecipients As List(Of String) = Nothing
        If mStream.SilenceAlarmSendEmail AndAlso Not String.IsNullOrWhiteSpace(mStream.SilenceAlarmSendEmailTo) Then
            summaryEmailRecipients = New List(Of String)()
            ' Addresses may be separated by commas, semicolons or spaces. Empty pieces are
            ' dropped, so "x; y" gives two entries, not three.
            Dim recipients As IEnumerable(Of String) = mStream.SilenceAlarmSendEmailTo.Split(New String() {",", ";", " "}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Trim(s))
            If recipients.Any() Then summaryEmailRecipients.AddRange(recipients)
        End If

        Dim email As New MLCore5.Email(mstrConn)
        email.Subject = "Silence Stopped (" & mStream.Name & ") " & e.SilenceStartTime.ToString("HH\:mm\:ss") & " - " & e.SilenceEndTime.ToString("HH\:mm\:ss")

        Dim strSubjectLength As String = " (length "
        Dim subjectLength As TimeSpan = ModGeneral.RoundUpToSecond(e.SilenceEndTime - e.SilenceStartTime)
        ' The subject uses the singular "day" for exactly one day, so 1 day 2:03:04 gives "
        ' (length 1 day 02:03:04)".
        If subjectLength.Days >= 1 Then
            strSubjectLength &= subjectLength.Days & If(subjectLength.Days = 1, " day ", " days ")
        End If
        strSubjectLength &= subjectLength.ToString("hh\:mm\:ss") & ")"

        email.Subject &= strSubjectLength

        email.EmailBody = strBody.ToString()
        email.EmailType = MLCore5.Email.EmailTypeEnum.SilenceEnded
        email.AdditionalRecipients = summaryEmailRecipients
        email.SendToAdminList = mStream.SilenceSendAdminEmail
        ' The email embeds the image the silence detector kept for the end of the silence.
        email.EmbeddedImage = img
        email.LogId = mStream.ID
        email.LogName = mStream.Name
        email.SendEmail()
        email = Nothing

        ExitMethod2(DebugMode.Normal, "")
    End Sub

End Module
