Imports System.IO

Public Module ___BRGeneral

    ''' <summary>
    ''' True when the path names an existing file; False for an empty path.
    ''' </summary>
    Public Function CheckFileExists(path As String) As Boolean
        Return Not String.IsNullOrEmpty(path) AndAlso File.Exists(path)
    End Function

    ''' <summary>
    ''' A new file name in the temp folder with the given extension (with or without its dot).
    ''' </summary>
    Public Function GetTempFilename(extension As String) As String
        Return Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & "." & extension.TrimStart("."c))
    End Function

End Module

Public Module GeneralEx

    Public Sub DFSDelete(path As String)
        File.Delete(path)
    End Sub

End Module
