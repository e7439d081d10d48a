''' <summary>
''' Converts an audio file by describing the work in a key=value job file and running the external
''' converter at ConverterPath with that file as its argument. Convert checks the inputs, maps the
''' source extension to a format code, builds and writes the job text, starts the process and polls
''' it until it exits or TimeOut passes. It then turns the exit code, a timeout or an exception into
''' the returned integer. mStartTime and mEndTime bracket each call, so TimeTakenSs reports the
''' duration of the latest conversion.
''' </summary>
Public Class FileConverter
    Private mStartTime As Date
    Private mEndTime As Date
    Public Property ConverterPath As String = ""
    Public Property DeleteSourceFile As Boolean
    Public ReadOnly Property TimeTakenSs As Integer
        Get
            ' The result is in whole seconds. It is 0 before any call, because both dates still
            ' hold their default value.
            Return DateDiff(DateInterval.Second, mStartTime, mEndTime)
        End Get
    End Property
    ''' <summary>
    ''' The result is a ConverterReturnCodeEnum member, the converter's own exit code or an
    ''' exception HResult, all returned as one Integer.
    ''' </summary>
    Public Function Convert(ByVal params As FileConverterParams) As Integer
        EnterMethod()
        mStartTime = Now
        ' Making the end equal to the start keeps TimeTakenSs at 0 for the two validation returns,
        ' which leave before the Finally block sets mEndTime.
        mEndTime = mStartTime
        Dim convRetCode As ConverterReturnCodeEnum = ConverterReturnCodeEnum.ConverterError
        Dim converterProcess As Process = Nothing
        Dim procExitCode As Integer
        Dim jobFileName As String
        Dim sb As New Text.StringBuilder
        Dim inFileInfo As System.IO.FileInfo
        Dim dir As System.IO.DirectoryInfo
        Dim pdir As System.IO.DirectoryInfo
        Dim inFileExtension As String
        If Not CheckFileExists(params.SourceFile) Then
            ExitMethod(DebugMode.Errors, ConverterReturnCodeEnum.SourceFileNotFound.ToString)
            Return ConverterReturnCodeEnum.SourceFileNotFound
        ElseIf params.OutFormat Is Nothing Then
            ExitMethod(DebugMode.Errors, ConverterReturnCodeEnum.InvalidOutFormat.ToString)
            Return ConverterReturnCodeEnum.InvalidOutFormat
        End If
        Try
            'Start the process which starts the job
            Dim inFileFormat As LoggingAudioFormat.FileFormat
            ' ToUpper makes the match case-insensitive, so "call.wav" gives ".WAV". An unlisted
            ' extension returns InvalidFormat from inside the Try, so the Finally block still
            ' runs.
            inFileExtension = IO.Path.GetExtension(params.SourceFile).ToUpper
            Select Case inFileExtension
                Case ".WAV"
                    inFileFormat = LoggingAudioFormat.FileFormat.WAV
                Case ".MP3"
                    inFileFormat = LoggingAudioFormat.FileFormat.MP3
                Case ".WMA"
                    inFileFormat = LoggingAudioFormat.FileFormat.WMA
                Case ".AAC"
                    inFileFormat = LoggingAudioFormat.FileFormat.AAC
                Case ".OPUS"
                    inFileFormat = LoggingAudioFormat.FileFormat.OPUS
                Case Else
                    Return ConverterReturnCodeEnum.InvalidFormat
            End Select
            If params.IsLogProcessorConversion Then
                inFileInfo = My.Computer.FileSystem.GetFileInfo(params.SourceFile)
                dir = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(params.SourceFile))
                pdir = My.Computer.FileSystem.GetDirectoryInfo(My.Computer.FileSystem.GetParentPath(dir.FullName))
                ' For example, source "D:\Logs\Site\Ch01\call7.wav" with RootDir "C:\Jobs\" gives
                ' "C:\Jobs\Convert-Site-Ch01-call7.job". RootDir is joined as-is, so it needs a
                ' trailing separator.
                jobFileName = params.RootDir & _
                "Convert-" & pdir.Name & "-" & dir.Name & "-" & _
                inFileInfo.Name.Replace(inFileInfo.Extension, "") & ".job"
            Else
                ' A GUID gives each of these jobs a distinct file name.
                jobFileName = params.RootDir & "Convert-" & _
                    Guid.NewGuid.ToString & ".job"
            End If
            With sb
                .AppendLine("Source=" & params.SourceFile)
                .AppendLine("Dest=" & params.DestFile)
                .AppendLine("InFrequency=" & CStr(params.InFrequency))
                .AppendLine("InChannels=" & CStr(params.InChannels))
                ' The enum value is written as its number.
                .AppendLine("InFormat=" & inFileFormat)
                .AppendLine("OutFormat=" & (params.OutFormat.Format))
                .AppendLine("OutFrequency=" & (params.OutFormat.Frequency))
                .AppendLine("OutBits=" & (params.OutFormat.BitsPerSample))
                .AppendLine("OutChannels=" & (params.OutFormat.Channels))
                .AppendLine("OutKbps=" & (params.OutFormat.BitRate))
                .AppendLine("DeleteJob=1")
                .AppendLine("DeleteSrc=" & Math.Abs(Val(DeleteSourceFile)))
                .AppendLine("Priority=" & CInt(params.Priority))
                .AppendLine("PipelineDelay=0")
                ' Timeout is in milliseconds, the same unit the wait loop uses. The default of
                ' 120000 is two minutes.
                .AppendLine("Timeout=" & params.TimeOut)
                .AppendLine("LogName=" & SanitizeFilename(params.LogName))
                Append("Job Text: " & sb.ToString, DebugMode.Normal, DebugIndent.None)
                Try
                    'write the job to disk
                    Dim fInfo As New IO.FileInfo(jobFileName)
                    Using fs As IO.FileStream = fInfo.Create
                        fInfo.Attributes = IO.FileAttributes.Temporary
                        Dim bytes() As Byte = System.Text.Encoding.Default.GetBytes(sb.ToString)
                        fs.Write(bytes, 0, bytes.Length)
                        ' Flush(True) pushes the job text to disk before the converter is started
                        ' and opens the file.
                        fs.Flush(True)
                    End Using
                    'create the process
                    converterProcess = New Process
                    converterProcess.StartInfo.FileName = ConverterPath
                    converterProcess.StartInfo.Arguments = _
                        String.Format("/JOB={0}{1}{0}", Chr(34), jobFileName)
                    converterProcess.StartInfo.UseShellExecute = False
                    converterProcess.StartInfo.CreateNoWindow = True

                    Append("Starting converter process", DebugMode.Normal, DebugIndent.None)
                    converterProcess.Start()
                    Dim sw As New Stopwatch
                    sw.Start()

                    ' Each pass sleeps 50 ms and then waits up to 50 ms more. This makes each
                    ' check about 100 ms apart, so the real deadline can overshoot TimeOut by
                    ' about that much.
                    Do While sw.ElapsedMilliseconds <= params.TimeOut
                        Threading.Thread.Sleep(50)
                        If converterProcess.WaitForExit(50) Then
                            Exit Do
                        End If
                    Loop

                    If converterProcess.HasExited Then
                        procExitCode = converterProcess.ExitCode
                        'treat the process exit code as a file converter error.
                        convRetCode = procExitCode
                    Else
                        ' Waiting after Kill lets the process finish exiting, so its ExitCode can
                        ' be read on the next line.
                        converterProcess.Kill()
                        converterProcess.WaitForExit()
                        convRetCode = ConverterReturnCodeEnum.Timeout
                    End If
                    Append("Converter process exit code: " & CStr(converterProcess.ExitCode), DebugMode.Normal, DebugIndent.None)
                Catch ex As Exception
                    AppendException(___BRDebug.DebugMode, ex)
                    ' Failures while writing the job or starting the process return the
                    ' exception's HResult instead of an enum member.
                    convRetCode = ex.HResult
                End Try
                Try
                    ' The job file is removed whatever the outcome. A failed delete is ignored
                    ' because the job also carries DeleteJob=1.
                    My.Computer.FileSystem.DeleteFile(jobFileName)
                Catch ex As Exception

                End Try
                Try
                    ' This catches a converter left running when an exception came after Start. If
                    ' no process was created, the resulting error is swallowed.
                    If Not converterProcess.HasExited Then converterProcess.Kill()
                Catch ex As Exception

                End Try
            End With
        Catch ex As Exception
            Append("Error in conversion: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            ' Errors outside the inner Try, such as path parsing, map to the Exception code.
            convRetCode = ConverterReturnCodeEnum.Exception
        Finally
            mEndTime = Now
            Try
                ' The empty Catch covers the case where converterProcess is still Nothing because
                ' the failure came before the process was created.
                converterProcess.Dispose()
            Catch ex As Exception
            End Try
        End Try
        Append("Conversion result is " & CInt(convRetCode), DebugMode.Normal, DebugIndent.None)
        ExitMethod(DebugMode.Normal)
        Return convRetCode
    End Function
    ''' <summary>
    ''' These are the per-call inputs. IsLogProcessorConversion defaults to True, which picks the
    ''' folder-derived job name.
    ''' </summary>
    Public Class FileConverterParams
        Public Property SourceFile As String = ""
        Public Property RootDir As String = ""
        Public Property InFrequency As Integer
        Public Property InChannels As Integer
        Public Property OutFormat As LoggingAudioFormat
        Public Property DestFile As String = ""
        Public Property TimeOut As Integer = 120000
        Public Property Priority As Threading.ThreadPriority = Threading.ThreadPriority.Normal
        Public Property IsLogProcessorConversion As Boolean = True
        Public Property LogName As String = ""
    End Class
End Class
