Imports System.Runtime.CompilerServices

Public Enum DateFormatEnum
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
End Enum

Public Module ModGeneral

    ''' <summary>
    ''' The value, held between min and max.
    ''' </summary>
    Public Function ToRange(Of T As IComparable)(value As T, min As T, max As T) As T
        If value.CompareTo(min) < 0 Then Return min
        If value.CompareTo(max) > 0 Then Return max
        Return value
    End Function

    Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Ceiling(value.TotalSeconds))
    End Function

    ''' <summary>
    ''' True when the time of day lies from start to end; a range whose end is before its start runs over midnight.
    ''' </summary>
    Public Function IsInRange(value As TimeSpan, start As TimeSpan, [end] As TimeSpan) As Boolean
        If start <= [end] Then Return value >= start AndAlso value <= [end]
        Return value >= start OrElse value <= [end]
    End Function

    ''' <summary>
    ''' The date in a fixed form that SQL's CONVERT(datetime2, ...) reads.
    ''' </summary>
    <Extension>
    Public Function ToFixedFormat(value As Date, format As DateFormatEnum) As String
        Return value.ToString(If(format = DateFormatEnum.dfYYYYMMDDHHMMSSFFF, "yyyy-MM-dd HH:mm:ss.fff", "yyyy-MM-dd HH:mm:ss"), Globalization.CultureInfo.InvariantCulture)
    End Function

End Module

Public Module XmlFn

    ''' <summary>
    ''' The value of the first element of that name below root, or the default when it is missing or unreadable.
    ''' </summary>
    Public Function ReadSettingFromXml(Of T)(root As XElement, name As String, [default] As T) As T
        Try
            Dim element = root.Descendants(XName.Get(name, "")).FirstOrDefault
            If element Is Nothing Then Return [default]
            If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), element.Value, True), T)
            Return CType(Convert.ChangeType(element.Value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
        Catch
            Return [default]
        End Try
    End Function

End Module

Public Module ModCommon

    ''' <summary>
    ''' The name with every character that a file name can't hold replaced by an underscore.
    ''' </summary>
    Public Function SanitizeFilename(name As String) As String
        Dim bad = IO.Path.GetInvalidFileNameChars.Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c}).ToArray
        Return String.Concat(If(name, "").Select(Function(c) If(bad.Contains(c), "_"c, c)))
    End Function

    ''' <summary>
    ''' The programs run on every operating system that the framework runs on.
    ''' </summary>
    Public Function IsValidOs() As Boolean
        Return Environment.OSVersion.Platform = PlatformID.Win32NT OrElse Environment.OSVersion.Platform = PlatformID.Unix
    End Function

    ''' <summary>
    ''' The converter's result, which is also its exit code. A process exit code keeps only its low 8
    ''' bits on Linux, so each number below keeps a low byte of its own.
    ''' </summary>
    Public Enum ConverterReturnCodeEnum
        Ok = 0
        ConverterError = 700001
        InvalidFormat = 700002
        InvalidOutFormat = 700003
        OsUnsupported = 700004
        NoJobFileSpecified = 700005
        SourceFileNotFound = 700006
        JobFileNotFound = 700007
        MissingConverterDll = 700008
        IoError = 700009
        FileInUse = 700010
        RenameFailed = 700011
        ConverterNotFound = 700012
        Exception = 700013
        Timeout = 700017
    End Enum

    ''' <summary>
    ''' [Log].[RequestedState]: the same numbers as LogState in GaldeLio.MLCore5.
    ''' </summary>
    Public Enum LogDbState
        Stopped = 0
        Running = 1
        Deleted = 2
    End Enum

    ''' <summary>
    ''' Text for a converter result, given as the full number or as an exit code cut to 8 bits.
    ''' </summary>
    Public Function ConverterErrorToString(code As Integer) As String
        Dim known = [Enum].GetValues(GetType(ConverterReturnCodeEnum)).Cast(Of ConverterReturnCodeEnum)
        Dim match = known.Where(Function(c) CInt(c) = code OrElse (code > 0 AndAlso code < 256 AndAlso (CInt(c) And &HFF) = code)).ToList
        If match.Count = 0 Then Return "Unknown converter error " & code
        Select Case match(0)
            Case ConverterReturnCodeEnum.Ok : Return "OK"
            Case ConverterReturnCodeEnum.ConverterError : Return "The converter failed"
            Case ConverterReturnCodeEnum.InvalidFormat : Return "The audio format is not supported"
            Case ConverterReturnCodeEnum.InvalidOutFormat : Return "The output format is not valid"
            Case ConverterReturnCodeEnum.OsUnsupported : Return "The operating system is not supported"
            Case ConverterReturnCodeEnum.NoJobFileSpecified : Return "No job file was given"
            Case ConverterReturnCodeEnum.SourceFileNotFound : Return "The source file was not found"
            Case ConverterReturnCodeEnum.JobFileNotFound : Return "The job file was not found"
            Case ConverterReturnCodeEnum.MissingConverterDll : Return "The converter library is missing"
            Case ConverterReturnCodeEnum.IoError : Return "The job file could not be read"
            Case ConverterReturnCodeEnum.FileInUse : Return "The destination file is in use"
            Case ConverterReturnCodeEnum.RenameFailed : Return "The converted file could not be copied to its destination"
            Case ConverterReturnCodeEnum.ConverterNotFound : Return "The converter program was not found"
            Case ConverterReturnCodeEnum.Exception : Return "The conversion raised an error"
            Case Else : Return "The converter timed out"
        End Select
    End Function

    ''' <summary>
    ''' How long this many bytes of 16-bit PCM play.
    ''' </summary>
    Public Function GetAudioBufferDuration(bytes As Integer, frequency As Integer, channels As Integer) As TimeSpan
        Return TimeSpan.FromSeconds(bytes / (frequency * channels * 2.0))
    End Function

    ''' <summary>
    ''' Appends a line to the log's own text log, one file a day in its root directory, once the
    ''' recorder has made that folder.
    ''' </summary>
    Public Sub AppendLogMessageToFileLog(time As Date, rootDirectory As String, message As String)
        If Not IO.Directory.Exists(rootDirectory) Then Return
        IO.File.AppendAllText(IO.Path.Combine(rootDirectory, $"{time:yyyyMMdd}.log"), $"{time:HH:mm:ss} {message}{Environment.NewLine}")
    End Sub

    ''' <summary>
    ''' The path below the root directory, as [Segment].[Filename] holds it; a path outside the root
    ''' comes back as it is.
    ''' </summary>
    Public Function RelativePathFromSegmentPath(rootDirectory As String, path As String) As String
        If path Is Nothing OrElse String.IsNullOrEmpty(rootDirectory) Then Return path
        Dim root = rootDirectory.TrimEnd(IO.Path.DirectorySeparatorChar, "\"c) & IO.Path.DirectorySeparatorChar
        If path.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Return path.Substring(root.Length)
        Return path
    End Function

    ''' <summary>
    ''' How a log's recorder names itself to a hardware server.
    ''' </summary>
    Public Function GetHardwareConnectionReference(logName As String) As String
        Return Environment.MachineName & ":" & logName
    End Function

    ''' <summary>
    ''' The schema version the database holds (setting Database.Version), 0 when it holds none.
    ''' </summary>
    Public Function ReadDatabaseVersion(connection As SqlClient.SqlConnection) As Single
        Using command As New SqlClient.SqlCommand("USE MyriadLogging;SELECT [Value] FROM [SettingsV5] WHERE [Item] = @Item", connection)
            command.Parameters.AddWithValue("@Item", "Database.Version")
            Return CSng(Val(If(command.ExecuteScalar, "").ToString))
        End Using
    End Function

End Module
