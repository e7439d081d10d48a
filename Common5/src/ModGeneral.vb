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

End Module
