Imports GaldeLio.MLCore5


Module modMain

#Region "Declares"

    ''' <summary>
    ''' Must match the library name in the DllImport attributes of NativeMethods. Main only checks
    ''' for this file in the application folder.
    ''' </summary>
    Private Const CONVERTER_DLL As String = "MLConverterCore5.dll"

    ''' <summary>
    ''' Shared with the error and console handlers, which read it during cleanup.
    ''' </summary>
    Private mParams As ConverterParams

    ' Set this to something between 10 and 2000 milliseconds to throttle the convert.
    ' Some machines can exhibit skipping when copying files into audio folder
    ' presumably due to the extra load of the file copy.  Throttling down the file
    ' pass rate will allow other threads to run
    Private mConverterPassDelayMs As Integer = 100

    'Calls the main flow of the program
    Public Function Main() As Integer

        ' CommandLineArgs excludes the executable name, so the count check below tests for at
        ' least one real argument.
        Dim Params = My.Application.CommandLineArgs
        Dim strError As String = ""
        Dim ret As ModCommon.ConverterReturnCodeEnum

        ___BRDebug.InitDebug(strError, Params.ToList)

        'Check OS first
        If Not IsValidOs() Then Return ModCommon.ConverterReturnCodeEnum.OsUnsupported

        'Get our job file name, which should be the only argument
        If Params.Count < 1 Then Return ModCommon.ConverterReturnCodeEnum.NoJobFileSpecified

        'Initialise error handling
        InitialiseErrorHandling()

        'Common config
        mParams = New ConverterParams

        'Find the /JOB= argument
        Try
            For Each argument As String In Params
                ' Only the first /JOB= argument is used. The prefix test ignores case, and all
                ' double quotes are stripped from the path.
                If argument.StartsWith("/JOB=", StringComparison.OrdinalIgnoreCase) Then
                    mParams.JobFile = argument.Substring(argument.IndexOf("=") + 1).Replace(ControlChars.Quote, "")
                    Exit For
                End If
            Next
        Catch ex As Exception
            ___BRDebug.Append("Job file argument error : " & ex.Message, DebugMode.Normal)
            ret = ModCommon.ConverterReturnCodeEnum.NoJobFileSpecified
            GoTo Cleanup
        End Try

        'Does the job file exist?
        If Not ___BRGeneral.CheckFileExists(mParams.JobFile) Then Return ModCommon.ConverterReturnCodeEnum.JobFileNotFound

        ___BRDebug.Append("Job file is " & mParams.JobFile, DebugMode.Normal)

        'Check the native conversion dll exists
        If Not ___BRGeneral.CheckFileExists(System.IO.Path.Combine(My.Application.Info.DirectoryPath, CONVERTER_DLL)) Then Return ModCommon.ConverterReturnCodeEnum.MissingConverterDll

        Dim Lines() As String

        'Read the job file
        Try
            Lines = IO.File.ReadAllLines(mParams.JobFile)
        Catch ex As Exception
            ___BRDebug.Append("Error reading job file : " & ex.Message, DebugMode.Normal)
            Return ModCommon.ConverterReturnCodeEnum.IoError
        End Try

        'Parse the job file
        For Each Line As String In Lines

            ' Each value is everything after the first "=", so paths may contain "=". A key given
            ' twice keeps its last value, and unknown lines are ignored.
            If Line.StartsWith("SOURCE=", StringComparison.OrdinalIgnoreCase) Then 'File to convert
                mParams.SourceFile = Line.Substring(Line.IndexOf("=") + 1)

            ElseIf Line.StartsWith("DEST=", StringComparison.OrdinalIgnoreCase) Then 'File to convert TO
                mParams.DestinationFile = Line.Substring(Line.IndexOf("=") + 1)

            ElseIf Line.StartsWith("OUTFORMAT=", StringComparison.OrdinalIgnoreCase) Then 'Destination format
                ' Val reads the leading number and gives 0 for text that doesn't start with one.
                ' For example "44100Hz" gives 44100 and "abc" gives 0.
                mParams.OutFormat = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("INFREQUENCY=", StringComparison.OrdinalIgnoreCase) Then ' Input file frequency
                mParams.InFrequency = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("INCHANNELS=", StringComparison.OrdinalIgnoreCase) Then ' Input file channels
                mParams.InChannels = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("INFORMAT=", StringComparison.OrdinalIgnoreCase) Then ' Input file format
                mParams.InFormat = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("OUTFREQUENCY=", StringComparison.OrdinalIgnoreCase) Then 'Destination sample rate
                mParams.Frequency = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("OUTBITS=", StringComparison.OrdinalIgnoreCase) Then 'Destination bit depth
                mParams.BitRate = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("OUTCHANNELS=", StringComparison.OrdinalIgnoreCase) Then 'Destination num channels
                mParams.Channels = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("OUTKBPS=", StringComparison.OrdinalIgnoreCase) Then 'Destination kbps
                mParams.Kbps = Val(Line.Substring(Line.IndexOf("=") + 1))

            ElseIf Line.StartsWith("DELETESRC=", StringComparison.OrdinalIgnoreCase) Then 'If true, delete source file
                ' Any nonzero number means True. "True" or "yes" read as 0 and so as False.
                mParams.DeleteSource = CBool(Val(Line.Substring(Line.IndexOf("=") + 1)))

            ElseIf Line.StartsWith("DELETEJOB=", StringComparison.OrdinalIgnoreCase) Then 'If true, delete job file
                mParams.DeleteJob = CBool(Val(Line.Substring(Line.IndexOf("=") + 1)))

            ElseIf Line.StartsWith("PIPELINEDELAY=", StringComparison.OrdinalIgnoreCase) Then 'Sleep delay in source pipeline for slow devices, in ms (0-5000)
                mParams.PipelineDelay = ModGeneral.ToRange(Val(Line.Substring(Line.IndexOf("=") + 1)), 0, 5000)

            ElseIf Line.StartsWith("TIMEOUT=", StringComparison.OrdinalIgnoreCase) Then 'Timeout for source pipeline, in ms (30000-300000)
                mParams.PipelineTimeout = ModGeneral.ToRange(Val(Line.Substring(Line.IndexOf("=") + 1)), 30000, 300000)

            ElseIf Line.StartsWith("LOGNAME=", StringComparison.OrdinalIgnoreCase) Then ' The logging filename
                mParams.LogName = Line.Substring(Line.IndexOf("=") + 1)

            End If

        Next

        ' Set custom part of the log file name.
        ___BRDebug.CustomFilePart = ModCommon.SanitizeFilename(mParams.LogName)

        ' The whole job file, paths included, is written to the log.
        ___BRDebug.Append("Job File: " & Join(Lines, System.Environment.NewLine), DebugMode.Normal)


        ' Does the source file exist?
        If Not ___BRGeneral.CheckFileExists(mParams.SourceFile) Then
            ' A missing source with an existing destination is reported as Ok, so a job repeated
            ' after an earlier run deleted its source does not fail.
            If ___BRGeneral.CheckFileExists(mParams.DestinationFile) Then
                Return ModCommon.ConverterReturnCodeEnum.Ok
            Else
                Return ModCommon.ConverterReturnCodeEnum.SourceFileNotFound
            End If
        End If


        ' Check if the source file and the dest file are the same
        If mParams.SourceFile.Trim.ToUpper = mParams.DestinationFile.Trim.ToUpper Then

            ' Yes, the filenames are the same.  We'll probably have a result in the same folder so we need to be careful doing things later that could
            ' delete the sourcefile wrongly
            mParams.OutputFilenameIsSame = True
        End If


        ' Sanitise the source/destination directories from the files provided
        Try
            ' Errors are swallowed, leaving SourceDir unset. Otherwise the directory always ends
            ' with a separator.
            mParams.SourceDir = My.Computer.FileSystem.GetParentPath(mParams.SourceFile)
            If Not mParams.SourceDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then mParams.SourceDir &= System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            ' nothing to do
        End Try

        Try
            mParams.DestDir = My.Computer.FileSystem.GetParentPath(mParams.DestinationFile)
            If Not mParams.DestDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then mParams.DestDir &= System.IO.Path.DirectorySeparatorChar
        Catch ex As Exception
            ' nothing to do
        End Try


        ' Check our output format
        Dim sTypeFormat As String
        Select Case mParams.OutFormat
            Case LoggingAudioFormat.FileFormat.ImaAdPcm : sTypeFormat = "IMAADPCM"
            Case LoggingAudioFormat.FileFormat.Aac : sTypeFormat = "AAC"
            Case LoggingAudioFormat.FileFormat.Mp3 : sTypeFormat = "MP3"
            Case LoggingAudioFormat.FileFormat.Wav : sTypeFormat = "WAV"
            Case LoggingAudioFormat.FileFormat.Wma : sTypeFormat = "WMA"
            Case LoggingAudioFormat.FileFormat.Opus : sTypeFormat = "OPUS"
            Case Else : Return ModCommon.ConverterReturnCodeEnum.InvalidFormat
        End Select


        ' Packet our out format into a formatstring to turn into a LoggingAudioFormat
        Dim sFmt = $"Format=""{sTypeFormat}"" Channels=""{mParams.Channels}"" Frequency=""{mParams.Frequency}"" BitRate=""{mParams.Kbps}"" BitsPerSample=""16"""
        Dim laoutFmt As LoggingAudioFormat = LoggingAudioFormat.FromString(sFmt)
        If laoutFmt Is Nothing Then Return ModCommon.ConverterReturnCodeEnum.InvalidFormat

        ' Packet the source format into a formatstring to turn into a LoggingAudioFormat
        sFmt = $"Format=""{mParams.InFormat}"" Channels=""{mParams.InChannels}"" Frequency=""{mParams.InFrequency}"" BitRate=""0"" BitsPerSample=""16"""
        ' If this yields Nothing, Object.Equals below returns False rather than throwing, so the
        ' run goes on to a real conversion.
        Dim lainFmt As LoggingAudioFormat = LoggingAudioFormat.FromString(sFmt)

        ' If the output and input formats are identical and the file is converted in place there is nothing to do, so what a dandy shortcut we have here, no?
        If Object.Equals(lainFmt, laoutFmt) AndAlso mParams.OutputFilenameIsSame Then
            ' Nothing to do
            ___BRDebug.Append("Souce & Dest formats are the same, nothing to do", DebugMode.Normal)
            ' Returning here bypasses Cleanup, as every early Return does, so the job file is kept
            ' even when DELETEJOB is set.
            Return ModCommon.ConverterReturnCodeEnum.Ok
        End If


        ' Set our temp file
        mParams.TempFile = System.IO.Path.GetTempPath()
        ' The temp name is a GUID in the user's temp folder. The extension is added per branch
        ' below, and the library branch adds none.
        If Not mParams.TempFile.EndsWith(System.IO.Path.DirectorySeparatorChar) Then mParams.TempFile &= System.IO.Path.DirectorySeparatorChar
        ' Single that it is a temporary file
        mParams.TempFile &= Guid.NewGuid.ToString()

        ___BRDebug.Append($"Beginning conversion, temp path: {mParams.TempFile}", DebugMode.Normal)

        ' Check out/in formats for OPUS files
        Dim bToOpus As Boolean = mParams.OutFormat = LoggingAudioFormat.FileFormat.Opus
        ' OPUS to AAC or WMA goes to the native converter below, which writes those formats.
        Dim bFromOpus As Boolean = mParams.InFormat = LoggingAudioFormat.FileFormat.Opus AndAlso mParams.OutFormat <> LoggingAudioFormat.FileFormat.Aac AndAlso mParams.OutFormat <> LoggingAudioFormat.FileFormat.Wma

        ' If we are converting to or from OPUS
        If bFromOpus AndAlso bToOpus Then

            ' Both source and destination are OPUS so we need to decode then encode

            ' Use an intermediate wav
            mParams.TempFile &= ".wav"
            ret = OpusToOpus()

        ElseIf bToOpus Then

            ' We have been told to encode IN to OPUS
            mParams.TempFile &= ".opus"
            ret = EncodeToOpus()

        ElseIf bFromOpus Then

            ' We have been told to convert OUT of OPUS
            mParams.TempFile &= ".wav"
            ret = DecodeFromOpus()

        Else

            'Add known audio converter, Mp3, Wav, WAv
            Dim UseLibrary As Boolean

            ' Choose our libray
            Select Case mParams.InFormat
                ' UseLibrary ends up decided by the output format alone, because the second Select
                ' assigns it in every case and overwrites what this one set.
                Case LoggingAudioFormat.FileFormat.Wav, LoggingAudioFormat.FileFormat.Mp3, LoggingAudioFormat.FileFormat.ImaAdPcm
                    UseLibrary = True
            End Select

            Select Case mParams.OutFormat
                Case LoggingAudioFormat.FileFormat.Wav, LoggingAudioFormat.FileFormat.Mp3, LoggingAudioFormat.FileFormat.ImaAdPcm
                    UseLibrary = True
                Case Else
                    UseLibrary = False
            End Select

            If UseLibrary Then

                ' We can convert with the audio conversion library that works in 32bit AND 64 bit

                ___BRDebug.Append("Using Multimedia5.CopyAudioFile", DebugMode.Normal)


                'Get our delay from the registry
                Try
                    'Do we have a delay setting in the registry?
                    Using rootReg As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry64)
                        Using subreg As Microsoft.Win32.RegistryKey = rootReg.OpenSubKey("SOFTWARE\GaldeLio\Converters\General", False)
                            ' A missing key leaves subreg as Nothing and the call throws. The
                            ' Catch then keeps the current delay. The 64-bit registry view is read
                            ' even from a 32-bit process.
                            mConverterPassDelayMs = subreg.GetValue("ProcessDelayMs", mConverterPassDelayMs) 'First run pass delay for potentially slow devices e.g efm
                        End Using
                    End Using
                Catch ex As Exception
                End Try

                ' Limit range
                mConverterPassDelayMs = ModGeneral.ToRange(mConverterPassDelayMs, 10, 2000)

                Dim copier As New Multimedia5.CopyAudioFile
                Dim cafParams As New Multimedia5.CopyAudioFile.CopyAudioFileParams
                Dim outFormat As New Multimedia5.AudioFormat

                With outFormat
                    Select Case mParams.OutFormat
                        Case LoggingAudioFormat.FileFormat.Wav : .FormatType = Multimedia5.AudioFormat.FormatTypeEnum.WAV_PCM
                        Case LoggingAudioFormat.FileFormat.Mp3 : .FormatType = Multimedia5.AudioFormat.FormatTypeEnum.MP3 : .BitRate = mParams.Kbps
                        ' IMA ADPCM is written as a WAV file carrying the IMA ADPCM format tag.
                        Case LoggingAudioFormat.FileFormat.ImaAdPcm : .FormatType = Multimedia5.AudioFormat.FormatTypeEnum.WAV_PCM : .WavFormatTag = Multimedia5.AudioFormat.WavFormatTagsEnum.IMAAudioADPCM
                    End Select
                    ' 16 bit samples
                    .BitsPerSample = 16
                    .Channels = mParams.Channels
                    .SampleRate = mParams.Frequency
                End With

                cafParams.DestinationFormat = outFormat

                ' Catch progress events to throttle our processing rate
                AddHandler copier.AddAudioProgressEvent, AddressOf CopyAudioFileAddProgressEvent
                ' Copy file
                Dim cafRet As Multimedia5.CopyAudioFile.CopyResultEnum = copier.CopyAudioFile(mParams.SourceFile, mParams.TempFile, cafParams, True)

                ' Stop catching progress events
                RemoveHandler copier.AddAudioProgressEvent, AddressOf CopyAudioFileAddProgressEvent

                ' cafRet is cast straight into the return code below, so the numeric values of
                ' CopyResultEnum become the process result.
                ___BRDebug.Append("cafRet is " & cafRet.ToString, DebugMode.Normal)

                ' Destroy instance
                copier = Nothing

                ' Get result
                ret = CType(cafRet, ModCommon.ConverterReturnCodeEnum)
            Else

                ' We are using our native converter library for something other than the above combinations

                ___BRDebug.Append("Using native converter", DebugMode.Normal)

                Try

                    ' The output path comes before the input path. MarshalAs LPWStr sends both
                    ' paths as wide strings regardless of CharSet Ansi. The two zeros are the
                    ' source media start and stop, passed by reference.
                    ret = CType(NativeMethods.BR_ConvertFile(New System.Text.StringBuilder(mParams.TempFile),
                                                             New System.Text.StringBuilder(mParams.SourceFile),
                                                             mParams.InFormat,
                                                             mParams.OutFormat,
                                                             mParams.InFrequency,
                                                             mParams.InChannels,
                                                             mParams.Frequency,
                                                             mParams.BitRate,
                                                             mParams.Channels,
                                                             mParams.Kbps,
                                                             0,
                                                             0,
                                                             mParams.PipelineDelay,
                                                             mParams.PipelineTimeout), ModCommon.ConverterReturnCodeEnum)

                Catch ex As Exception

                    ___BRDebug.Append("Native conversion error : " & ex.Message, DebugMode.Normal)
                    ' The exception's HResult becomes the process result code, so an unexpected
                    ' failure surfaces as whatever number the exception carries.
                    ret = CType(ex.HResult, ModCommon.ConverterReturnCodeEnum)

                End Try

            End If

        End If


        If ret <> ModCommon.ConverterReturnCodeEnum.Ok Then
            ' A failed conversion must never cost the source file.
            mParams.DeleteSource = False
        Else
            'Converted ok, now move temp file to destination file

            'Bail out if temp file is zero length
            Dim fiTemp As IO.FileInfo
            ' A missing or empty temp file ends the run as a converter error without touching the
            ' destination or the source.
            ret = ModCommon.ConverterReturnCodeEnum.ConverterError
            Try
                fiTemp = My.Computer.FileSystem.GetFileInfo(mParams.TempFile)
                If fiTemp.Length = 0 Then
                    mParams.DeleteSource = False
                    GoTo Cleanup
                End If
            Catch ex As Exception
                mParams.DeleteSource = False
                GoTo Cleanup
            End Try

            ' CopyFile below is called without overwrite and throws if the destination exists, so
            ' an existing destination is removed first. If that fails the run ends as FileInUse
            ' and the source is kept.
            If fiTemp IsNot Nothing AndAlso fiTemp.Length > 0 AndAlso ___BRGeneral.CheckFileExists(mParams.DestinationFile) Then

                ___BRDebug.Append("Deleting " & mParams.DestinationFile, DebugMode.Normal)
                Try
                    My.Computer.FileSystem.DeleteFile(mParams.DestinationFile)
                Catch ex As Exception
                    ___BRDebug.Append("Error deleting destination file: " & ex.Message, DebugMode.Normal)
                    ret = ModCommon.ConverterReturnCodeEnum.FileInUse
                    GoTo Cleanup
                End Try

            End If

            Try
                ' This is a copy, not a move. The temp file is removed in Cleanup.
                My.Computer.FileSystem.CopyFile(mParams.TempFile, mParams.DestinationFile)
                mParams.DestinationWritten = True
            Catch ex As Exception
                ___BRDebug.Append("Failed to move temp file: " & ex.Message, DebugMode.Normal)
                ret = ModCommon.ConverterReturnCodeEnum.RenameFailed
                mParams.DeleteSource = False
                GoTo Cleanup
            End Try

            ret = ModCommon.ConverterReturnCodeEnum.Ok

            If mParams.DeleteSource Then
                ' When source and destination name the same file, the source path now holds the
                ' new output and must not be deleted.
                If mParams.OutputFilenameIsSame = False Then
                    Try
                        My.Computer.FileSystem.DeleteFile(mParams.SourceFile)
                    Catch
                    End Try
                End If
            End If

        End If

Cleanup:

        ' Every path that uses GoTo or falls through reaches this point. The early Returns above
        ' do not.
        If mParams.DeleteJob Then DeleteFile(mParams.JobFile)

        DeleteFile(mParams.TempFile)

        If ret = ModCommon.ConverterReturnCodeEnum.Ok Then
            ___BRDebug.Append("Conversion succeeded", DebugMode.Normal)
        Else
            ___BRDebug.Append("Conversion failed : " & ret.ToString, DebugMode.Normal)
        End If

        ___BRDebug.Append("================== Exiting converter ==================", DebugMode.Normal)

        Return ret

    End Function

    ' To throttle our processing rate.
    Private Sub CopyAudioFileAddProgressEvent(percentComplete As Single, ByRef cancel As Boolean)

        ' Static keeps the last sleep time across progress events for the whole run. With the
        ' default 100 ms, once 100 ms have passed since the last sleep the next event sleeps 100
        ' ms, so under frequent events about half the time is spent sleeping. The cancel flag is
        ' never set, so throttling never stops the copy.
        Static lastSleep As Date = Now

        If lastSleep + TimeSpan.FromMilliseconds(mConverterPassDelayMs) <= Now Then
            Threading.Thread.Sleep(mConverterPassDelayMs)
            lastSleep = Now
        End If


    End Sub

    ''' <summary>
    ''' Missing files are skipped silently, and delete errors are logged rather than thrown, so
    ''' cleanup can run from any path.
    ''' </summary>
    Private Sub DeleteFile(ByRef file As String)

        If Not My.Computer.FileSystem.FileExists(file) Then Return

        ___BRDebug.EnterMethod(file)

        ' Delete the file.
        Try
            ___BRDebug.Append($"Deleting {file}", DebugMode.Normal)
            My.Computer.FileSystem.DeleteFile(file)
        Catch ex As Exception
            ___BRDebug.Append($"Error deleting file '{file}' : {ex.Message}", DebugMode.Normal)
        End Try

        ___BRDebug.ExitMethod()

    End Sub

    ''' <summary>
    ''' The SetErrorMode flags are standard Win32 ones, among them those that suppress
    ''' critical-error and open-file dialog boxes, so an unattended run cannot stall on one.
    ''' </summary>
    Private Sub InitialiseErrorHandling()

        ' Make sure we don't look for a floppy and throw an error
        MLCore5.NativeMethods.SetErrorMode(&H1 Or &H2 Or &H4 Or &H8000)

        'Unhandled exception filter
        ModCommon.NativeMethods.SetUnhandledExceptionFilter(AddressOf UnhandledExceptionFilter)

        'Console event
        ModCommon.NativeMethods.SetConsoleCtrlHandler(AddressOf ConsoleHandler, True)

        'Fallthrough exception catcher
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf UnhandledException

    End Sub

    ''' <summary>
    ''' Deletes the job file (when asked) and the temp file, and removes the source only if this
    ''' run has written the destination and it is another file. It does not end the process.
    ''' </summary>
    Private Sub CleanupAndExit(ByRef str As String)

        ___BRDebug.Append("Application terminating : " & str, DebugMode.Normal)
        If mParams.DeleteJob Then DeleteFile(mParams.JobFile)
        DeleteFile(mParams.TempFile)

        If mParams.DestinationWritten Then
            If mParams.DeleteSource AndAlso Not mParams.OutputFilenameIsSame Then DeleteFile(mParams.SourceFile)
        End If

    End Sub

    ''' <summary>
    ''' Returning 0 lets the search for a handler continue, so Windows still handles the crash after
    ''' this cleanup.
    ''' </summary>
    Private Function UnhandledExceptionFilter(ByRef ep As ModCommon.EXCEPTION_POINTERS) As Integer

        Dim str As String = ""

        Try
            If My.Application.Info.StackTrace IsNot Nothing Then
                str = My.Application.Info.StackTrace
            Else
                str = ep.ToString
            End If
        Catch ex As Exception
            str = $"Exception in Unhandled exception filter : {ex.Message}"
        End Try

        CleanupAndExit($"Unhandled exception filter: {str}")
        Return 0

    End Function

    Private Sub UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)

        ' Keeps a failure while building the message from stopping the cleanup call.
        On Error Resume Next

        Dim strError As New System.Text.StringBuilder("")

        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
        If ex IsNot Nothing Then
            strError.Append("======= EXCEPTION =======").Append(Environment.NewLine)
            strError.Append(ex.Message).Append(Environment.NewLine)
            strError.Append("====== STACK TRACE ======").Append(Environment.NewLine)
            strError.Append(ex.StackTrace)
        End If

        ' RuntimeWrappedException derives from Exception, so such an object matches both casts and
        ' is logged twice.
        Dim rwex As System.Runtime.CompilerServices.RuntimeWrappedException = TryCast(e.ExceptionObject, System.Runtime.CompilerServices.RuntimeWrappedException)
        If rwex IsNot Nothing Then
            strError.Append("======= RWE EXCEPTION =======").Append(Environment.NewLine)
            strError.Append(rwex.Message).Append(Environment.NewLine)
            strError.Append("====== RWE STACK TRACE ======").Append(Environment.NewLine)
            strError.Append(rwex.StackTrace)
        End If

        CleanupAndExit(strError.ToString)

    End Sub

    ''' <summary>
    ''' Returning False leaves the event to the default handler, which ends the process after this
    ''' cleanup for Ctrl+C or Ctrl+Break.
    ''' </summary>
    Public Function ConsoleHandler(ctrlType As ModCommon.CtrlTypes) As Boolean
        CleanupAndExit($"Exiting due to console event:{ctrlType.ToString}")
        Return False
    End Function

#End Region

    ''' <summary>
    ''' Decodes the Opus source at 48 kHz into the intermediate WAV at mParams.TempFile and encodes
    ''' that into a second temporary .opus file. It then deletes the WAV and points mParams.TempFile
    ''' at the new file, so the main flow copies it to the destination and Cleanup deletes it.
    ''' </summary>
    Private Function OpusToOpus() As ModCommon.ConverterReturnCodeEnum
        ___BRDebug.EnterMethod()
        Dim ret As ModCommon.ConverterReturnCodeEnum = ModCommon.ConverterReturnCodeEnum.ConverterError
        Dim tempFile As String = ___BRGeneral.GetTempFilename("opus")
        Dim encoder As New OpusAudio.OpusFileEncoder
        Dim decoder As New OpusAudio.OpusFileDecoder
        Dim ok As Boolean
        Try
            ok = decoder.DecodeFile(mParams.SourceFile, mParams.TempFile, Multimedia5.AudioFormat.FormatTypeEnum.PCM, Multimedia5.AudioFormat.SamplerateEnum.Rate48000Hz, mParams.Channels, Multimedia5.AudioFormat.BitRateEnum.Rate128Kbps, Multimedia5.AudioFormat.WavFormatTagsEnum.Wav)
            decoder = Nothing
            If ok Then
                ok = encoder.EncodeFile(mParams.TempFile, tempFile, mParams.Channels, 10, mParams.Kbps)
            End If

            Try
                My.Computer.FileSystem.DeleteFile(mParams.TempFile)
            Catch ex As Exception

            End Try

            mParams.TempFile = tempFile
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ModCommon.ConverterReturnCodeEnum)
        End Try


        ___BRDebug.ExitMethod()

        If ok Then ret = ModCommon.ConverterReturnCodeEnum.Ok
        Return ret
    End Function

    Private Function EncodeToOpus() As ModCommon.ConverterReturnCodeEnum
        ___BRDebug.EnterMethod()
        Dim encoder As New OpusAudio.OpusFileEncoder
        Dim ret As ModCommon.ConverterReturnCodeEnum = ModCommon.ConverterReturnCodeEnum.Ok
        Try
            If Not encoder.EncodeFile(mParams.SourceFile, mParams.TempFile, mParams.Channels, 10, mParams.Kbps) Then ret = ModCommon.ConverterReturnCodeEnum.ConverterError
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ModCommon.ConverterReturnCodeEnum)
        End Try
        ___BRDebug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' The output is IMA ADPCM, MP3 or WAV PCM. Frequency, channels and kbps go in as their raw
    ''' numbers.
    ''' </summary>
    Private Function DecodeFromOpus() As ModCommon.ConverterReturnCodeEnum
        ___BRDebug.EnterMethod()
        Dim decoder As New OpusAudio.OpusFileDecoder
        Dim ret As ModCommon.ConverterReturnCodeEnum = ModCommon.ConverterReturnCodeEnum.Ok
        Try
            Dim formatType As Multimedia5.AudioFormat.FormatTypeEnum = Multimedia5.AudioFormat.FormatTypeEnum.WAV_PCM
            Dim formatTag As Multimedia5.AudioFormat.WavFormatTagsEnum = Multimedia5.AudioFormat.WavFormatTagsEnum.Wav
            Select Case mParams.OutFormat
                Case MLCore5.LoggingAudioFormat.FileFormat.ImaAdPcm : formatType = Multimedia5.AudioFormat.FormatTypeEnum.WAV_PCM : formatTag = Multimedia5.AudioFormat.WavFormatTagsEnum.IMAAudioADPCM
                Case MLCore5.LoggingAudioFormat.FileFormat.Mp3 : formatType = Multimedia5.AudioFormat.FormatTypeEnum.MP3
                Case MLCore5.LoggingAudioFormat.FileFormat.Wav : formatType = Multimedia5.AudioFormat.FormatTypeEnum.WAV_PCM
            End Select
            If Not decoder.DecodeFile(mParams.SourceFile, mParams.TempFile, formatType, mParams.Frequency, mParams.Channels, mParams.Kbps, formatTag) Then ret = ModCommon.ConverterReturnCodeEnum.ConverterError
        Catch ex As Exception
            ___BRDebug.AppendException(___BRDebug.DebugMode, ex)
            ret = CType(ex.HResult, ModCommon.ConverterReturnCodeEnum)
        End Try
        ___BRDebug.ExitMethod()
        Return ret
    End Function

#Region "Native conversion dll declaration"

    ''' <summary>
    ''' Wrappers for the native conversion library. Main checks that the file is present beside the
    ''' executable before the only call.
    ''' </summary>
    Friend Class NativeMethods
        <System.Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
            SetLastError:=True, ExactSpelling:=True, EntryPoint:="Convert")>
        Public Shared Function BR_ConvertFile(<System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)>
        ByVal OutFilePath As System.Text.StringBuilder, <System.Runtime.InteropServices.[In]()>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)>
        ByVal InFilePath As System.Text.StringBuilder, ByVal InFormat As Integer, ByVal OutFormat As Integer, ByVal InFrequency As Integer, ByVal InChannels As Integer, ByVal OutFrequency As Integer, ByVal OutBitRate As Integer, ByVal OutChannels As Integer, ByVal OutKbps As Integer, ByRef SourceMediaStart As Long, ByRef SourceMediaStop As Long, ByVal DelayMs As UInteger, ByVal Timeout As UInteger) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
            SetLastError:=True, ExactSpelling:=True, EntryPoint:="GetFormatCount")>
        Public Shared Function BR_GetFormatCount(ByVal Format As Integer, <System.Runtime.InteropServices.Out()> ByRef Count As Integer) As Integer
        End Function

        <System.Runtime.InteropServices.DllImport("MLConverterCore5.dll", CharSet:=System.Runtime.InteropServices.CharSet.Ansi,
            SetLastError:=True, ExactSpelling:=True, EntryPoint:="GetFormat")>
        Public Shared Function BR_GetFormat(ByVal Format As Integer, ByVal Index As Integer, <System.Runtime.InteropServices.Out()> ByRef Frequency As Integer, <System.Runtime.InteropServices.Out()> ByRef BitsPerSample As Integer, <System.Runtime.InteropServices.Out()> ByRef Channels As Integer, <System.Runtime.InteropServices.Out()> ByRef Kbps As Integer) As Integer
        End Function
    End Class


#End Region


End Module
