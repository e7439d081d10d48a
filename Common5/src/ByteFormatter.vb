''' <summary>
''' A byte count as people read it: 512 bytes, 1.5 KB, 20.25 GB.
''' </summary>
Public NotInheritable Class ByteFormatter

    Public Shared Function FormatBytes(bytes As Long) As String
        Dim units = {"bytes", "KB", "MB", "GB", "TB", "PB"}
        Dim value As Double = bytes
        Dim unit = 0
        While Math.Abs(value) >= 1024 AndAlso unit < units.Length - 1
            value /= 1024
            unit += 1
        End While
        If unit = 0 Then Return $"{bytes} bytes"
        Return value.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " " & units(unit)
    End Function

End Class

''' <summary>
''' Sizes in bytes.
''' </summary>
Public NotInheritable Class ByteValues

    Public Shared Function Megabytes(count As Integer) As Integer
        Return count * 1024 * 1024
    End Function

End Class
